' Server side of a verification-code user control. On load it copies the count and direction into
' hidden fields and has the browser fetch the checking script. check_code compares the posted
' hidden fields with the answer, type and token that a page stored in the session beforehand, then
' clears the answer and token.
Imports System.Web
Imports System.Web.UI.WebControls

Namespace WeChat
Public Class VerifyCodeControl
    Inherits System.Web.UI.UserControl
    ''验证码显示的字符个数，默认为8个
    Public Property VerifyCodeCount() As String = "8"
    ''验证码显示的方向，默认为bottom
    Public Property VerifyCodeDirection() As String = "bottom"

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        htxt_count.Value = VerifyCodeCount
        htxt_direction.Value = VerifyCodeDirection
        ' The Ticks value makes each script URL unique, so a cached copy is not reused.
        Dim strScript As String = Me.ResolveUrl("~/common/verifycode/validcode.min.js?t=" & DateTime.Now.Ticks.ToString)
        ' The hidden field gets the script's folder, the URL up to and including its last slash.
        Page.ClientScript.RegisterStartupScript(Type.GetType("System.String"), "get", "<script>jQuery.ajax({" & _
               "url: '" + strScript + "'," & _
               "dataType: 'script'" & _
               "}).done($('#VerifyCodeControl_htxt_url').val('" + strScript.Substring(0, strScript.LastIndexOf("/") + 1) + "'));" & _
               "</script>")
    End Sub
    ''用户点击时，调用此函数进行验证码检查，返回true，验证通过，否则是false
    Public Function check_code() As Boolean
        Dim __return__ = False
        Try
            Dim rightcodes As String = Session("vcode")
            Dim codetype As String = Session("codetype")

            Dim rightspm As String = Session("spm")
            If codetype.Equals("drag") Then
                Dim code As String() = rightcodes.Split("|"c)
                ' Drag answers are stored as "low|high", and the posted number must fall in that
                ' inclusive range. And does not short-circuit, so an empty or non-numeric entry
                ' still reaches the Integer conversion, throws and returns False from the catch.
                If Not htxt_vcode.Value.Equals("") And CType(htxt_vcode.Value, Integer) >= CType(code(0), Integer) And CType(htxt_vcode.Value, Integer) <= CType(code(1), Integer) And htxt_spm.Value.Equals(rightspm) Then
                    __return__ = True
                End If
            Else
                If Not htxt_vcode.Value.Equals("") And htxt_vcode.Value.Equals(rightcodes) And htxt_spm.Value.Equals(rightspm) Then
                    __return__ = True
                End If
            End If

            ' After a completed check the same answer and token cannot pass again until the
            ' session is refilled.
            Session("vcode") = ""
            Session("spm") = ""
            Return __return__
        Catch ex As Exception
            Return False

        End Try
    End Function

End Class
End Namespace
