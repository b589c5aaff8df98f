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

    ''' <summary>
    ''' The path query value is mapped and passed through GetFullPath, which collapses segments such
    ''' as "..". The check below therefore compares the real target, not the raw request text.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        Dim strPath As String = IO.Path.GetFullPath(Server.MapPath(Request.QueryString("path")))
        ' Only the files of the export folder, the one the download links name, are sent.
        If Not strPath.StartsWith(Server.MapPath("~/files/export").TrimEnd("/"c, "\"c) & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            ' Requests outside the folder get 404, so nothing reveals whether the file exists.
            Response.StatusCode = 404
            Return
        End If
        Dim FileBuffer() As Byte
        Using FilStream = System.IO.File.Open(strPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' The upper bound is Length minus one, so the array holds exactly Length bytes, and
            ' CInt limits files to under 2 GB.
            ReDim FileBuffer(CInt(FilStream.Length) - 1)
            FilStream.Read(FileBuffer, 0, CInt(FilStream.Length))
            Response.AddHeader("Content-Disposition", "attachment;filename=" + IO.Path.GetFileName(strPath))
            Response.AddHeader("content-length", FilStream.Length.ToString())
        End Using
        ' Clear drops buffered page output but keeps the headers added above. End then stops the
        ' rest of the page lifecycle after the bytes are flushed.
        Response.Clear()
        Response.BinaryWrite(FileBuffer)
        Response.Flush()
        Response.End()
    End Sub

End Class
End Namespace
