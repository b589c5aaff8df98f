Namespace WeChat
Public Class download
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要将其他任何代码放入用于页创建的代码中。
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        Dim strPath As String = Server.MapPath(Request.QueryString("path"))
        Dim FilStream = System.IO.File.Open(strPath, IO.FileMode.Open)
        Dim FileBuffer(CInt(FilStream.Length) - 1) As Byte
        FilStream.Read(FileBuffer, 0, CInt(FilStream.Length))
        Response.AddHeader("Content-Disposition", "attachment;filename=" + Mid(strPath, strPath.LastIndexOf("\") + 2))
        Response.AddHeader("content-length", FilStream.Length.ToString())
        FilStream.Close()
        Response.Clear()
        Response.BinaryWrite(FileBuffer)
        Response.Flush()
        Response.End()
    End Sub

End Class
End Namespace
