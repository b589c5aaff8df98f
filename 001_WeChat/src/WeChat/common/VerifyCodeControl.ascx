<%@ Control Language="C#" AutoEventWireup="false" Inherits="WeChat.VerifyCodeControl" %>
<asp:HiddenField ID="htxt_vcode" runat="server" /><asp:HiddenField ID="htxt_spm" runat="server" /><asp:HiddenField ID="htxt_url" runat="server" /><asp:HiddenField ID="htxt_count" runat="server" /><asp:HiddenField ID="htxt_direction" runat="server" />
<input type="text" class="vc-answer" size="6" autocomplete="off" /> <img class="vc-img" alt="验证码" title="看不清? 点击换一张" style="vertical-align:middle;cursor:pointer" />
