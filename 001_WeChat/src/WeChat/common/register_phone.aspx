<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeChat.register_phone" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server"><meta charset="utf-8" /><meta name="viewport" content="width=device-width, initial-scale=1" /><title>绑定手机号</title></head>
<body>
<form id="form1" runat="server">
<asp:HiddenField ID="hf_wechat_id" runat="server" />
<p>手机号 <asp:TextBox ID="txt_mobile_no" runat="server" MaxLength="20" /></p>
<p>姓名 <asp:TextBox ID="txt_name" runat="server" MaxLength="50" /></p>
<div id="messageBox" runat="server" class="help-block text-center"><asp:Label ID="lbl_mobiel_error" runat="server" CssClass="text-danger" /> <asp:Label ID="lbl_msg" runat="server" /></div>
<asp:Button ID="btn_register" runat="server" Text="绑定" /> <asp:Button ID="btn_skip" runat="server" Text="跳过" />
</form>
</body>
</html>
