<%@ Application Language="C#" Inherits="WeChat.Global_asax" %>
