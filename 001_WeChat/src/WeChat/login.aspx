<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeChat.login" %>
<%@ Register TagPrefix="uc" TagName="VerifyCode" Src="~/common/VerifyCodeControl.ascx" %>
<!DOCTYPE html>
<html>
<head>
<meta charset="utf-8" />
<title>微信后台 登录</title>
<script src="node_modules/jquery/dist/jquery.min.js"></script>
<script>
function check() {
    if ($.trim($('#txt_ID').val()) == '') { alert("请填写工号!"); return false; }
    if ($.trim($('#txt_pwd').val()) == '') { alert("请填写密码!"); return false; }
    if ($('#VerifyCodeControl_htxt_vcode').val() == '') { alert("请填写验证码!"); return false; }
    return true;
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<table style="margin:80px auto">
<tr><td>工号</td><td><asp:TextBox ID="txt_ID" runat="server" /></td></tr>
<tr><td>密码</td><td><asp:TextBox ID="txt_pwd" runat="server" TextMode="Password" /></td></tr>
<tr><td>验证码</td><td><uc:VerifyCode ID="VerifyCodeControl" runat="server" /></td></tr>
<tr><td></td><td><asp:Button ID="btn_submit" runat="server" Text="登录" /> <asp:Button ID="btn_forget_pwd" runat="server" Text="忘记密码" /></td></tr>
</table>
</form>
</body>
</html>
