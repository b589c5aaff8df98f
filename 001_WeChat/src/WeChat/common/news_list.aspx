<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeChat.news_list" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><meta name="viewport" content="width=device-width, initial-scale=1" /><title>文章</title></head>
<body>
<form id="form1" runat="server">
<asp:DataGrid ID="dgd_data" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="10" Width="100%">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:BoundColumn DataField="AR_LINK" HeaderText="标题" />
<asp:BoundColumn DataField="TYPE_NAME" HeaderText="类别" />
<asp:BoundColumn DataField="AR_ADD_DATE" HeaderText="日期" DataFormatString="{0:yyyy-MM-dd}" />
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
