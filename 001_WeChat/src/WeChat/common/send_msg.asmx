<%@ WebService Language="C#" Class="WeChat.send_msg" %>
