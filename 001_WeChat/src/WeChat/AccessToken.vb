' Holds an access token and its expiry value, both as strings starting empty.
Imports System.Web
Namespace WeChat
Public Class AccessToken
    Public access_token As String
    Public expires_in As String

    Public Sub New()
        access_token = ""
        expires_in = ""

    End Sub
End Class
End Namespace
