<%@ Control Language="C#" AutoEventWireup="false" Inherits="WeChat.Navigate" %>
<asp:Repeater ID="rpt_link" runat="server">
<HeaderTemplate><table cellpadding="0" cellspacing="0"><tr></HeaderTemplate>
<ItemTemplate><td><asp:Image ID="img_left" runat="server" AlternateText="" /><asp:Literal ID="ltl_bg" runat="server" />&nbsp;<asp:LinkButton ID="lnk" runat="server" CommandArgument='<%# Eval("div_name") %>' Text='<%# Eval("desc") %>' />&nbsp;<asp:Literal ID="ltl_key" runat="server" Visible="false" Text='<%# Eval("key") %>' /></td><td><asp:Image ID="img_right" runat="server" AlternateText="" /></td></ItemTemplate>
<FooterTemplate></tr></table></FooterTemplate>
</asp:Repeater>
