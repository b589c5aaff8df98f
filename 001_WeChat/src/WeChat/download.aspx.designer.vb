Option Strict On
Option Explicit On

Namespace WeChat
Partial Public Class download
End Class
End Namespace
