' Builds a standalone HTML error page that tells the user their input contained unsafe characters
' or special symbols, then sends it as the whole response. The constructor stores the offending
' text and the request context. RenderControl asks GetHtmlString for the markup, which calls
' ResolveUrl for the two image paths. It writes the lines, clears the server error and ends the
' response.
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web
Namespace WeChat
Public Class WELRITRAErrorPage

    ''' <summary>
    ''' Offending input shown on the page; it is HTML-encoded before output.
    ''' </summary>
    Private str_error_content As String

    Private Context As HttpContext
    Public Sub New(ByVal _str_error_content As String, ByVal _Context As HttpContext)
        str_error_content = _str_error_content
        Context = _Context
    End Sub

    ''' <summary>
    ''' Returns the page as an ordered list of markup lines; RenderControl writes them back to back
    ''' with no separators.
    ''' </summary>
    Private Function GetHtmlString() As List(Of String)
        Dim reval As New List(Of String)

        reval.Add("<!DOCTYPE html>")
        reval.Add("<html>")
        reval.Add("<head>")
        reval.Add("<title>Error</title>")
        reval.Add("<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" />")
        reval.Add("<style>")
        reval.Add("*{ margin: 0; padding: 0; }")
        reval.Add("body{ font-family: ""Arial"",""微软雅黑"",""黑体"",""宋体"",sans-serif; }")
        reval.Add(".container{width: 650px;margin: 12% auto 0;}")
        reval.Add(".container:after{content:''; display: block;clear: both;}")
        reval.Add(".container .left{float: left;}")
        reval.Add(".container .left h2{padding: 10px 0;margin:  28px 0;border-bottom: 2px solid #d2d7d5;}")
        reval.Add(".container .left p{color: #767879;font-weight: bold;font-size: 18px;letter-spacing: 1px;padding: 3px 0;word-break: break-all;}")
        reval.Add(".container .left .text-important{color: #E65252;}")
        reval.Add(".container .left button{background: #00b7ee; width: 136px;height: 40px; border: none;border-radius: 3px;color: white; font-size: 18px; font-weight: bold; margin-top: 28px;cursor: pointer;}")
        reval.Add(".container .right{float: right;padding: 16px;}")
        reval.Add("</style>")
        reval.Add("</head>")
        reval.Add("<body>")
        reval.Add("<div class=""container"">")
        reval.Add("<div class=""left"">")
        reval.Add("<h2><img src=""" & ResolveUrl("~/images/error_text.jpg") & """ alt=""Error"" /></h2>")
        reval.Add("<p>您所输入的内容，含有不安全字符或者特殊符号：</p>")
        ' Encoding shows the rejected input as text, so "<b>" appears as "&lt;b&gt;" instead of
        ' being parsed as markup.
        reval.Add("<p class=""text-important"">" & HttpUtility.HtmlEncode(str_error_content) & "</p>")
        reval.Add("<p>请点下面按钮，返回到页面修改后，再操作，谢谢！</p>")
        ' Steps the browser back one history entry so the user can edit the input and resubmit.
        reval.Add("<button onclick=""javascript:history.go(-1)"" >&lt;返回</button>")
        reval.Add("</div>")
        reval.Add("<div class=""right""><img src=""" & ResolveUrl("~/images/error_img.jpg") & """></div>")
        reval.Add("</div>")
        reval.Add("</body>")
        reval.Add("</html>")

        Return reval
    End Function

    Private Function ResolveUrl(str_url As String) As String

        ' The handler is not a Page when the request is served by, for example, a generic handler;
        ' then there is no page to resolve against.
        Dim handlerPage As Page = TryCast(Context.CurrentHandler, Page)

        If (handlerPage Is Nothing) Then
            ' "~/images/error_img.jpg" becomes "../images/error_img.jpg", a path one directory
            ' above the request's folder.
            Return str_url.Replace("~", "..")
        End If

        Return handlerPage.ResolveClientUrl(str_url)
    End Function


    Public Sub RenderControl()
        Dim str_list As List(Of String) = GetHtmlString()

        Context.Response.AddHeader("content-type", "text/html")
        For Each s As String In str_list
            Context.Response.Write(s)
        Next

        ' The error is cleared first, because ending the response stops this thread; no later
        ' handler output is added after this page.
        Context.Server.ClearError()

        Context.Response.End()
    End Sub

End Class
End Namespace
