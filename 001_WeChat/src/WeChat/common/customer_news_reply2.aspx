<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeChat.customer_news_reply2" %>
<%@ Register TagPrefix="uc" TagName="pagetitle" Src="~/common/pagetitle.ascx" %>
<%@ Register TagPrefix="uc" TagName="Navigate" Src="~/common/Navigate.ascx" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>客户留言回复(按客户)</title></head>
<body>
<form id="form1" runat="server">
<uc:pagetitle ID="title1" runat="server" />
<a href="../main.aspx">返回</a>
<uc:Navigate ID="Navigate1" runat="server" Tabs="会员,panel_vip_customer|其他客户,panel_general_customer" />
<asp:Panel ID="panel_vip_customer" runat="server">
<asp:DataGrid ID="dgVipCustomer" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="5" OnPageIndexChanged="dgCustomer_PageChange" CellPadding="4" Width="100%">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:TemplateColumn HeaderText="客户"><ItemTemplate><asp:Label ID="lblCustomerName" runat="server" Text='<%# Eval("CU_NICKNAME") %>' /><br /><asp:Label ID="lblWechatId" runat="server" Text='<%# Eval("CU_WECHAT_ID") %>' Font-Size="Smaller" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="留言"><ItemTemplate>
<asp:DataGrid ID="dgMsg" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="3" CellPadding="2" Width="100%" OnItemDataBound="dgMsg_ItemDataBound" OnItemCommand="dgMsg_ItemCommand" OnEditCommand="dgd_EditCommand" OnUpdateCommand="dgd_UpdateCommand" OnCancelCommand="dgd_CancelCommand" OnDeleteCommand="dgd_DeleteCommand" OnPageIndexChanged="dgMsg_PageChange">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:Label ID="lblCmId" runat="server" Text='<%# Eval("CM_ID") %>' /><asp:Label ID="lblWechatId" runat="server" Text='<%# Eval("CM_WECHAT_ID") %>' Visible="false" /><asp:Label ID="lblIsKeyMsg" runat="server" Text='<%# Eval("CM_IS_KEY_MSG") %>' Visible="false" /><asp:Label ID="lblColor" runat="server" Text='<%# Eval("color") %>' Visible="false" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("CM_CONTENT"))) %></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="CM_RECEIVE_DATE" ReadOnly="true" />
<asp:TemplateColumn><ItemTemplate><%# Eval("CM_TYPE_desc") %></ItemTemplate><EditItemTemplate><asp:DropDownList ID="cbo_type_edit" runat="server" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("CM_REPLY_CONTENT"))) %></ItemTemplate><EditItemTemplate><asp:TextBox ID="txtReplyContent" runat="server" TextMode="MultiLine" Rows="3" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="lnkKeyMsg" runat="server" CommandName="changeKeyMsg" Text='<%# Eval("KeyMsgInfo") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:EditCommandColumn EditText="回复" UpdateText="发送" CancelText="取消" />
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" CommandName="Delete" Text="删除" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</asp:Panel>
<asp:Panel ID="panel_general_customer" runat="server" Visible="false">
<asp:DataGrid ID="dgGeneralCustomer" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="5" OnPageIndexChanged="dgCustomer_PageChange" CellPadding="4" Width="100%">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:TemplateColumn HeaderText="客户"><ItemTemplate><asp:Label ID="lblCustomerName" runat="server" Text='<%# Eval("CU_NICKNAME") %>' /><br /><asp:Label ID="lblWechatId" runat="server" Text='<%# Eval("CU_WECHAT_ID") %>' Font-Size="Smaller" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="留言"><ItemTemplate>
<asp:DataGrid ID="dgMsg" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="3" CellPadding="2" Width="100%" OnItemDataBound="dgMsg_ItemDataBound" OnItemCommand="dgMsg_ItemCommand" OnEditCommand="dgd_EditCommand" OnUpdateCommand="dgd_UpdateCommand" OnCancelCommand="dgd_CancelCommand" OnDeleteCommand="dgd_DeleteCommand" OnPageIndexChanged="dgMsg_PageChange">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:Label ID="lblCmId" runat="server" Text='<%# Eval("CM_ID") %>' /><asp:Label ID="lblWechatId" runat="server" Text='<%# Eval("CM_WECHAT_ID") %>' Visible="false" /><asp:Label ID="lblIsKeyMsg" runat="server" Text='<%# Eval("CM_IS_KEY_MSG") %>' Visible="false" /><asp:Label ID="lblColor" runat="server" Text='<%# Eval("color") %>' Visible="false" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("CM_CONTENT"))) %></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="CM_RECEIVE_DATE" ReadOnly="true" />
<asp:TemplateColumn><ItemTemplate><%# Eval("CM_TYPE_desc") %></ItemTemplate><EditItemTemplate><asp:DropDownList ID="cbo_type_edit" runat="server" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("CM_REPLY_CONTENT"))) %></ItemTemplate><EditItemTemplate><asp:TextBox ID="txtReplyContent" runat="server" TextMode="MultiLine" Rows="3" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="lnkKeyMsg" runat="server" CommandName="changeKeyMsg" Text='<%# Eval("KeyMsgInfo") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:EditCommandColumn EditText="回复" UpdateText="发送" CancelText="取消" />
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" CommandName="Delete" Text="删除" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</asp:Panel>
</form>
</body>
</html>
