' Renders a row of tab links from the Tabs string, marks the first tab as active on first load,
' and on each click restyles the tabs, shows the clicked tab's page panel and hides the rest, then
' reports the choice through three events. Update turns Tabs into a DataTable and binds it to the
' repeater, and rpt_link_ItemCommand works on the items that binding produced. Tabs must therefore
' be set before the first load for any tab to appear. Exceptions in both paths are written into
' the response instead of being raised.
Imports System.Web.UI.WebControls

Namespace WeChat
Public Class Navigate
    Inherits System.Web.UI.UserControl

    Protected WithEvents rpt_link As Global.System.Web.UI.WebControls.Repeater

    ''' <summary>
    ''' On each click these three events are raised in this order: the panel ID, then the link text,
    ''' then the key.
    ''' </summary>
    Public Event NavigateClick(ByVal panel_id As String)
    Public Event NavigateClick_ByName(ByVal panel_name As String)
    Public Event NavigateClickByKey(ByVal key As String) '新写法:通过wechat_function表的key字段来对应 2016-07-15 

    ''' <summary>
    ''' Segments are separated by "|" and each is "desc,div_name" or "desc,div_name,key". For
    ''' example, "Base,div_a|Menu,div_b,menu" gives two tabs, and the second has the key "menu".
    ''' </summary>
    Private _tabs As String

    Public Property Tabs() As String
        Get
            Return _tabs
        End Get
        Set(ByVal value As String)
            _tabs = value
        End Set
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Try
            ' Tabs are built only on the first request and are not rebuilt on postbacks, so a
            ' change to Tabs after that needs an explicit call to Update.
            If IsPostBack = False Then
                Update()
            End If
        Catch ex As Exception
            Response.Write(ex.ToString)
        End Try
        
    End Sub

    Public Sub Update()

        '先解析 _tabs
        Dim dtb As DataTable = New DataTable("temp")
        dtb.Columns.Add("div_name", System.Type.GetType("System.String"))
        dtb.Columns.Add("desc", System.Type.GetType("System.String"))
        dtb.Columns.Add("key", System.Type.GetType("System.String"))
        Dim arr As String() = Split(_tabs, "|")
        For Each strs As String In arr
            ' A segment with fewer than two comma parts makes s(1) throw, and Page_Load catches
            ' that and writes it to the response. Parts after the third are ignored.
            Dim s() As String = Split(strs, ",")

            Dim dtr As DataRow = dtb.NewRow
            dtr("desc") = s(0)
            dtr("div_name") = s(1)
            If s.Length > 2 Then
                dtr("key") = s(2)
            Else
                dtr("key") = ""
            End If

            dtb.Rows.Add(dtr)
        Next

        rpt_link.DataSource = dtb
        rpt_link.DataBind()
        ' The first tab gets the active look: white text and the non-gray left, middle and right
        ' images. Later tabs only get the gray middle background and black text, so their left and
        ' right images stay as the template sets them.
        If dtb.Rows.Count > 0 Then
            Dim img_left As Image = rpt_link.Items(0).FindControl("img_left")
            img_left.ImageUrl = ResolveUrl("~/images/pagetag/link_left.png")
            Dim ltl_bg As Literal = rpt_link.Items(0).FindControl("ltl_bg")
            ltl_bg.Text = "</td><td style='background: url(" & ResolveUrl("~/images/pagetag/link_middle.png") & ") repeat-x;'>"
            Dim img_right As Image = rpt_link.Items(0).FindControl("img_right")
            img_right.ImageUrl = ResolveUrl("~/images/pagetag/link_right.png")
            Dim lnk As LinkButton = rpt_link.Items(0).FindControl("lnk")
            lnk.ForeColor = System.Drawing.Color.White

            For i As Integer = 0 To rpt_link.Items.Count - 1
                Dim item As RepeaterItem = rpt_link.Items(i)
                Dim vlnk As LinkButton = item.FindControl("lnk")
                vlnk.Style.Item("TEXT-DECORATION") = "none" '设置了没有下划线

                If i > 0 Then
                    Dim ltl As Literal = item.FindControl("ltl_bg")
                    ltl.Text = "</td><td style='background: url(" & ResolveUrl("~/images/pagetag/link_middle_gray.png") & ") repeat-x;'>"
                    Dim lnk_n As LinkButton = item.FindControl("lnk")
                    lnk_n.ForeColor = Drawing.Color.Black
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Restyles in two passes. Every tab is first set to the inactive look and its panel hidden,
    ''' then the clicked tab is set active and its panel shown. This order leaves the clicked panel
    ''' visible even when it was already the open one.
    ''' </summary>
    Private Sub rpt_link_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles rpt_link.ItemCommand
        Try
            '先重置所有的
            For Each item As RepeaterItem In rpt_link.Items
                Dim img_left As Image = item.FindControl("img_left")
                img_left.ImageUrl = ResolveUrl("~/images/pagetag/link_left_gray.png")
                Dim ltl_bg As Literal = item.FindControl("ltl_bg")
                ltl_bg.Text = "</td><td style='background: url(" & ResolveUrl("~/images/pagetag/link_middle_gray.png") & ") repeat-x;'>"
                Dim img_right As Image = item.FindControl("img_right")
                img_right.ImageUrl = ResolveUrl("~/images/pagetag/link_right_gray.png")
                Dim lnk As LinkButton = item.FindControl("lnk")
                lnk.ForeColor = Drawing.Color.Black
                Dim panel_id As String = lnk.CommandArgument '隐藏所有的panel
                ' Panel IDs are looked up on the page, not inside this control. An ID not found
                ' there is skipped, and the events below are still raised.
                Dim div_p As System.Web.UI.Control = Me.Page.FindControl(panel_id)
                If div_p IsNot Nothing Then div_p.Visible = False

            Next

            '重新对当前的一个赋值
            Dim img_left1 As Image = e.Item.FindControl("img_left")
            img_left1.ImageUrl = ResolveUrl("~/images/pagetag/link_left.png")
            Dim ltl_bg1 As Literal = e.Item.FindControl("ltl_bg")
            ltl_bg1.Text = "</td><td style='background: url(" & ResolveUrl("~/images/pagetag/link_middle.png") & ") repeat-x;'>"
            Dim img_right1 As Image = e.Item.FindControl("img_right")
            img_right1.ImageUrl = ResolveUrl("~/images/pagetag/link_right.png")
            Dim lnk1 As LinkButton = e.Item.FindControl("lnk")
            lnk1.ForeColor = Drawing.Color.White
            Dim panel_id_s As String = lnk1.CommandArgument '显示当前的panel
            Dim div_p1 As System.Web.UI.Control = Me.Page.FindControl(panel_id_s)
            If div_p1 IsNot Nothing Then div_p1.Visible = True


            RaiseEvent NavigateClick(panel_id_s)
            RaiseEvent NavigateClick_ByName(lnk1.Text)
            ' The key is read from the clicked item's ltl_key literal. A tab defined without a
            ' third segment was given an empty key in Update.
            Dim ltl_key As Literal = e.Item.FindControl("ltl_key")
            RaiseEvent NavigateClickByKey(ltl_key.Text)
        Catch ex As Exception
            Response.Write(ex.ToString())
        End Try
    End Sub

End Class
End Namespace
