<%@ Page Language="C#" AutoEventWireup="false" Inherits="WeChat.VerifyCode" %>
