<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeChat.news_detail" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><meta name="viewport" content="width=device-width, initial-scale=1" /><title>文章</title></head>
<body>
<form id="form1" runat="server">
<asp:Button ID="btn_back" runat="server" Text="返回列表" />
<h3><asp:Label ID="lbl_title" runat="server" /></h3>
<p><asp:Label ID="lbl_type" runat="server" /></p>
<asp:Literal ID="lit_content" runat="server" />
<asp:Button ID="btn_back1" runat="server" Text="返回列表" />
</form>
</body>
</html>
