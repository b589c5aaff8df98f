Namespace WeChat
''' <summary>
''' 登录用户的信息, 保存在浏览器的 cookie 中 (值经 URL 编码)
''' </summary>
Public Class Cookies
    ''' <summary>
    ''' Returns "" for a missing cookie, so callers compare with "" rather than Nothing. The value
    ''' comes back as the browser sent it, with no decoding here.
    ''' </summary>
    Private Shared Function GetValue(ByVal name As String) As String
        Dim cookie As HttpCookie = HttpContext.Current.Request.Cookies(name)
        If cookie Is Nothing Then Return ""
        Return cookie.Value
    End Function

    ''' <summary>
    ''' Writes to the response, so the browser sends the new value only on its next request. Every
    ''' value is URL-encoded first; for example, a space becomes "+".
    ''' </summary>
    Private Shared Sub SetValue(ByVal name As String, ByVal value As String)
        HttpContext.Current.Response.Cookies(name).Value = HttpUtility.UrlEncode(value)
    End Sub

    Public Shared Property user_id() As String
        Get
            Return GetValue("user_id")
        End Get
        Set(ByVal value As String)
            SetValue("user_id", value)
        End Set
    End Property

    Public Shared Property user_name() As String
        Get
            Return GetValue("user_name")
        End Get
        Set(ByVal value As String)
            SetValue("user_name", value)
        End Set
    End Property

    Public Shared Property user_type() As String
        Get
            Return GetValue("user_type")
        End Get
        Set(ByVal value As String)
            SetValue("user_type", value)
        End Set
    End Property

    Public Shared Property function_right() As String
        Get
            ' This is the only getter that passes the value through UrlDecode, reversing the
            ' encoding SetValue applied.
            Return HttpUtility.UrlDecode(GetValue("function_right"))
        End Get
        Set(ByVal value As String)
            SetValue("function_right", value)
        End Set
    End Property

    Public Shared Property IsPasswordOverdue() As Boolean
        Get
            ' The value is stored as Boolean.ToString(), "True" or "False", which UrlEncode leaves
            ' unchanged; a missing cookie reads as False.
            Return GetValue("IsPasswordOverdue") = "True"
        End Get
        Set(ByVal value As Boolean)
            SetValue("IsPasswordOverdue", value.ToString())
        End Set
    End Property

    ''' <summary>The log-in has expired once the user id cookie is gone.</summary>
    Public Shared Function IsExpired() As Boolean
        ' A user_id cookie with an empty value also counts as expired, since GetValue returns that
        ' "" as it is.
        Return GetValue("user_id") = ""
    End Function
End Class
End Namespace
