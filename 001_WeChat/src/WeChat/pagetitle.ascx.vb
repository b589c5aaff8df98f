' Page header control that sends users whose login cookie has expired to the login page, shows the
' signed-in user's name, and holds the current function code, title and help link. FunctionCode
' and text keep their values in hidden fields so they travel with postbacks. fn_get_function_desc
' pairs those two comma lists by position.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace WeChat
Public MustInherit Class pagetitle
    Inherits System.Web.UI.UserControl

    Protected WithEvents lbl_fun_title As Global.System.Web.UI.WebControls.Label

    Protected WithEvents lbl_help As Global.System.Web.UI.WebControls.Label

    Protected WithEvents lbl_user_name As Global.System.Web.UI.WebControls.Label

    Protected WithEvents hy_help As Global.System.Web.UI.HtmlControls.HtmlAnchor

    Protected WithEvents hid_function_code As Global.System.Web.UI.WebControls.HiddenField

    Protected WithEvents hid_fun_title As Global.System.Web.UI.WebControls.HiddenField

    Private Gobj As comm_fun = New comm_fun()

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        ' CODEGEN: 该调用是 ASP.NET Web 窗体设计器所必需的。
        '
        InitializeComponent()
        ' Response.Redirect ends the response here, so an expired session never reaches the
        ' user-name step below.
        If Cookies.IsExpired() Then
            Response.Redirect("~/login.aspx")
        End If
        If Not Page.IsPostBack Then
            ' The name is decoded once, on first load. UserName reads this label, so it returns
            ' the decoded form.
            lbl_user_name.Text = Server.UrlDecode(Cookies.user_name)
        End If

    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        
    End Sub

    ''' <summary>
    ''' A comma-separated list of codes, matched by position with the titles held in text.
    ''' </summary>
    Public Property FunctionCode() As String
        Get
            Return hid_function_code.Value
        End Get
        Set(ByVal value As String)
            hid_function_code.Value = value
        End Set
    End Property

    Public Property text() As String
        Get
            Return hid_fun_title.Value
        End Get
        Set(ByVal value As String)
            hid_fun_title.Value = value
        End Set
    End Property

    Public Property helpURL() As String
        Get
            Return hy_help.HRef
        End Get
        Set(ByVal value As String)
            hy_help.HRef = value
        End Set
    End Property

    Public ReadOnly Property UserName() As String
        Get
            Return lbl_user_name.Text
        End Get
    End Property

    Private Function fn_get_user_function_right_list() As List(Of String)
        Dim List As List(Of String) = New List(Of String)

        Dim arr_fun() = Cookies.function_right.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)

        Return List
    End Function

    ''' <summary>
    ''' Looks up str_fun_code's position in FunctionCode and returns the title at that position in
    ''' text. A code that is not found falls back to position 0, and a position past the last title
    ''' takes the last title. With codes "A,B,C" and titles "Alpha,Beta", "C" gives "Beta" and "X"
    ''' gives "Alpha". If either list is empty the result is "".
    ''' </summary>
    Private Function fn_get_function_desc(ByVal str_fun_code As String) As String
        Dim fun_desc As String = ""

        Dim arr_fun_code = FunctionCode.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Dim arr_fun_title = text.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Dim index As Integer = 0
        If arr_fun_code.Length > 0 And arr_fun_title.Length > 0 Then
            For i As Integer = 0 To arr_fun_code.Length - 1
                If str_fun_code.Equals(arr_fun_code(i)) Then
                    index = i
                    Exit For
                End If
            Next

            If index > arr_fun_title.Length - 1 Then
                fun_desc = arr_fun_title(arr_fun_title.Length - 1)
            Else
                fun_desc = arr_fun_title(index)
            End If
        End If

        Return fun_desc
    End Function
End Class
End Namespace
