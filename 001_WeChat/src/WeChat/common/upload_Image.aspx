<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeChat.upload_image" %>
<%@ Register TagPrefix="uc" TagName="pagetitle" Src="~/common/pagetitle.ascx" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>图片上传</title>
<script>function copyImgPath(p) { window.prompt('复制链接 (Ctrl+C)', p); }</script>
</head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
<uc:pagetitle ID="title1" runat="server" />
<a href="../main.aspx">返回</a>
<table id="Table1" runat="server"><tr><td>图片 (jpg, 不超过 512 KB)</td><td><input type="file" id="txt_file" runat="server" accept=".jpg" /></td><td><asp:Button ID="btnUpload" runat="server" Text="上传" /></td></tr></table>
<asp:DataGrid ID="dgd_data" runat="server" AutoGenerateColumns="false" AllowPaging="true" PageSize="5" CellPadding="4">
<PagerStyle Mode="NumericPages" />
<Columns>
<asp:TemplateColumn HeaderText="图片"><ItemTemplate><asp:Image ID="img" runat="server" ImageUrl='<%# Eval("img_src") %>' AlternateText="" style="cursor:pointer" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="上传文件名 (点击复制链接)"><ItemTemplate><asp:Label ID="lblUploadName" runat="server" Text='<%# HttpUtility.HtmlEncode(Convert.ToString(Eval("AI_UPLOAD_NAME"))) %>' style="cursor:pointer" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="文件"><ItemTemplate><asp:Label ID="lblPhotoName" runat="server" Text='<%# Eval("AI_NAME") %>' /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:Label ID="lblCopySmallLink" runat="server" Text="复制小图链接" style="cursor:pointer" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="AI_UPLOAD_DATE" HeaderText="上传时间" />
<asp:BoundColumn DataField="AI_UPLOAD_USER" HeaderText="上传人" />
<asp:TemplateColumn><ItemTemplate><asp:LinkButton ID="lnkDelete" runat="server" CommandName="delete" Text="删除" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
