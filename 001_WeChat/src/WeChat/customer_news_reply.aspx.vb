' Lists customer messages received through WeChat in two paged grids, newest first: senders with a
' card number in one grid and all others in the second. Search loads both queries, escapes angle
' brackets in the message text, caches each table in the session and binds the grids. Edit and
' cancel rebind from that session cache, so a load must have run earlier in the same session.
' Paging, a successful reply and a delete re-query the database and refresh the cache. A reply is
' sent to the WeChat customer-message API first and is saved only when the API reports success.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Json
Imports Newtonsoft.Json
Imports System.Text

Namespace WeChat
Public Class customer_news_reply
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The WHERE test on the joined customer's card number sorts messages into the two grids. In
    ''' the second query, a message whose sender has no wc_customer row also matches IS NULL, so it
    ''' appears there with an empty nickname.
    ''' </summary>
    Dim sql_vip As String = "select CM_WECHAT_ID,cu.CU_NICKNAME,msg.CM_ID,msg.CM_CONTENT,msg.CM_REPLY_CONTENT,msg.CM_RECEIVE_DATE,msg.CM_REPLY_DATE from WC_CUSTOMER_MESSAGE msg left join wc_customer cu on msg.CM_WECHAT_ID = cu.CU_WECHAT_ID WHERE cu.CU_CARD_NO IS NOT NULL order by CM_RECEIVE_DATE desc"
    Dim sql_general As String = "select CM_WECHAT_ID,cu.CU_NICKNAME,msg.CM_ID,msg.CM_CONTENT,msg.CM_REPLY_CONTENT,msg.CM_RECEIVE_DATE,msg.CM_REPLY_DATE from WC_CUSTOMER_MESSAGE msg left join wc_customer cu on msg.CM_WECHAT_ID = cu.CU_WECHAT_ID WHERE cu.CU_CARD_NO IS NULL order by CM_RECEIVE_DATE desc"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the first request loads data; on postbacks the grid event handlers rebind as
        ' needed.
        If Not IsPostBack Then
            Search()
        End If
    End Sub

    Private Sub Search()
        Dim dt_vip As DataTable = comm_fun.GetDatatable(sql_vip, comm_fun.get_cn())
        Dim dt_general As DataTable = comm_fun.GetDatatable(sql_general, comm_fun.get_cn())
        For Each dr As DataRow In dt_vip.Rows '小弹窗可以显示html
            dr("CM_CONTENT") = change_html(dr("CM_CONTENT").ToString())
        Next
        For Each dr As DataRow In dt_general.Rows '小弹窗可以显示html
            dr("CM_CONTENT") = change_html(dr("CM_CONTENT").ToString())
        Next
        ' The cached table is already escaped, so SetEditStatus can rebind from it without
        ' escaping again.
        Session("dt_vip") = dt_vip
        If dt_vip.Rows.Count > 0 Then
            ' A fresh load always starts at the first page, because the previous page index may
            ' not exist in the new data.
            dgd_vip_customer.CurrentPageIndex = 0
            dgd_vip_customer.DataSource = dt_vip
            dgd_vip_customer.DataBind()
            dgd_vip_customer.Visible = True
        Else
            dgd_vip_customer.Visible = False
        End If
        Session("dt_general") = dt_general
        If dt_general.Rows.Count > 0 Then
            dgd_general_customer.CurrentPageIndex = 0
            dgd_general_customer.DataSource = dt_general
            dgd_general_customer.DataBind()
            dgd_general_customer.Visible = True
        Else
            dgd_general_customer.Visible = False
        End If
    End Sub

    '使文本可显示html字符  
    Private Function change_html(ByVal str As String) As String
        ' Example: "<b>hi</b>" becomes "&lt;b&gt;hi&lt;/b&gt;", so the text is shown as written
        ' instead of being rendered.
        Return str.Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ''' <summary>
    ''' Stores the reply text and the replying user from the cookie; the reply date comes from a
    ''' database function, not the web server clock. The affected row count is not checked, so an
    ''' unknown cm_id still returns True. Any exception shows its message and returns False.
    ''' </summary>
    Private Function UpdateReplyContent(cm_id As Integer, content As String) As Boolean
        Dim sqlcmd As New SqlCommand
        Try
            Dim sb As New Text.StringBuilder(64)
            sb.Append(" UPDATE WC_CUSTOMER_MESSAGE SET CM_REPLY_DATE = [dbo].[fn_getlocaldate](),CM_REPLY_USER_ID=@user_id,CM_REPLY_CONTENT=@content WHERE CM_ID = @cm_id ")
            sqlcmd.Parameters.Add("@cm_id", SqlDbType.Int).Value = cm_id
            sqlcmd.Parameters.Add("@user_id", SqlDbType.VarChar).Value = Cookies.user_id
            sqlcmd.Parameters.Add("@content", SqlDbType.VarChar).Value = content
            sqlcmd.CommandText = sb.ToString
            sqlcmd.Connection = comm_fun.get_cn()
            sqlcmd.Connection.Open()
            sqlcmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            comm_fun.mesbox(Me, ex.Message)
            Return False
        Finally
            sqlcmd.Connection.Close()
            sqlcmd.Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Posts the JSON built by GetJasonTxt to the custom-send endpoint with a fresh access token.
    ''' It returns True only when the response's errcode is "0"; any other code gives False.
    ''' </summary>
    Private Function SendReplyContent(wechatId As String, content As String) As Boolean
        Dim Access_Token As String = comm_fun.GetToken
        Dim JsonTxt As String = comm_fun.GetJasonTxt(wechatId, content)
        Dim url As String = "https://api.weixin.qq.com/cgi-bin/message/custom/send?access_token=" + Access_Token
        Dim strResult As String = comm_fun.GetDataFromUrl(url, JsonTxt)
        Dim result As ActionResult = JsonConvert.DeserializeObject(Of ActionResult)(strResult)
        If result.errcode = "0" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Puts the clicked row into edit mode when isEdit is True, or leaves edit mode when it is
    ''' False. It then rebinds from the session cache, not the database. If that grid's cached table
    ''' is gone, it shows the page-expired message and leaves the grid unchanged.
    ''' </summary>
    Private Sub SetEditStatus(ByVal [isEdit] As Boolean, ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        Dim dg As DataGrid = sender
        If (dg.Equals(dgd_vip_customer) And Session("dt_vip") Is Nothing) Or (dg.Equals(dgd_general_customer) And Session("dt_general") Is Nothing) Then
            comm_fun.mesbox(Me, "页面过期,请关闭所有页面并重新打开页面!")
            Return
        End If
        If [isEdit] Then
            ' ItemIndex is the row's position within the current page, which is what EditItemIndex
            ' expects.
            dg.EditItemIndex = e.Item.ItemIndex
        Else
            dg.EditItemIndex = -1
        End If
        If dg.Equals(dgd_vip_customer) Then
            dg.DataSource = Session("dt_vip")
        Else
            dg.DataSource = Session("dt_general")
        End If

        dg.DataBind()

    End Sub

    ''' <summary>
    ''' Moves the grid to the requested page and binds the table that the caller just queried. It
    ''' stores that table back in the matching session key, so later edit and cancel rebinds show
    ''' the same data. An empty table hides the grid instead of paging it.
    ''' </summary>
    Private Sub PageChange(dt As DataTable, dg As DataGrid, e As DataGridPageChangedEventArgs)
        Try
            If dt.Rows.Count > 0 Then
                dg.CurrentPageIndex = e.NewPageIndex
                dg.DataSource = dt
                dg.DataBind()
                If dg.Equals(dgd_vip_customer) Then
                    Session("dt_vip") = dt
                ElseIf dg.Equals(dgd_general_customer) Then
                    Session("dt_general") = dt
                End If
            Else
                dg.Visible = False
            End If
        Catch ex As Exception
            Response.Write(ex.ToString)
            comm_fun.mesbox(Me, "Pagechange fail.please capture the screen then contact administrator")
        End Try
    End Sub

    ''' <summary>
    ''' Runs when Update is clicked on an edited row. It reads the message id, WeChat id and
    ''' customer name from labels in that row. The message is sent first and saved second. If
    ''' sending fails, nothing is stored. If saving fails after a successful send, the customer has
    ''' the reply but the table does not record it, and the same failure message appears.
    ''' </summary>
    Private Sub ReplyCustomer(sender As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        Try
            If Cookies.IsExpired() Then
                Response.Redirect("../login.aspx")
                Return
            End If
            Dim replyContent As String = (CType(e.Item.FindControl("txtReplyContent"), TextBox)).Text.Trim
            If String.IsNullOrEmpty(replyContent) Then
                comm_fun.mesbox(Me, "请填写回复内容！")
                Return
            End If
            ' CInt throws on non-numeric label text; the outer Catch reports it.
            Dim cm_id As Integer = CInt((CType(e.Item.FindControl("lbl_cm_id"), Label)).Text)
            Dim wechatId As String = (CType(e.Item.FindControl("lbl_wechat_id"), Label)).Text
            Dim customerName As String = (CType(e.Item.FindControl("lbl_customer_name"), Label)).Text
            Dim dg As DataGrid = sender

            If SendReplyContent(wechatId, replyContent) Then
                If UpdateReplyContent(cm_id, replyContent) Then
                    ' Leaving edit mode and keeping the page index means the grid reappears on the
                    ' same page with the new reply content and date, reloaded from the database.
                    dg.EditItemIndex = -1
                    Dim currentPage As Integer = dg.CurrentPageIndex
                    If dg.Equals(dgd_vip_customer) Then
                        dg.DataSource = comm_fun.GetDatatable(sql_vip, comm_fun.get_cn)
                        Session("dt_vip") = dg.DataSource
                    ElseIf dg.Equals(dgd_general_customer) Then
                        dg.DataSource = comm_fun.GetDatatable(sql_general, comm_fun.get_cn)
                        Session("dt_general") = dg.DataSource
                    End If
                    ' Escaped as in Search, also for the later edit and cancel rebinds from the cache.
                    For Each dr As DataRow In CType(dg.DataSource, DataTable).Rows
                        dr("CM_CONTENT") = change_html(dr("CM_CONTENT").ToString())
                    Next
                    dg.CurrentPageIndex = currentPage
                    dg.DataBind()
                    comm_fun.mesbox(Me, String.Format("已成功回复{0}", customerName))
                Else
                    comm_fun.mesbox(Me, "回复失败，请稍后再试！")
                End If
            Else
                comm_fun.mesbox(Me, "回复失败，请稍后再试！")
            End If
        Catch ex As Exception
            Response.Write(ex.ToString)
            comm_fun.mesbox(Me, "操作失败,请抓取画面与管理员联系")
        End Try
    End Sub


    ''' <summary>
    ''' Both grids share these handlers. The source argument tells the shared methods which grid and
    ''' which session key to use.
    ''' </summary>
    Private Sub dgd_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgd_vip_customer.UpdateCommand, dgd_general_customer.UpdateCommand
        ReplyCustomer(source, e)
    End Sub

    Private Sub dgd_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgd_vip_customer.EditCommand, dgd_general_customer.EditCommand
        SetEditStatus(True, source, e)
    End Sub

    Private Sub dgd_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgd_vip_customer.CancelCommand, dgd_general_customer.CancelCommand
        SetEditStatus(False, source, e)
    End Sub

    ''' <summary>
    ''' Paging re-queries the database instead of using the cache, so each page change shows current
    ''' messages and refreshes that grid's cached table.
    ''' </summary>
    Private Sub dgd_PageChange(sender As Object, e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgd_vip_customer.PageIndexChanged, dgd_general_customer.PageIndexChanged
        Dim dg As DataGrid = sender
        Dim dt As DataTable = Nothing
        If dg.Equals(dgd_vip_customer) Then
            dt = comm_fun.GetDatatable(sql_vip, comm_fun.get_cn)
        Else
            dt = comm_fun.GetDatatable(sql_general, comm_fun.get_cn)
        End If
        For Each dr As DataRow In dt.Rows
            dr("CM_CONTENT") = change_html(dr("CM_CONTENT").ToString())
        Next
        PageChange(dt, dg, e)
    End Sub

    ''' <summary>
    ''' Deletes the message behind the clicked row. Only when exactly one row is removed does it
    ''' rerun Search, which reloads both grids at page 0. Zero affected rows gives no message.
    ''' </summary>
    Private Sub dgd_data_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgd_general_customer.DeleteCommand, dgd_vip_customer.DeleteCommand
        Dim sqlcmd As New SqlCommand
        Try
            If Cookies.IsExpired() Then
                Response.Redirect("../login.aspx")
                Return
            End If
            Dim cm_id As Integer = CInt((CType(e.Item.FindControl("lbl_cm_id"), Label)).Text)
            Dim sb As New Text.StringBuilder(64)
            sb.Append(" DELETE FROM WC_CUSTOMER_MESSAGE WHERE CM_ID = @cm_id ")
            sqlcmd.Parameters.Add("@cm_id", SqlDbType.Int).Value = cm_id
            sqlcmd.CommandText = sb.ToString
            sqlcmd.Connection = comm_fun.get_cn()
            sqlcmd.Connection.Open()
            Dim count1 As Integer = sqlcmd.ExecuteNonQuery()
            If count1 = 1 Then
                Search()
                comm_fun.mesbox(Me, "删除成功")
            End If
        Catch ex As Exception
            Response.Write(ex.ToString)
            comm_fun.mesbox(Me, "操作失败,请抓取画面与管理员联系")
        Finally
            ' Cleanup is delegated to the shared helper, which receives the command's connection.
            comm_fun.CloseConnection(sqlcmd.Connection)
        End Try
    End Sub

End Class
End Namespace
