' Runs a three-step flow on one page: check a serial number, choose a service store, then submit
' contact details, showing one panel per step. On first load the visitor's id is kept in ViewState
' and a hidden field, and every later handler reads it from ViewState. The serial check fills a
' city list and a nearest-store radio list from a DataTable cached under the key "apple". The city
' and store dropdowns can add another store to that radio list. The booking step sends serial,
' phone, id, name, store code and a type value to a web service as key/value entries.
Imports System.Dynamic
Imports Newtonsoft
Imports Aspose.Cells
Imports PWH
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Data.SqlClient
Imports System.Data.OleDb

Namespace WeChat
Public Class apple_battery
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents hf_wechat_id As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents messageBox As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lbl_msg As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txt_sn As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btn_check_sn As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel2 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lbl_error_center As Global.System.Web.UI.WebControls.Label
    Protected WithEvents rbl_center As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents btn_more_center As Global.System.Web.UI.WebControls.Button
    Protected WithEvents ddl_province As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddl_city As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddl_center As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents btn_back As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btn_save As Global.System.Web.UI.WebControls.Button
    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents Panel4 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Div1 As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lbl_mobiel_error As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txt_mobile_no As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_name As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btn_appointment As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel5 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents hfPosition As Global.System.Web.UI.WebControls.HiddenField

    ''' <summary>
    ''' Base CSS class list with a trailing space, so a colour class such as "bg-danger" can be
    ''' appended directly.
    ''' </summary>
    Dim messageClassName As String = "help-block text-left "
    ''' <summary>
    ''' Accepted two-character codes for the characters at zero-based index 3 and 4 of the serial.
    ''' </summary>
    Dim strArraySerial45() As String = New String() {"Q3", "Q4", "Q5", "Q6", "Q7", "Q8", "Q9", "QC", "QD", "QF", "QG", "QH", "QJ"}
    ''' <summary>
    ''' Accepted codes for the last four characters of the serial; a serial qualifies only when both
    ''' this list and the one above match.
    ''' </summary>
    Dim strArraySerialLast4() As String = New String() {"GRYG", "GRYH", "GRYJ", "GRYK", "GRY9", "GRYC", "GRYD", "GRYF", "GRY5", "GRY6", "GRY7", "GRY8"}


    ''' <summary>
    ''' Reads the id only on the first request; postbacks rely on the copy kept in ViewState. Any
    ''' exception text is written straight into the response.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            If Not Page.IsPostBack Then
                Dim wechat_id As String = comm_fun.GetWebAccessOpenIdForApple()
                ViewState("wechat_id") = wechat_id
                hf_wechat_id.Value = wechat_id
            End If
        Catch ex As Exception
            Response.Write(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Example: "ABCQ3XYZGRYG" gives "Q3" at index 3 and "GRYG" as its last four, so it qualifies.
    ''' Serials shorter than 5 are rejected before Substring could throw. Serial "XYZQ3" has length
    ''' 5, so its two slices overlap: "Q3" and "YZQ3", and the last one fails.
    ''' </summary>
    Protected Sub btn_check_sn_Click(sender As Object, e As EventArgs) Handles btn_check_sn.Click
        Dim cn As SqlConnection = Nothing
        Try
            If txt_sn.Text.Trim = String.Empty Then
                mesbox_new(Page, "请填写序列号", txt_sn.ClientID)
                Exit Sub
            End If
            Dim isEligibility As Boolean = False
            Dim sn As String = txt_sn.Text.Trim
            If sn.Length < 5 Then
                isEligibility = False
            Else
                Dim strSerial45 As String = sn.Substring(3, 2) '序列号45位
                Dim strSerialLast4 As String = sn.Substring(sn.Length - 4, 4) '序列号后4位
                ' Both lookups must succeed. Array.IndexOf compares strings case-sensitively, so
                ' lowercase input such as "q3" does not match.
                If (Array.IndexOf(strArraySerial45, strSerial45) >= 0 And Array.IndexOf(strArraySerialLast4, strSerialLast4) >= 0) Then
                    isEligibility = True
                End If
            End If
            '符合条件
            If isEligibility Then
                '创建最近中心
                bindallCenter()
                ' Runs after the city list is filled. It may leave early with a location message,
                ' but the panels below still switch, so the radio list can then be empty.
                show_near_center()
                '显示下一步
                Panel1.Visible = False
                Panel2.Visible = True
            Else
                ' The failure path replaces the whole class attribute and keeps the serial panel
                ' shown.
                messageBox.Attributes.Add("class", messageClassName + "bg-danger")
                lbl_msg.CssClass = "text-danger"
                lbl_msg.Text = "您输入的序列号不符合本计划条件，原因为以下其中之一： <br/>- 这个序列号不在受影响的序列号范围之内 <br/>- 我们的记录显示，您的电池已更换过。<br/>您可以放心使用。如您仍旧认为设备存在任何问题，可以随时联络服务中心为您检测和处理，感谢您的关注。"
                Exit Sub
            End If
        Catch ex As Exception
            Response.Write(ex.Message)
        Finally
            CloseConnection(cn)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the radio list of stores in the city of the store nearest the visitor, nearest first.
    ''' Distance is the squared difference in degrees with no square root, which gives the same
    ''' order as true distance. Example: differences of 0.03 in latitude and 0.04 in longitude give
    ''' 0.0009 + 0.0016 = 0.0025.
    ''' </summary>
    Private Sub show_near_center()
        Dim wechat_id As String = Convert.ToString(ViewState("wechat_id"))
        ' No stored position means the visitor has not shared a location, so no list is built.
        Dim gp As GPSpoint = GPS.find(wechat_id)
        If gp Is Nothing Then
            mesbox(Page, "请先允许'示例服务号'使用您的地理位置,为您找到最近服务门店")
            Exit Sub
        End If

        ' convert_gps takes longitude first, then latitude.
        gp = convert_gps(Convert.ToDouble(gp.lng), Convert.ToDouble(gp.lat)) '将微信GPS转化为百度gps
        If HttpContext.Current.Cache("apple") Is Nothing Then
            comm_fun.UpdateAppleCache()
        End If
        ' A copy of the cached table, so that the distances of this request are not written into
        ' the table other requests read.
        Dim dt As DataTable = CType(HttpContext.Current.Cache("apple"), DataTable).Copy()
        Dim dt_result As DataTable = dt.Clone
        ' No squared degree difference can exceed 180² + 360² = 162000, so the first row always
        ' replaces this start value.
        Dim _min As Double = 100000000
        Dim _center As DataRow = Nothing
        For Each _row As DataRow In dt.Rows
            Dim a = Math.Abs(Convert.ToDouble(gp.lat) - Convert.ToDouble(_row("CE_GPS_LAT")))
            Dim b = Math.Abs(Convert.ToDouble(gp.lng) - Convert.ToDouble(_row("CE_GPS_LNG")))
            Dim _distance As Double = Math.Pow(a, 2) + Math.Pow(b, 2)
            ' This writes into this request's copy of the cached table. The sort in dt.Select
            ' below depends on the values written here on this call.
            _row("distance") = _distance
            If _distance < _min Then
                _min = _distance
                _center = _row
            End If
        Next
        ' The city value goes into the filter expression unquoted. Only rows of the nearest
        ' store's city are kept, sorted by the distance just written.
        Dim dr_array As DataRow() = dt.Select("ce_belong_city =" + _center("ce_belong_city").ToString, "distance asc")
        For i As Integer = 0 To dr_array.Length - 1
            Dim dr As DataRow = dr_array(i)
            ' Rows with an empty "main" are skipped here and in the dropdowns, so a store without
            ' it is never offered.
            If dr("main").ToString <> "" Then
                Dim new_dr As DataRow = dt_result.NewRow
                ' Copies by column index, which relies on dt_result being a Clone with the same
                ' schema.
                For j As Integer = 0 To dt_result.Columns.Count - 1
                    new_dr(j) = dr(j)
                Next
                new_dr("business") = dr("main")
                ' Wraps the address in a definition list with the store description as its title.
                ' This is the same markup the store dropdown handler uses when it adds a store.
                new_dr("cb_address") = String.Format("<dl><dt>{0}</dt><dd>{1}</dd></dl>", new_dr("ce_desc"), new_dr("cb_address"))
                dt_result.Rows.Add(new_dr)
            End If
        Next

        rbl_center.DataSource = dt_result
        rbl_center.DataTextField = "cb_address"
        rbl_center.DataValueField = "ce_code"
        rbl_center.DataBind()
        ' Preselects the nearest store. An empty result leaves nothing selected, which the save
        ' button then rejects.
        If dt_result.Rows.Count > 0 Then
            rbl_center.SelectedIndex = 0
        End If
    End Sub


    ''' <summary>
    ''' Fills the city dropdown with each distinct city that has at least one store with a non-empty
    ''' "main". It reads the cached table directly, since it only reads it. A blank first item means
    ''' no city is chosen at the start. If the cache is still empty, the existing items are left
    ''' unchanged.
    ''' </summary>
    Private Sub bindallCenter()
        If HttpContext.Current.Cache("apple") Is Nothing Then
            UpdateAppleCache()
        End If
        Dim dt As DataTable = HttpContext.Current.Cache("apple")
        If Not dt Is Nothing Then
            ddl_city.Items.Clear()
            For Each row As DataRow In dt.Rows
                If row("main").ToString <> "" Then
                    Dim city As String = convert_string(row("city"))
                    If ddl_city.Items.FindByValue(city) Is Nothing Then
                        ddl_city.Items.Add(New ListItem(city, city))
                    End If
                End If
            Next
            ddl_city.Items.Insert(0, "")
        End If
    End Sub

    ''' <summary>
    ''' Goes back to the serial step. The radio list keeps its items until the next successful check
    ''' rebinds it.
    ''' </summary>
    Private Sub btn_back_Click(sender As Object, e As EventArgs) Handles btn_back.Click
        Panel1.Visible = True
        Panel2.Visible = False
    End Sub

    ''' <summary>
    ''' A store must be selected before the contact panel is shown. The panels are the only record
    ''' of which step the visitor is on.
    ''' </summary>
    Private Sub btn_save_Click(sender As Object, e As EventArgs) Handles btn_save.Click
        If String.IsNullOrEmpty(rbl_center.SelectedValue) Then
            mesbox_new(Page, "请选择一个门店", rbl_center.ClientID)
        Else
            Panel1.Visible = False
            Panel2.Visible = False
            Panel4.Visible = True

        End If
    End Sub

    ''' <summary>
    ''' Adds the chosen store to the radio list if it is not already there, then selects it and
    ''' keeps the store panel shown. It looks up the store by code with Select(...)(0), which
    ''' expects the code to exist in the cached table.
    ''' </summary>
    Private Sub ddl_center_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddl_center.SelectedIndexChanged
        Panel1.Visible = False
        Panel2.Visible = True
        Panel4.Visible = False
        If String.IsNullOrEmpty(ddl_center.SelectedValue) = False Then
            If rbl_center.Items.FindByValue(ddl_center.SelectedValue) Is Nothing Then
                ' Reloads the store table if the cache has been emptied since the city was picked.
                If HttpContext.Current.Cache("apple") Is Nothing Then
                    comm_fun.UpdateAppleCache()
                End If
                Dim dt As DataTable = HttpContext.Current.Cache("apple")
                Dim row As DataRow = dt.Select(String.Format("ce_code='{0}'", ddl_center.SelectedValue))(0)
                Dim text As String = String.Format("<dl><dt>{0}</dt><dd>{1}</dd></dl>", row("ce_desc"), row("cb_address"))
                rbl_center.Items.Add(New ListItem(text, ddl_center.SelectedValue))
            End If

        End If
        ' For the blank dropdown item, FindByValue returns Nothing, IndexOf gives -1, and the
        ' radio selection is cleared.
        rbl_center.SelectedIndex = rbl_center.Items.IndexOf(rbl_center.Items.FindByValue(ddl_center.SelectedValue))
    End Sub

    ''' <summary>
    ''' Refills the store dropdown with stores of the chosen city that have a non-empty "main". Each
    ''' item's text is "description-address" and its value is the store code, with duplicate codes
    ''' dropped. The blank first item is added only when the city has rows.
    ''' </summary>
    Private Sub ddl_city_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddl_city.SelectedIndexChanged
        ddl_center.Items.Clear()
        Dim dt As DataTable = HttpContext.Current.Cache("apple")
        If Not dt Is Nothing Then
            ' A view of this request's own is used here only to test whether the city has any rows.
            Dim dv As New DataView(dt, "city='" & ddl_city.SelectedValue & "'", "", DataViewRowState.CurrentRows)
            If dv.Count > 0 Then
                Dim rows() As DataRow = dt.Select(String.Format("city='{0}'", ddl_city.SelectedValue))
                For Each row As DataRow In rows
                    If row("main").ToString <> "" Then
                        Dim value As String = convert_string(row("ce_code"))
                        Dim text As String = String.Format("{0}-{1}", row("ce_desc"), row("cb_address"))
                        If ddl_center.Items.FindByValue(value) Is Nothing Then
                            ddl_center.Items.Add(New ListItem(text, value))
                        End If
                    End If
                Next
                ddl_center.Items.Insert(0, "")
            End If
        End If
        Dim cstype As Type = Me.Page.[GetType]()
        Dim cs As ClientScriptManager = Me.Page.ClientScript
        If (Not cs.IsStartupScriptRegistered(cstype, "")) Then
            ' Asks the client to show the 'shopAddress' section again after this postback.
            cs.RegisterStartupScript(cstype, "showCenter", "show('shopAddress');", True)
        End If
    End Sub


    ''' <summary>
    ''' Checks store, phone and name in that order, and stops at the first one missing with a
    ''' message for that field. Any exception, or a false result from the service, shows the same
    ''' retry text and keeps the contact panel shown. Only success switches to the final panel.
    ''' </summary>
    Private Sub btn_appointment_Click(sender As Object, e As EventArgs) Handles btn_appointment.Click
        Try

            If String.IsNullOrEmpty(rbl_center.SelectedValue) Then
                mesbox_new(Page, "请选择一个门店", rbl_center.ClientID)
                Exit Sub
            ElseIf txt_mobile_no.Text.Trim = String.Empty Then
                mesbox_new(Page, "请填写您的手机号", txt_mobile_no.ClientID)
                Exit Sub
            ElseIf txt_name.Text.Trim = String.Empty Then
                mesbox_new(Page, "请填写您的姓名", txt_name.ClientID)
                Exit Sub
            End If
            Dim wechatws As New ws_iPhone_for_wechat.ws_for_wechat
            Dim Dic_List As New List(Of WeChat.ws_iPhone_for_wechat.DictionaryEntry)

            Dim Dic_Item As New WeChat.ws_iPhone_for_wechat.DictionaryEntry
            Dic_Item.Key = "RD_SERIAL_NO"
            Dic_Item.Value = txt_sn.Text.Trim
            Dic_List.Add(Dic_Item)

            Dic_Item = New WeChat.ws_iPhone_for_wechat.DictionaryEntry
            Dic_Item.Key = "RD_PHONE"
            Dic_Item.Value = txt_mobile_no.Text.Trim
            Dic_List.Add(Dic_Item)

            Dic_Item = New WeChat.ws_iPhone_for_wechat.DictionaryEntry
            Dic_Item.Key = "RD_WECHAT_ID"
            ' Uses the id from ViewState, not the hidden field, so a value changed on the client
            ' is not sent.
            Dic_Item.Value = Convert.ToString(ViewState("wechat_id"))
            Dic_List.Add(Dic_Item)

            Dic_Item = New WeChat.ws_iPhone_for_wechat.DictionaryEntry
            Dic_Item.Key = "RD_USER_NAME"
            Dic_Item.Value = txt_name.Text.Trim
            Dic_List.Add(Dic_Item)

            Dic_Item = New WeChat.ws_iPhone_for_wechat.DictionaryEntry
            Dic_Item.Key = "RD_CENTER"
            Dic_Item.Value = rbl_center.SelectedValue
            Dic_List.Add(Dic_Item)

            Dic_Item = New WeChat.ws_iPhone_for_wechat.DictionaryEntry
            Dic_Item.Key = "RD_TYPE"
            ' An Integer is assigned here, not a String like the other entries.
            Dic_Item.Value = 1
            Dic_List.Add(Dic_Item)


            ' Sends the six entries as one array and takes the service's Boolean as the result of
            ' the save.
            Dim rs As Boolean = wechatws.Insert_Cust_Register_detail(Dic_List.ToArray)
            If Not rs Then '注册失败，重新返回页面重新注册
                lbl_mobiel_error.Text = "保存失败，请重试。"
                Exit Sub
            Else
                Panel1.Visible = False
                Panel2.Visible = False
                Panel4.Visible = False
                Panel5.Visible = True
            End If
        Catch ex As Exception
            lbl_mobiel_error.Text = "保存失败，请重试。"
        End Try
    End Sub

End Class
End Namespace
