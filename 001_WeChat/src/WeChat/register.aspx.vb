Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Namespace WeChat
Public Class register
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' CSS prefix shared by every message-box state; each branch appends bg-danger or bg-success to
    ''' it so the box keeps its help-block text-center layout.
    ''' </summary>
    Dim messageClassName As String = "help-block text-center "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Without an id in the query string the page cannot tell which WeChat account to bind,
            ' so it shows an error and hides the register button, which keeps btn_register_Click
            ' from running with an empty hidden field.
            If Request.QueryString("id") Is Nothing Then
                messageBox.Attributes.Add("class", messageClassName & "bg-danger")
                lbl_msg.CssClass = "text-danger"
                lbl_msg.Text = "未传入微信ID"
                btn_register.Visible = False
            Else
                ' The id arrives encrypted; the value from DES.Decrypt is kept in a hidden field
                ' so it survives the postback and is what btn_register_Click sends as
                ' @CU_WECHAT_ID.
                hf_wechat_id.Value = DES.Decrypt(Request.QueryString("id"))
            End If
        Catch ex As Exception
            ' The error goes to the log folder, not to the visitor.
            Dim log_path As String = Server.MapPath("..") & "\files\Log\"
            ' CreateDirectory returns without error when the folder already exists, so it can run
            ' on every failure.
            IO.Directory.CreateDirectory(log_path)
            ' The millisecond timestamp in the file name keeps failures that happen close together
            ' from overwriting each other's log file.
            IO.File.WriteAllText(log_path & "Log_" & Format(Now, "yyyyMMdd_HHmmss_fff") & ".txt", ex.ToString)
        End Try
     
    End Sub

    Protected Sub btn_register_Click(sender As Object, e As EventArgs) Handles btn_register.Click
        ' The Finally block hands this connection to CloseConnection on every exit path, including
        ' the early Exit Sub returns after failed validation.
        Dim cn As SqlConnection = comm_fun.get_cn
        Try
            lbl_mobiel_error.Text = ""
            lbl_msg.Text = ""

            If txt_mobile_no.Text.Trim = String.Empty Then
                messageBox.Attributes.Add("class", messageClassName & "bg-danger")
                lbl_mobiel_error.Text = "请填写手机号"
                Exit Sub
            End If

            ' Accepts an optional +86 or 86 prefix followed by exactly eleven digits starting with
            ' 1: "13800000000" and "8613800000000" match, while the ten-digit "1380000000" does
            ' not.
            Dim reg As Regex = New Regex("^((\+86)|(86))?(1)\d{10}$")
            Dim isok As Boolean = reg.IsMatch(txt_mobile_no.Text)

            If isok = False Then
                messageBox.Attributes.Add("class", messageClassName & "bg-danger")
                lbl_mobiel_error.Text = "请填写正确的手机号"
                Exit Sub
            End If
            If cn.State = ConnectionState.Closed Then cn.Open()
            Dim comm As SqlCommand = New SqlCommand("PR_REGISTER", cn)
            comm.CommandType = CommandType.StoredProcedure
            comm.Parameters.Add("@CU_WECHAT_ID", SqlDbType.VarChar, 50).Value = hf_wechat_id.Value
            comm.Parameters.Add("@CU_MOBILE_NO", SqlDbType.NChar, 20).Value = txt_mobile_no.Text.Trim
            comm.Parameters.Add("@CU_NAME", SqlDbType.VarChar, 50).Value = txt_name.Text.Trim
            ' PR_REGISTER reports its outcome only through @result, read after ExecuteNonQuery; 1
            ' means success and any other value is appended to the failure text.
            comm.Parameters.Add("@result", SqlDbType.Int).Direction = ParameterDirection.Output
            comm.ExecuteNonQuery()
            Dim i As Integer = CInt(comm.Parameters("@result").Value)

            If i = 1 Then
                messageBox.Attributes.Add("class", messageClassName & "bg-success")
                lbl_msg.CssClass = "text-success"
                lbl_msg.Text = "成功绑定手机号码和微信号，感谢您！"
                mesbox(Me, "成功绑定手机号码和微信号，感谢您！")
            Else
                messageBox.Attributes.Add("class", messageClassName & "bg-danger")
                lbl_msg.CssClass = "text-danger"
                lbl_msg.Text = "注册失败:" + CStr(i)
            End If
        Catch ex As Exception
            ' Database errors, or CInt failing on a null @result, are shown to the user through
            ' mesbox instead of being written to the log folder as in Page_Load.
            mesbox(Me, ex.Message)
        Finally
            CloseConnection(cn)
        End Try
    End Sub
End Class
End Namespace
