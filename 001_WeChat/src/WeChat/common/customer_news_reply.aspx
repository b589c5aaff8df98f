<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeChat.customer_news_reply" %>
<%@ Register TagPrefix="uc" TagName="pagetitle" Src="~/common/pagetitle.ascx" %>
<%@ Register TagPrefix="uc" TagName="Navigate" Src="~/common/Navigate.ascx" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>客户留言回复</title></head>
<body>
<form id="form1" runat="server">
<uc:pagetitle ID="title1" runat="server" />
<a href="../main.aspx">返回</a>
<uc:Navigate ID="Navigate1" runat="server" Tabs="会员留言,panel_vip_customer|其他客户留言,panel_general_customer" />
<asp:Panel ID="panel_vip_customer" runat="server">
<asp:DataGrid ID="dgd_vip_customer" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="5" CellPadding="4" Width="100%">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:TemplateColumn HeaderText="客户"><ItemTemplate><asp:Label ID="lbl_customer_name" runat="server" Text='<%# Eval("CU_NICKNAME") %>' /><br /><asp:Label ID="lbl_wechat_id" runat="server" Text='<%# Eval("CM_WECHAT_ID") %>' Font-Size="Smaller" /><asp:Label ID="lbl_cm_id" runat="server" Text='<%# Eval("CM_ID") %>' Visible="false" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="CM_CONTENT" HeaderText="留言" ReadOnly="true" />
<asp:BoundColumn DataField="CM_RECEIVE_DATE" HeaderText="留言时间" ReadOnly="true" />
<asp:TemplateColumn HeaderText="回复"><ItemTemplate><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("CM_REPLY_CONTENT"))) %></ItemTemplate><EditItemTemplate><asp:TextBox ID="txtReplyContent" runat="server" TextMode="MultiLine" Rows="3" /></EditItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="CM_REPLY_DATE" HeaderText="回复时间" ReadOnly="true" />
<asp:EditCommandColumn EditText="回复" UpdateText="发送" CancelText="取消" />
<asp:ButtonColumn CommandName="Delete" Text="删除" />
</Columns>
</asp:DataGrid>
</asp:Panel>
<asp:Panel ID="panel_general_customer" runat="server" Visible="false">
<asp:DataGrid ID="dgd_general_customer" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="5" CellPadding="4" Width="100%">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:TemplateColumn HeaderText="客户"><ItemTemplate><asp:Label ID="lbl_customer_name" runat="server" Text='<%# Eval("CU_NICKNAME") %>' /><br /><asp:Label ID="lbl_wechat_id" runat="server" Text='<%# Eval("CM_WECHAT_ID") %>' Font-Size="Smaller" /><asp:Label ID="lbl_cm_id" runat="server" Text='<%# Eval("CM_ID") %>' Visible="false" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="CM_CONTENT" HeaderText="留言" ReadOnly="true" />
<asp:BoundColumn DataField="CM_RECEIVE_DATE" HeaderText="留言时间" ReadOnly="true" />
<asp:TemplateColumn HeaderText="回复"><ItemTemplate><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("CM_REPLY_CONTENT"))) %></ItemTemplate><EditItemTemplate><asp:TextBox ID="txtReplyContent" runat="server" TextMode="MultiLine" Rows="3" /></EditItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="CM_REPLY_DATE" HeaderText="回复时间" ReadOnly="true" />
<asp:EditCommandColumn EditText="回复" UpdateText="发送" CancelText="取消" />
<asp:ButtonColumn CommandName="Delete" Text="删除" />
</Columns>
</asp:DataGrid>
</asp:Panel>
</form>
</body>
</html>
