<%@ Page Language="C#" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="pagetitle" Src="~/common/pagetitle.ascx" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>微信后台</title></head>
<body>
<form id="form1" runat="server">
<uc:pagetitle ID="title1" runat="server" />
<ul>
<li><a href="common/customer_news_reply.aspx">客户留言回复</a></li>
<li><a href="common/customer_news_reply2.aspx">客户留言回复(按客户)</a></li>
<li><a href="common/upload_Image.aspx">图片上传</a></li>
</ul>
</form>
</body>
</html>
