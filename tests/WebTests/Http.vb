Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' A browser for the tests: keeps cookies, follows no redirect by itself, and posts a page back with
''' its hidden fields (view state, event validation, ...) as a browser would.
''' </summary>
Public Class Browser
    Public Shared ReadOnly Site As String = "http://127.0.0.1/wechat/"
    Public Shared ReadOnly RunFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "run"))
    Public Cookies As New CookieContainer
    Public Status As Integer
    Public Location As String
    Public Body As String = ""
    Public Headers As WebHeaderCollection
    Public Url As String

    ''' <summary>Loads the rows the tests need (TestRows.sql) into the started database, once, before the site is first used.</summary>
    Shared Sub New()
        Using cn = comm_fun.get_cn()
            cn.Open()
            Dim cmd As New SqlCommand(File.ReadAllText(Path.Combine(RunFolder, "..", "tests", "WebTests", "TestRows.sql")), cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Opens a page, path relative to the site (e.g. "login.aspx").</summary>
    Public Function [Get](ByVal page As String) As String
        Return Send(If(page.StartsWith("http"), page, Site & page), Nothing, Nothing, Nothing)
    End Function

    ''' <summary>Follows the last redirect.</summary>
    Public Function Follow() As String
        Return [Get](New Uri(New Uri(Url), Location).AbsoluteUri)
    End Function

    ''' <summary>Posts the last page back with its hidden fields, the given fields and the event target.</summary>
    Public Function PostBack(ByVal fields As Dictionary(Of String, String), Optional ByVal eventTarget As String = "", Optional ByVal eventArgument As String = "") As String
        Dim form = HiddenFields()
        form("__EVENTTARGET") = eventTarget
        form("__EVENTARGUMENT") = eventArgument
        If fields IsNot Nothing Then
            For Each kv In fields
                form(kv.Key) = kv.Value
            Next
        End If
        Dim data = String.Join("&", form.Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(If(kv.Value, ""))))
        Return Send(Url, "application/x-www-form-urlencoded", Encoding.UTF8.GetBytes(data), Nothing)
    End Function

    ''' <summary>The last page's hidden fields (view state, event validation, ...).</summary>
    Private Function HiddenFields() As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Body, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            form(WebUtility.HtmlDecode(Regex.Match(m.Value, "name=""([^""]*)""").Groups(1).Value)) = WebUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        Return form
    End Function

    ''' <summary>Posts a multipart form (the last page's hidden fields, the fields, and one file).</summary>
    Public Function PostFile(ByVal fields As Dictionary(Of String, String), ByVal fileField As String, ByVal fileName As String, ByVal content As Byte()) As String
        Dim boundary = "----b" & Guid.NewGuid().ToString("N")
        Dim ms As New MemoryStream
        Dim write = Sub(s As String)
                        Dim b = Encoding.UTF8.GetBytes(s)
                        ms.Write(b, 0, b.Length)
                    End Sub
        Dim form = HiddenFields()
        For Each kv In fields
            form(kv.Key) = kv.Value
        Next
        For Each kv In form
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & kv.Key & """" & vbCrLf & vbCrLf & kv.Value & vbCrLf)
        Next
        write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & fileField & """; filename=""" & fileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
        ms.Write(content, 0, content.Length)
        write(vbCrLf & "--" & boundary & "--" & vbCrLf)
        Return Send(Url, "multipart/form-data; boundary=" & boundary, ms.ToArray(), Nothing)
    End Function

    Public Function Send(ByVal address As String, ByVal contentType As String, ByVal data As Byte(), ByVal extraHeaders As Dictionary(Of String, String)) As String
        Dim request = CType(WebRequest.Create(address), HttpWebRequest)
        request.CookieContainer = Cookies
        request.AllowAutoRedirect = False
        If extraHeaders IsNot Nothing Then
            For Each kv In extraHeaders
                If kv.Key = "Referer" Then request.Referer = kv.Value Else request.Headers(kv.Key) = kv.Value
            Next
        End If
        If data IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = contentType
            Using s = request.GetRequestStream()
                s.Write(data, 0, data.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using response
            Status = CInt(response.StatusCode)
            Location = response.Headers("Location")
            Headers = response.Headers
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Body = reader.ReadToEnd()
            End Using
        End Using
        If data Is Nothing OrElse Status = 200 Then Url = address
        Return Body
    End Function

    ''' <summary>The alert texts the page's startup scripts show (comm_fun.mesbox).</summary>
    Public Function Alerts() As String
        Return String.Join("|", Regex.Matches(Body, "alert\('((?:[^'\\]|\\.)*)'\)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
    End Function
End Class
