<%@ Control Language="C#" AutoEventWireup="false" Inherits="WeChat.pagetitle" %>
<table style="width:100%;border-bottom:1px solid #999">
<tr><td><asp:Label ID="lbl_fun_title" runat="server" Font-Bold="true" Text="微信后台" /></td>
<td style="text-align:right"><asp:Label ID="lbl_user_name" runat="server" /> | <a id="hy_help" runat="server" ><asp:Label ID="lbl_help" runat="server" Text="帮助" /></a></td></tr>
</table>
<asp:HiddenField ID="hid_function_code" runat="server" /><asp:HiddenField ID="hid_fun_title" runat="server" />
