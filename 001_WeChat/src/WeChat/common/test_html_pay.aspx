<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeChat.test_html_pay" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><meta name="viewport" content="width=device-width, initial-scale=1" /><title>支付测试</title>
<script>
var payParam = {<%= wxJsApiParam %>};
function onBridgeReady() {
  WeixinJSBridge.invoke('getBrandWCPayRequest', payParam, function (res) { alert(res.err_msg); });
}
function callpay() {
  if (typeof WeixinJSBridge == 'undefined') document.addEventListener('WeixinJSBridgeReady', onBridgeReady, false);
  else onBridgeReady();
}
</script>
</head>
<body>
<form id="form1" runat="server">
<asp:HiddenField ID="hf_prepay_id" runat="server" />
<asp:GridView ID="GridView1" runat="server" />
<asp:Button ID="submit" runat="server" Text="立即支付" OnClientClick="callpay();return false;" />
</form>
</body>
</html>
