' Builds a per-user Excel export file name and server path, and hides a supplied hyperlink until a
' download is offered. Callers construct ExportInfo first, write the report to FilePath, then call
' ShowDownload to reveal the link. ButtonItem is a property bag for a button with type, name, url,
' key and a list of sub-buttons.
Imports WebForSign
Imports System.Text
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json

Namespace WeChat
''' <summary>
''' 文件导出信息
''' </summary>
    Public Class ExportInfo
        ''' <summary>
        ''' 导出文件名
        ''' </summary>
        Private FileName As String = ""
        ''' <summary>
        ''' 导出文件的完整路径
        ''' </summary>
        Public FilePath As String = ""

        Private lnk As System.Web.UI.WebControls.HyperLink
        ''' <summary>
        ''' The link is hidden immediately, so nothing is shown until ShowDownload runs.
        ''' </summary>
        Public Sub New(ByVal file_name As String, ByRef link As HyperLink)
            lnk = link
            lnk.Visible = False
            Dim sb As New StringBuilder(64)


            sb.Append(file_name)
            sb.Append("_")
            sb.Append(Cookies.user_id)
            sb.Append(".xls")
            ' For example, file_name "sales" with Cookies.user_id 42 gives "sales_42.xls", so each
            ' user gets their own file.
            Me.FileName = sb.ToString
            Me.FilePath = System.Web.HttpContext.Current.Server.MapPath("../files/export/") + Me.FileName
        End Sub

        Public Sub ShowDownload(Optional ByVal mStrLanguage As String = "EN")
            Me.lnk.Visible = True
            ' The comparison is exact and case-sensitive, so "en", empty or any other value shows
            ' the Chinese text.
            If mStrLanguage = "EN" Then
                Me.lnk.Text = "Download Report"
            Else
                Me.lnk.Text = "下载报表"
            End If

            Me.lnk.NavigateUrl = "../common/download.aspx?path=../files/export/" + Me.FileName
        End Sub
    End Class

    Public Class ButtonItem
        Private m_type As String
        Private m_name As String
        Private m_url As String
        Private m_key As String
        Private m_sub_button As List(Of Sub_ButtonItem)
        ''' <summary>
        ''' Only key starts as an empty string; type, name, url and sub_button stay Nothing until
        ''' set.
        ''' </summary>
        Public Sub New()
            m_key = ""
        End Sub

        Public Property type() As String
            Get
                Return Me.m_type
            End Get
            Set(ByVal Value As String)
                Me.m_type = Value
            End Set
        End Property
        Public Property name() As String
            Get
                Return Me.m_name
            End Get
            Set(ByVal Value As String)
                Me.m_name = Value
            End Set
        End Property
        Public Property url() As String
            Get
                Return Me.m_url
            End Get
            Set(ByVal Value As String)
                Me.m_url = Value
            End Set
        End Property
        Public Property key() As String
            Get
                Return Me.m_key
            End Get
            Set(ByVal Value As String)
                Me.m_key = Value
            End Set
        End Property
        Public Property sub_button() As List(Of Sub_ButtonItem)
            Get
                Return Me.m_sub_button
            End Get
            Set(ByVal Value As List(Of Sub_ButtonItem))
                Me.m_sub_button = Value
            End Set
        End Property

    End Class
End Namespace
