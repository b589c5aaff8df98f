#Region "imports"
Imports Aspose.Cells
Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Web.UI.WebControls
#End Region
Namespace WeChat
Partial Public Class upload_image
    Inherits System.Web.UI.Page
    Private img_btn_list As New ArrayList

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Data is bound only on the first request; each postback handler below rebinds the
            ' grid itself after it acts.
            If IsPostBack = False Then
                BindImgs()
            End If
        Catch ex As Exception
            comm_fun.mesbox(Me, ex.ToString)
        End Try
    End Sub
    Private Sub btnUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        Try
            Dim strErr As String = ""
            ' A non-empty string is the validation message, and the method returns before anything
            ' is written to disk or the database.
            strErr = comm_fun.CheckUploadFile(txt_file, "jpg", 512, True)
            If strErr <> "" Then
                comm_fun.mesbox(Me.Page, strErr)
                Return
            End If
            ' The timestamp runs from year to millisecond and is the base name for the original
            ' and for the thumbnail.
            Dim timeName As String = Date.Now.ToString("yyyyMMddHHmmssfff")
            comm_fun.UploadFile(txt_file, "..\files\upload_image\", timeName & ".jpg")
            ' This must come after the upload, because MiniImage reads the original back from
            ' disk.
            SaveSamllPhoto("..\files\upload_image\", timeName)
            ' The browser's file name may include a client path, so only the last
            ' backslash-separated segment is kept as the display name.
            Dim parts As String() = txt_file.PostedFile.FileName.Split(New String() {"\"}, StringSplitOptions.RemoveEmptyEntries)
            Dim name As String = parts(parts.Length - 1)
            save_image_info(name, timeName & ".jpg")
            comm_fun.mesbox(Me.Page, "上传图片成功!")
            BindImgs()
        Catch ex As Exception
            Response.Write(ex.ToString)
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Maps the relative folder to a physical path and removes any old thumbnail of the same name
    ''' before writing a new one.
    ''' </summary>
    Private Sub SaveSamllPhoto(ByVal relativePath As String, ByVal fileName As String)
        Dim filePath As String = System.Web.HttpContext.Current.Server.MapPath(relativePath)
        Dim strImage As String = Path.Combine(filePath, fileName & ".jpg")
        Dim strToImage As String = Path.Combine(filePath, fileName & "_small.jpg")
        If File.Exists(strToImage) Then
            File.Delete(strToImage)
        End If
        MiniImage(strImage, strToImage, 30, 30)
    End Sub
    Private Sub MiniImage(ByVal strSourceFileName As String, ByVal strDesFileName As String, ByVal intWidth As Integer, ByVal intHeight As Integer)
        Using strm As New FileStream(strSourceFileName, FileMode.Open)
            Dim img As System.Drawing.Image = System.Drawing.Image.FromStream(strm)
            Dim intOWidth As Integer = img.Width
            Dim intOHeight As Integer = img.Height

            ' Only the shorter side is scaled, so the longer side stays at 30. For an 800x600
            ' source the height is CInt(30*600/800) = CInt(22.5) = 22, which gives 30x22. A square
            ' or portrait source keeps a height of 30 and scales the width.
            If intOWidth > intOHeight Then
                intHeight = CInt(intHeight * (intOHeight / intOWidth))
            Else
                intWidth = CInt(intWidth * (intOWidth / intOHeight))
            End If
            Dim thumbnail As System.Drawing.Image = img.GetThumbnailImage(intWidth, intHeight, Nothing, System.IntPtr.Zero)
            img.Dispose()
            img = thumbnail
            img.Save(strDesFileName)
            img.Dispose()
        End Using

    End Sub
    ''' <summary>
    ''' imageName is the client's file name and ai_name is the stored timestamp name; the upload
    ''' date comes from the database server and the user comes from Cookies.user_id.
    ''' </summary>
    Private Sub save_image_info(ByVal imageName As String, ByVal ai_name As String)
        Dim cmd As New SqlCommand
        Dim sql As New StringBuilder(64)
        sql.Append("INSERT INTO [WC_ARTICLE_IMAGE]([AI_UPLOAD_NAME],[AI_NAME],[AI_UPLOAD_DATE],[AI_UPLOAD_USER])")
        sql.Append("VALUES(@imageName,@ai_name,GETDATE(),@userName)")
        cmd.Parameters.Add("@imageName", SqlDbType.VarChar).Value = imageName
        cmd.Parameters.Add("@ai_name", SqlDbType.VarChar).Value = ai_name
        cmd.Parameters.Add("@userName", SqlDbType.VarChar).Value = Cookies.user_id
        cmd.CommandText = sql.ToString
        cmd.Connection = comm_fun.get_cn
        ' The connection is opened before the Try, so the Finally disposes it whether or not the
        ' insert throws.
        cmd.Connection.Open()
        Try
            cmd.ExecuteNonQuery()
        Finally
            cmd.Connection.Dispose()
        End Try
    End Sub
    Private Sub BindImgs()
        Dim data As DataTable = GetData()
        If data.Rows.Count > 0 Then
            For Each item As DataRow In data.Rows
                item("IMG_SRC") = String.Format("..\files\upload_image\{0}_small.jpg", item("AI_NAME").ToString.Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries)(0))
            Next
            dgd_data.Visible = True
            dgd_data.DataSource = data
            dgd_data.DataBind()
        Else
            dgd_data.Visible = False
        End If

    End Sub
    Public Function GetData() As DataTable
        Dim sql As New StringBuilder(64)
        ' The empty img_src column gives each row a writable IMG_SRC field, and newest rows come
        ' first by ai_key.
        sql.Append("select ''[img_src],* from [wc_article_image] order by ai_key desc")
        Dim cn As SqlConnection = comm_fun.get_cn
        cn.Open()
        Dim dt As DataTable
        Try
            dt = comm_fun.GetDatatable(sql.ToString, cn)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
        If dt.Rows.Count > 0 Then
            For Each item As DataRow In dt.Rows
                item("IMG_SRC") = String.Format("..\files\upload_image\{0}", item("AI_NAME").ToString())
            Next

        End If
        Return dt
    End Function
    Private Sub dgd_data_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgd_data.ItemDataBound
        Try
            If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
                Dim lbl As Label = CType(e.Item.FindControl("lblPhotoName"), Label)
                Dim name As String = lbl.Text

                ' Absolute URLs are built from the request's host with a fixed /wechat/ prefix, so
                ' the copied links point to the same server.
                Dim imgPath As String = String.Format("http://{0}/wechat/files/upload_image/{1}", Request.Url.Host, name)
                ' Uses the parts before and after the first dot, so "stamp.jpg" gives
                ' "stamp_small.jpg", the same name SaveSamllPhoto writes.
                Dim smallImgName As String = String.Format("{0}_small.{1}", name.Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries)(0), name.Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries)(1))
                Dim smallImgPath As String = String.Format("http://{0}/wechat/files/upload_image/{1}", Request.Url.Host, smallImgName)

                CType(e.Item.FindControl("lblUploadName"), Label).Attributes("onclick") = String.Format("javascript:copyImgPath('{0}');", imgPath)
                CType(e.Item.FindControl("img"), System.Web.UI.WebControls.Image).Attributes("onclick") = String.Format("javascript:copyImgPath('{0}');", imgPath)
                CType(e.Item.FindControl("lblCopySmallLink"), Label).Attributes("onclick") = String.Format("javascript:copyImgPath('{0}');", smallImgPath)
                ' If the user cancels the confirm dialog, the script returns false and no postback
                ' or ItemCommand follows.
                CType(e.Item.FindControl("lnkDelete"), LinkButton).Attributes("onclick") = "javascript:return confirm('确定删除?');"

            End If
        Catch ex As Exception
            Response.Write(ex.ToString)
            comm_fun.mesbox(Me, "操作失败,请抓取画面与管理员联系")

        End Try
    End Sub
    'Delete
    Private Sub dgd_data_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgd_data.ItemCommand
        Try
            ' The string comparison is case-sensitive, so the link's CommandName must be exactly
            ' "delete".
            If e.CommandName = "delete" Then
                Dim lbl As Label = CType(e.Item.FindControl("lblPhotoName"), Label)
                Dim name As String = lbl.Text

                Dim cmd As New SqlCommand
                Dim sql As New StringBuilder(64)
                sql.Append(" DELETE FROM [WC_ARTICLE_IMAGE] where AI_NAME =@ai_name")
                cmd.Parameters.Add("@ai_name", SqlDbType.VarChar).Value = name
                cmd.CommandText = sql.ToString
                cmd.Connection = comm_fun.get_cn
                cmd.Connection.Open()
                Try
                    cmd.ExecuteNonQuery()
                Finally
                    cmd.Connection.Dispose()
                End Try

                ' The database row is removed before the files are. The thumbnail path always ends
                ' in "_small.jpg", whatever the original's extension.
                Dim fPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, String.Format("files\upload_image\{0}", name))
                Dim smallFPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, String.Format("files\upload_image\{0}_small.jpg", name.Split(New String() {"."}, StringSplitOptions.RemoveEmptyEntries)(0)))
                File.Delete(fPath)
                File.Delete(smallFPath)

                ' The grid is rebound so the deleted row disappears on the same postback.
                BindImgs()
                comm_fun.mesbox(Me, "删除成功！")
            End If
        Catch ex As Exception
            comm_fun.mesbox(Me, ex.Message)
        End Try
    End Sub
    Private Sub PageChange(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgd_data.PageIndexChanged
        Try
            ' The data is queried again because the grid keeps no data source across
            ' postbacks; BindImgs shows the thumbnails.
            dgd_data.CurrentPageIndex = e.NewPageIndex
            BindImgs()
        Catch ex As Exception
            Response.Write(ex.ToString)
            comm_fun.mesbox(Me, "Pagechange fail.please capture the screen then contact administrator")
        End Try

    End Sub

End Class
End Namespace
