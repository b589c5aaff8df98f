<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeChat.apple_battery" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><meta name="viewport" content="width=device-width, initial-scale=1" /><title>电池更换计划</title>
<script>function show(id) { document.getElementById(id).style.display = 'block'; }</script>
</head>
<body>
<form id="form1" runat="server">
<asp:HiddenField ID="hf_wechat_id" runat="server" /><asp:HiddenField ID="hfPosition" runat="server" />
<asp:Panel ID="Panel1" runat="server">
<p>请输入设备序列号</p>
<asp:TextBox ID="txt_sn" runat="server" MaxLength="20" /> <asp:Button ID="btn_check_sn" runat="server" Text="检查" />
<div id="messageBox" runat="server" class="help-block text-left"><asp:Label ID="lbl_msg" runat="server" /></div>
</asp:Panel>
<asp:Panel ID="Panel2" runat="server" Visible="false">
<p>请选择服务中心</p>
<asp:Label ID="lbl_error_center" runat="server" CssClass="text-danger" />
<asp:RadioButtonList ID="rbl_center" runat="server" />
<asp:Button ID="btn_more_center" runat="server" Text="更多服务中心" OnClientClick="show('shopAddress');return false;" />
<div id="shopAddress" style="display:none">
<asp:DropDownList ID="ddl_province" runat="server" Visible="false" />
<p>城市 <asp:DropDownList ID="ddl_city" runat="server" AutoPostBack="true" /></p>
<p>服务中心 <asp:DropDownList ID="ddl_center" runat="server" AutoPostBack="true" /></p>
</div>
<asp:GridView ID="GridView1" runat="server" />
<asp:Button ID="btn_back" runat="server" Text="上一步" /> <asp:Button ID="btn_save" runat="server" Text="下一步" />
</asp:Panel>
<asp:Panel ID="Panel4" runat="server" Visible="false">
<div id="Div1" runat="server" class="help-block text-left"><asp:Label ID="lbl_mobiel_error" runat="server" CssClass="text-danger" /></div>
<asp:Label ID="Label1" runat="server" Text="请留下您的联系方式" />
<p>手机号 <asp:TextBox ID="txt_mobile_no" runat="server" MaxLength="20" /></p>
<p>姓名 <asp:TextBox ID="txt_name" runat="server" MaxLength="50" /></p>
<asp:Button ID="btn_appointment" runat="server" Text="预约" />
</asp:Panel>
<asp:Panel ID="Panel5" runat="server" Visible="false"><p>预约成功，服务中心将与您联系，感谢您！</p></asp:Panel>
</form>
</body>
</html>
