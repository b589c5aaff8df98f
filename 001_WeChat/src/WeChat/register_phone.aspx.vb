Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Web.UI

Namespace WeChat
'手机绑定页面
Public Class register_phone
    Inherits System.Web.UI.Page
    Dim messageClassName As String = "help-block text-center "
    ''' <summary>
    ''' Target of every success path: an already bound account, a completed binding, or the skip
    ''' button.
    ''' </summary>
    Dim str_search_url As String = "http://repair-service.example/iphone_enquiry/Customer/weixin/RepairStatus_Enquery.aspx"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim cn As SqlConnection = Nothing
        Try
            ' The open id is looked up only on first load; postbacks rely on the copy stored in
            ' ViewState.
            If Not Page.IsPostBack Then
                Dim WeChatOpenId As String = GetWebAccessOpenId()
                hf_wechat_id.Value = WeChatOpenId
                ' btn_register_Click reads the id from ViewState, not from the hidden field.
                ViewState("WeChatOpenId") = WeChatOpenId
                '通过微信号获取手机号，有手机号就不用再绑定他的账号了。
                Dim str_sele As String = "select * from WC_CUSTOMER where CU_WECHAT_ID=@CU_WECHAT_ID"

                Dim Paras As New List(Of SqlParameter)
                Paras.Add(New SqlParameter("@CU_WECHAT_ID", WeChatOpenId))
                cn = get_cn()
                cn.Open()
                Dim dt As DataTable = GetDatatable(str_sele, cn, Paras)
                cn.Close()
                cn.Dispose()

                ' A customer row whose CU_MOBILE_NO is not empty counts as already bound, so the
                ' form is skipped; a null column gives "" from ToString and is treated as unbound.
                If dt.Rows.Count > 0 Then
                    Dim dr As DataRow = dt.Rows(0)
                    If dr("CU_MOBILE_NO").ToString <> "" Then
                        ' Redirect ends the current response, so an already bound user never sees
                        ' the binding form.
                        Response.Redirect(str_search_url)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors are written straight into the page output rather than shown in the message
            ' box.
            Response.Write(ex.Message)
        Finally
            CloseConnection(cn)
        End Try

    End Sub

    Protected Sub btn_register_Click(sender As Object, e As EventArgs) Handles btn_register.Click
        Dim cn As SqlConnection = Nothing
        Try
            lbl_mobiel_error.Text = ""
            lbl_msg.Text = ""

            If txt_mobile_no.Text.Trim = String.Empty Then
                messageBox.Attributes.Add("class", messageClassName & "bg-danger")
                lbl_mobiel_error.Text = "请填写手机号"
                Exit Sub
            End If

            ' Same rule as the register page: optional +86 or 86, then eleven digits starting with
            ' 1.
            Dim reg As Regex = New Regex("^((\+86)|(86))?(1)\d{10}$")
            Dim isok As Boolean = reg.IsMatch(txt_mobile_no.Text)

            If isok = False Then
                messageBox.Attributes.Add("class", messageClassName & "bg-danger")
                lbl_mobiel_error.Text = "请填写正确的手机号"
                Exit Sub
            End If

            ' The connection is created only after validation passes, so invalid input never
            ' reaches the database.
            cn = get_cn()
            cn.Open()
            Dim comm As SqlCommand = New SqlCommand("PR_REGISTER", cn)
            comm.CommandType = CommandType.StoredProcedure
            ' Unlike the register page, these parameters are declared without sizes.
            comm.Parameters.Add("@CU_WECHAT_ID", SqlDbType.VarChar).Value = CStr(ViewState("WeChatOpenId"))
            comm.Parameters.Add("@CU_MOBILE_NO", SqlDbType.VarChar).Value = txt_mobile_no.Text.Trim
            comm.Parameters.Add("@CU_NAME", SqlDbType.VarChar).Value = txt_name.Text.Trim
            comm.Parameters.Add("@result", SqlDbType.Int).Direction = ParameterDirection.Output
            comm.ExecuteNonQuery()

            ' The stored procedure signals success with 1; the connection is closed before the
            ' result is acted on, since success redirects away.
            Dim i As Integer = CInt(comm.Parameters("@result").Value)
            cn.Close()
            cn.Dispose()

            If i = 1 Then
                ' On success the user goes straight to the enquiry page without a confirmation
                ' message.
                Response.Redirect(str_search_url)
            Else
                messageBox.Attributes.Add("class", messageClassName & "bg-danger")
                lbl_msg.CssClass = "text-danger"
                ' The numeric result is appended so the failure code is visible to the user.
                lbl_msg.Text = "绑定失败:" + CStr(i)
            End If
        Catch ex As Exception
            mesbox(Me, ex.Message)
        Finally
            CloseConnection(cn)
        End Try
    End Sub

    ''' <summary>
    ''' Skip sends the user to the enquiry page without validation or any database access, leaving
    ''' the account unbound.
    ''' </summary>
    Private Sub btn_skip_Click(sender As Object, e As EventArgs) Handles btn_skip.Click
        Response.Redirect(str_search_url)
    End Sub
End Class
End Namespace
