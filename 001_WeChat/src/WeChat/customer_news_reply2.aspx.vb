' This page lets an operator work through customer chat messages. Customers who have messages are
' listed in two paged grids, split by whether a card number is set, and each customer row carries
' a nested grid of that customer's messages. From the nested grid the operator can flag a message
' as key, delete it, or reply to it. A reply is posted to the WeChat custom-message endpoint first
' and written to the database only after the platform accepts it. Each handler opens its own
' connection, and every message reload reads fresh rows from the database.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web.UI.WebControls

Namespace WeChat
Partial Public Class customer_news_reply2
    Inherits System.Web.UI.Page

#Region "fields"

    ''' <summary>
    ''' Customers that have a card number and at least one row in WC_CUSTOMER_MESSAGE, with the most
    ''' recently replied-to first. UpdateReplyContent moves a customer up this order.
    ''' </summary>
    Private sqlVipCustomer As String =
        "select CU_NICKNAME,CU_WECHAT_ID from wc_customer where CU_CARD_NO IS NOT NULL " &
        "AND CU_WECHAT_ID in (select CM_WECHAT_ID from WC_CUSTOMER_MESSAGE) order by CU_LAST_REPLY_TIME desc"

    ''' <summary>
    ''' Same query as the VIP list, but for customers with no card number, so each customer appears
    ''' in exactly one of the two lists.
    ''' </summary>
    Private sqlGeneralCustomer As String =
        "select CU_NICKNAME,CU_WECHAT_ID from wc_customer where CU_CARD_NO IS NULL " &
        "AND CU_WECHAT_ID in (select CM_WECHAT_ID from WC_CUSTOMER_MESSAGE) order by CU_LAST_REPLY_TIME desc"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Binds one customer grid at the given page. It then loads the messages of every customer
    ''' visible on that page in a single query and splits them into each row's nested dgMsg grid.
    ''' The caller opens and closes cn.
    ''' </summary>
    Private Sub BindCustomer(sql As String, cn As SqlConnection, dg As DataGrid, pageIndex As Integer)

        Dim dt As DataTable = comm_fun.GetDatatable(sql, cn)

        ' The page index is set before DataBind, so dg.Items holds only the current page's rows.
        ' That limits the chat query below to the customers on screen.
        dg.CurrentPageIndex = pageIndex
        dg.DataSource = dt
        dg.DataBind()
        dg.Visible = True

        ' With no customers the grid is still bound and shown, but the chat query is skipped.
        If dt.Rows.Count = 0 Then
            Exit Sub
        End If

        '所有微信号
        Dim sb As New StringBuilder(1024)
        ' The IN list starts with an empty literal so each id can be appended with a leading
        ' comma. For ids a and b it becomes '','a','b'. Quotes are doubled because the ids are
        ' pasted into SQL text.
        sb.Append("''")
        For Each dr As DataGridItem In dg.Items
            sb.Append(",'").Append(CType(dr.FindControl("lblWechatId"), Label).Text.Replace("'", "''")).Append("'")
        Next

        '查询所有客户的聊天记录，后面根要根据分组显示
        Dim sqlChat As String =
                 "select *,(select case when CM_IS_KEY_MSG = 1 then '重点' else '非重点' end) KeyMsgInfo," +
                 "(select case when CM_IS_KEY_MSG = 1 then 'red' else 'black' end) as 'color'," +
                 "(select st_desc from WC_STATUS where ST_FIELD='CM_TYPE' and st_code=CM_TYPE) 'CM_TYPE_desc' " +
                 "from WC_CUSTOMER_MESSAGE where cm_wechat_id in (" + sb.ToString() + ")"

        Dim dtAllChat As DataTable = comm_fun.GetDatatable(sqlChat, cn)

        '根据微信号分组，显示到GridView
        For Each dr As DataGridItem In dg.Items
            Dim wechatId As String = CType(dr.FindControl("lblWechatId"), Label).Text
            ' Filters the shared message table per customer, newest first. The filter is also a
            ' string expression, so quotes in the id are doubled here too.
            Dim dv As New DataView(dtAllChat, "cm_wechat_id='" & wechatId.Replace("'", "''") & "'", "CM_RECEIVE_DATE DESC", DataViewRowState.CurrentRows)
            Dim dgMsg As DataGrid = CType(dr.FindControl("dgMsg"), DataGrid)
            dgMsg.ShowHeader = False
            dgMsg.DataSource = dv
            dgMsg.DataBind()
        Next


    End Sub

    ''' <summary>
    ''' Reloads one customer's messages at the given page, keeps the table in Session under the
    ''' wechat id as key, and rebinds the nested grid.
    ''' </summary>
    Private Sub BindMsg(customerId As String, dg As DataGrid, pageIndex As Integer)
        dg.CurrentPageIndex = pageIndex
        Dim dt As DataTable = GetMsgByCustomerId(customerId)
        Session(customerId) = dt
        dg.DataSource = dt
        dg.DataBind()
    End Sub

    ''' <summary>
    ''' Opens and closes its own connection, unlike BindCustomer. It returns the same computed
    ''' columns (KeyMsgInfo, color, CM_TYPE_desc) as BindCustomer's chat query, so the nested grid
    ''' binds the same fields either way.
    ''' </summary>
    Private Function GetMsgByCustomerId(customerId As String) As DataTable
        Dim cn As SqlConnection = comm_fun.get_cn()
        cn.Open()
        Dim cmd As New SqlCommand(
                              "select *,(select case when CM_IS_KEY_MSG = 1 then '重点' else '非重点' end) KeyMsgInfo," +
                              "(select case when CM_IS_KEY_MSG = 1 then 'red' else 'black' end) as  'color'," +
                              "(select st_desc from WC_STATUS where ST_FIELD='CM_TYPE' and st_code=CM_TYPE) 'CM_TYPE_desc' " +
                              "from WC_CUSTOMER_MESSAGE where cm_wechat_id = @customerId ORDER BY CM_RECEIVE_DATE DESC", cn)
        cmd.Parameters.Add("@customerId", SqlDbType.VarChar).Value = customerId
        Dim dt As New DataTable()
        Dim da As New SqlDataAdapter(cmd)
        Try
            da.Fill(dt)
        Finally
            ' The connection is released in Finally, so it is closed even when Fill throws.
            cn.Close()
            cn.Dispose()
        End Try
        Return dt
    End Function


#End Region

#Region "Page Event"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim cn As SqlConnection = Nothing
        Try
            ' Sessions whose cookie has expired are sent to the login page before any data is
            ' touched.
            If Cookies.IsExpired() Then
                Response.Redirect("../login.aspx")
                Exit Sub
            End If

            ' Data is bound only on the first request. Postbacks rely on the grids' view state and
            ' on the event handlers below.
            If Not Page.IsPostBack Then
                cn = comm_fun.get_cn()
                cn.Open()
                BindCustomer(sqlVipCustomer, cn, dgVipCustomer, 0)
                BindCustomer(sqlGeneralCustomer, cn, dgGeneralCustomer, 0)
                cn.Close()
                cn.Dispose()
            End If

        Catch ex As Exception

            Response.Write(ex.ToString())

        Finally
            ' On postbacks cn is still Nothing, and that is what gets passed here.
            comm_fun.CloseConnection(cn)
        End Try
    End Sub

    Protected Sub dgMsg_ItemDataBound(sender As Object, e As DataGridItemEventArgs)
        Try
            ' Only plain and alternating data rows get the delete confirmation and the color.
            ' Header, footer and edit rows are left as they are.
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                CType(e.Item.FindControl("lnkDelete"), LinkButton).Attributes("onclick") = "javascript:return confirm('确定删除?');"
                Dim colorName As String = CType(e.Item.FindControl("lblColor"), Label).Text
                ' lblColor holds 'red' or 'black' from the query's color column, so key messages
                ' render in red.
                e.Item.ForeColor = System.Drawing.Color.FromName(colorName)
            End If
        Catch ex As Exception
            Response.Write(ex.ToString())
            comm_fun.mesbox(Me, "操作失败,请抓取画面与管理员联系")
        End Try

    End Sub

    Protected Sub dgMsg_ItemCommand(source As Object, e As DataGridCommandEventArgs)
        Dim cn As SqlConnection = Nothing
        Try
            If e.CommandName = "changeKeyMsg" Then

                ' The bit column renders as "True" or "False", and any other text counts as not
                ' key. The UPDATE below stores the opposite value, so each click toggles the flag.
                Dim isKeyMsg As Boolean = CBool(IIf(CType(e.Item.FindControl("lblIsKeyMsg"), Label).Text = "True", True, False))
                Dim cmId As Integer = CInt(CType(e.Item.FindControl("lblCmId"), Label).Text)
                Dim dg As DataGrid = CType(source, DataGrid)
                ' The wechat id is read from the customer row that holds this nested grid, not
                ' from the message row.
                Dim wechatId As String = CType(dg.Parent.FindControl("lblWechatId"), Label).Text

                cn = comm_fun.get_cn()
                cn.Open()
                Dim strSql As String = "UPDATE WC_CUSTOMER_MESSAGE SET CM_IS_KEY_MSG = @isKeyMsg where CM_ID = @cmId"
                Dim cmd As New SqlCommand(strSql, cn)
                cmd.Parameters.Add("@isKeyMsg", SqlDbType.Bit).Value = (Not isKeyMsg)
                cmd.Parameters.Add("@cmId", SqlDbType.Int).Value = cmId
                ' The messages are reloaded at page 0 only when exactly one row changed. Otherwise
                ' the grid is left as it was, with no message shown.
                If (cmd.ExecuteNonQuery() = 1) Then
                    '重新绑定整个消息
                    BindMsg(wechatId, dg, 0)
                End If

                cn.Close()
                cn.Dispose()
            End If
        Catch ex As Exception
            Response.Write(ex.ToString())
            comm_fun.mesbox(Me, "操作失败,请抓取画面与管理员联系")
        Finally
            comm_fun.CloseConnection(cn)
        End Try

    End Sub

    ''' <summary>
    ''' Runs two statements in one batch on the caller's open connection. The first records the
    ''' reply on the message; the second stamps the customer's last reply time, which orders both
    ''' customer lists. Both times come from the server function fn_getlocaldate.
    ''' </summary>
    Private Sub UpdateReplyContent(ByVal cn As SqlConnection, ByVal customerId As String, ByVal cmId As Integer, ByVal content As String, ByVal str_msg_type As String)
        Dim sql As String = "UPDATE WC_CUSTOMER_MESSAGE " &
                            "SET CM_REPLY_DATE = [dbo].[fn_getlocaldate](),CM_REPLY_USER_ID=@user_id,CM_REPLY_CONTENT=@content,CM_TYPE=@CM_TYPE " &
                            "WHERE CM_ID = @cm_id ;update wc_customer set CU_LAST_REPLY_TIME = [dbo].[fn_getlocaldate]() where cu_wechat_id = @customerId"

        Dim cmd As New SqlCommand(sql.ToString(), cn)

        cmd.Parameters.Add("@customerId", SqlDbType.VarChar).Value = customerId
        cmd.Parameters.Add("@cm_id", SqlDbType.Int).Value = cmId
        cmd.Parameters.Add("@user_id", SqlDbType.VarChar).Value = Cookies.user_id
        cmd.Parameters.Add("@content", SqlDbType.VarChar).Value = content
        cmd.Parameters.Add("@CM_TYPE", SqlDbType.VarChar).Value = str_msg_type

        '执行存储文
        cmd.ExecuteNonQuery()
    End Sub


    ''' <summary>
    ''' Builds the JSON body with GetJasonTxt, posts it to the custom-message endpoint, and returns
    ''' the platform's response parsed as ErrorInfo.
    ''' </summary>
    Private Function SendReplyContent(ByVal wechatId As String, ByVal sendText As String) As ErrorInfo
        Dim jsonText As String = comm_fun.GetJasonTxt(wechatId, sendText)
        Dim posData As New PostData() With {
            .BaseUrl = "https://api.weixin.qq.com/cgi-bin/message/custom/send",
            .JsonData = jsonText
        }
        Dim info As ErrorInfo = comm_fun.PostRequestToWecharServer(Of ErrorInfo)(posData)
        Return info
    End Function

    ''' <summary>
    ''' Toggles edit mode for one message row and reloads the messages from the database, without
    ''' using Session.
    ''' </summary>
    Private Sub SetEditStatus(isEdit As Boolean, sender As Object, e As DataGridCommandEventArgs)
        Dim dg As DataGrid = CType(sender, DataGrid)
        Dim wechatId As String = CType(e.Item.FindControl("lblWechatId"), Label).Text
        Dim dt As DataTable = GetMsgByCustomerId(wechatId)
        If isEdit Then
            ' The edit index must be set before DataBind so the row renders with its edit
            ' template.
            dg.EditItemIndex = e.Item.ItemIndex
            dg.DataSource = dt
            dg.DataBind()
            ' The type dropdown exists only after binding, inside the rendered edit item, so it is
            ' filled here. ItemIndex is page-relative, matching dg.Items.
            Dim ddlType As DropDownList = CType(dg.Items(dg.EditItemIndex).FindControl("cbo_type_edit"), DropDownList)
            Datas.MessageType.BindDropDownList(ddlType, True)

        Else
            dg.EditItemIndex = -1
            dg.DataSource = dt
            dg.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' Handles the Update button of a message row in edit mode: it validates the input, sends the
    ''' reply, then records it.
    ''' </summary>
    Private Sub ReplyCustomer(sender As Object, e As DataGridCommandEventArgs)
        Dim cn As SqlConnection = Nothing
        Try
            Dim dg As DataGrid = CType(sender, DataGrid)
            Dim cmId As Integer = CInt(CType(e.Item.FindControl("lblCmId"), Label).Text)
            Dim wechatId As String = CType(e.Item.FindControl("lblWechatId"), Label).Text
            Dim customerName As String = CType(dg.Parent.FindControl("lblCustomerName"), Label).Text
            Dim content As String = CType(e.Item.FindControl("txtReplyContent"), TextBox).Text.Trim()

            Dim str_cm_type As String = CType(e.Item.FindControl("cbo_type_edit"), DropDownList).SelectedItem.Value

            ' Content is checked before type. Either one being empty shows a prompt and stops
            ' before anything is sent.
            If String.IsNullOrEmpty(content) Then
                comm_fun.mesbox(Me, "请填写回复内容！")
                Exit Sub
            End If
            If String.IsNullOrEmpty(str_cm_type) Then
                comm_fun.mesbox(Me, "请填写信息类型！")
                Exit Sub
            End If
            '发送微信消息
            Dim info As ErrorInfo = SendReplyContent(wechatId, content)
            ' The platform reports success with errcode 0, compared here as text. The reply is
            ' recorded only once the platform has accepted it.
            If info.errcode = "0" Then
                cn = comm_fun.get_cn()
                cn.Open()
                '回复后，添加数据到回复记录
                UpdateReplyContent(cn, wechatId, cmId, content, str_cm_type)
                cn.Close()
                cn.Dispose()
                ' Edit mode is cleared before rebinding so the row returns to display mode.
                dg.EditItemIndex = -1
                BindMsg(wechatId, dg, 0)
                comm_fun.mesbox(Me, String.Format("已成功回复{0}", customerName))
            Else
                ' When the platform rejects the reply, nothing is written to the database.
                comm_fun.mesbox(Me, "回复失败，请稍后再试！")
            End If

        Catch ex As Exception
            Response.Write(ex.ToString())
            comm_fun.mesbox(Me, "操作失败,请抓取画面与管理员联系")
        Finally
            comm_fun.CloseConnection(cn)
        End Try
    End Sub

    Protected Sub dgd_UpdateCommand(source As Object, e As DataGridCommandEventArgs)
        ReplyCustomer(source, e)
    End Sub

    Protected Sub dgd_EditCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        SetEditStatus(True, source, e)

    End Sub


    Protected Sub dgd_CancelCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        SetEditStatus(False, source, e)
    End Sub

    ''' <summary>
    ''' Rebinds whichever customer grid raised the event at its new page. Any grid other than the
    ''' VIP grid is treated as the general list.
    ''' </summary>
    Protected Sub dgCustomer_PageChange(sender As Object, e As DataGridPageChangedEventArgs)
        Dim cn As SqlConnection = Nothing
        Try
            Dim dg As DataGrid = CType(sender, DataGrid)
            Dim dt As DataTable = Nothing

            cn = comm_fun.get_cn()
            cn.Open()

            If dg.Equals(dgVipCustomer) Then
                BindCustomer(sqlVipCustomer, cn, dgVipCustomer, e.NewPageIndex)
            Else
                BindCustomer(sqlGeneralCustomer, cn, dgGeneralCustomer, e.NewPageIndex)
            End If

            cn.Close()
            cn.Dispose()
        Catch ex As Exception
            Response.Write(ex.ToString())
            comm_fun.mesbox(Me, "Pagechange fail.please capture the screen then contact administrator")
        Finally
            comm_fun.CloseConnection(cn)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one message after the browser confirmation that dgMsg_ItemDataBound attached.
    ''' </summary>
    Protected Sub dgd_DeleteCommand(source As Object, e As DataGridCommandEventArgs)
        Dim cn As SqlConnection = Nothing
        Try
            Dim wechatId As String = CType(e.Item.FindControl("lblWechatId"), Label).Text
            Dim cmId As Integer = CInt(CType(e.Item.FindControl("lblCmId"), Label).Text)

            Dim strSql As New StringBuilder(64)
            strSql.Append("DELETE FROM WC_CUSTOMER_MESSAGE WHERE CM_ID = @cm_id ")

            ' The command is created while cn is still Nothing. Its connection is assigned once
            ' the connection is open.
            Dim cmd As New SqlCommand(strSql.ToString(), cn)
            cmd.Parameters.Add("@cm_id", SqlDbType.Int).Value = cmId

            cn = comm_fun.get_cn()
            cn.Open()
            cmd.Connection = cn
            ' The messages are reloaded at page 0 only when exactly one row was removed. Otherwise
            ' a failure prompt is shown.
            If cmd.ExecuteNonQuery() = 1 Then
                BindMsg(wechatId, CType(source, DataGrid), 0)
                comm_fun.mesbox(Me, "删除成功")
            Else
                comm_fun.mesbox(Me, "删除失败")
            End If
            cn.Close()
            cn.Dispose()
        Catch ex As Exception
            Response.Write(ex.ToString())
            comm_fun.mesbox(Me, "操作失败,请抓取画面与管理员联系")
        Finally
            comm_fun.CloseConnection(cn)
        End Try

    End Sub

    ''' <summary>
    ''' Pages a nested message grid by reloading that customer's messages from the database at the
    ''' new index.
    ''' </summary>
    Protected Sub dgMsg_PageChange(sender As Object, e As DataGridPageChangedEventArgs)
        Try
            Dim dg As DataGrid = CType(sender, DataGrid)
            Dim wechatId As String = CType(dg.Parent.FindControl("lblWechatId"), Label).Text
            BindMsg(wechatId, dg, e.NewPageIndex)

        Catch ex As Exception
            Response.Write(ex.ToString())
            comm_fun.mesbox(Me, "Pagechange fail.please capture the screen then contact administrator")
        End Try
    End Sub

#End Region

End Class
End Namespace
