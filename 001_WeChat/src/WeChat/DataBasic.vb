Imports System
Imports System.Web
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Namespace WeChat
''' <summary>
''' Keeps a query result as a DataTable in the ASP.NET application cache under the key given to the
''' constructor. Its readers treat the table as code/description pairs taken from the st_code and
''' st_desc columns.
''' </summary>
Public Class DataBasic
    Private mCacheName As String
    Private msql As String

    Sub New(ByVal CacheName As String, ByVal sql As String)
        mCacheName = CacheName
        msql = sql
    End Sub
    Public Function Table() As DataTable
        CheckData()
        Return HttpContext.Current.Cache(mCacheName)
    End Function
    Public Sub BindDropDownList(ByRef ddl As DropDownList, ByVal InsertBlank As Boolean)
        CheckData()
        ddl.DataSource = HttpContext.Current.Cache(mCacheName)
        ddl.DataTextField = "st_desc"
        ddl.DataValueField = "st_code"
        ddl.DataBind()
        If InsertBlank Then
            ddl.Items.Insert(0, "")
        End If
    End Sub
    Public Sub BindCheckBoxList(ByVal chkl As CheckBoxList)
        CheckData()
        chkl.DataSource = HttpContext.Current.Cache(mCacheName)
        chkl.DataTextField = "st_desc"
        chkl.DataValueField = "st_code"
        chkl.DataBind()
    End Sub
    ''' <summary>
    ''' Every public reader calls this first, so the query runs only when the cache entry is
    ''' missing, for example on the first request or after 30 minutes without any read.
    ''' </summary>
    Private Sub CheckData()
        If IsNothing(HttpContext.Current.Cache(mCacheName)) Then
            UpdateData()
        End If
    End Sub
    Public Sub UpdateData()
        Dim cn As SqlConnection = get_cn()
        ' Sliding expiry of 30 minutes with no absolute limit, so each read pushes removal back.
        ' Insert replaces any existing entry, so calling UpdateData directly forces a reload.
        HttpContext.Current.Cache.Insert(mCacheName, GetDatatable(msql, cn), Nothing, DateTime.MaxValue, TimeSpan.FromMinutes(30), System.Web.Caching.CacheItemPriority.Normal, Nothing)
        cn.Close()
        cn.Dispose()
    End Sub
    Public Function GetDesc(ByVal code As String) As String
        CheckData()
        Dim dt As DataTable = HttpContext.Current.Cache(mCacheName)
        ' Single quotes are doubled, so code O'Neil becomes the filter st_code='O''Neil'. Only the
        ' first matching row is used, and an unknown code returns an empty string.
        Dim rows() As DataRow = dt.Select("st_code='" & Replace(code, "'", "''") & "'")
        If rows.Length > 0 Then
            Return convert_string(rows(0)("st_desc"))
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Takes slash-separated codes, so "A/B/X" with X unknown gives "descA,descB". Unmatched codes
    ''' are skipped without leaving an empty slot, and a comma goes only between found descriptions.
    ''' </summary>
    Public Function CodeArrayToDesc(ByVal code As String) As String
        Dim i As Integer
        Dim rows() As DataRow
        CheckData()
        Dim dt As DataTable = HttpContext.Current.Cache(mCacheName)
        Dim carray As String() = Split(code, "/")
        Dim sb As New System.Text.StringBuilder(128)
        For i = 0 To carray.Length - 1
            rows = dt.Select("st_code='" & Replace(carray(i), "'", "''") & "'")
            If rows.Length > 0 Then
                If sb.Length > 0 Then
                    sb.Append(",")
                End If
                sb.Append(rows(0)("st_desc"))
            End If
        Next
        Return sb.ToString()
    End Function
End Class
End Namespace
