Namespace WeChat
Public Class Global_asax
    Inherits System.Web.HttpApplication

    ''' <summary>A form value that request validation rejects is shown on WELRITRAErrorPage.</summary>
    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        Dim ex As HttpRequestValidationException = TryCast(Server.GetLastError().GetBaseException(), HttpRequestValidationException)
        If ex Is Nothing Then Exit Sub
        Response.Clear()
        Dim page As New WELRITRAErrorPage(ex.Message, Context)
        page.RenderControl()
    End Sub
End Class
End Namespace
