#Region "Imports"

Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Imports Newtonsoft.Json
#End Region

Namespace WeChat
Public Class news_list
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Lists every article of one type, highest AR_KEY first. AR_LINK comes back as an empty column
    ''' so that GetData can write an anchor into each row before binding.
    ''' </summary>
    Dim sql As String = _
    " SELECT AR_KEY,AR_TITLE,'' AR_LINK,AR_ADD_DATE," & _
    "(SELECT CASE WHEN AR_TYPE ='P' THEN '当日限免APP推荐' WHEN AR_TYPE ='O' THEN '优秀APP推荐' WHEN AR_TYPE ='S' THEN '使用技巧' WHEN AR_TYPE ='N' THEN '业界新闻' " & _
    " END)[TYPE_NAME]," & _
    "[AR_LOGO_URL] from WC_ARTICLE " & _
    " WHERE AR_TYPE = @type " & _
    "ORDER BY AR_KEY DESC "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim logbuilder As StringBuilder = New StringBuilder(1024)
        Try
            ' Failures from Search and GetData end up in this Catch and go to a timestamped log
            ' file instead of the page.
            Search()

        Catch ex As Exception
            logbuilder.AppendLine(ex.ToString)

            Dim log_path As String = Server.MapPath("..") & "\files\Log\"
            IO.Directory.CreateDirectory(log_path)
            IO.File.WriteAllText(log_path & "Log_" & Format(Now, "yyyyMMdd_HHmmss_fff") & ".txt", logbuilder.ToString())
        Finally

        End Try

    End Sub


    Private Sub Search()
        Dim dt As DataTable = GetData()

        If dt.Rows.Count > 0 Then

            ' A fresh load always starts the grid on its first page.
            dgd_data.CurrentPageIndex = 0
            dgd_data.DataSource = dt
            dgd_data.DataBind()
            dgd_data.Visible = True

        Else

            dgd_data.Visible = False
            ' An empty result hides the grid and passes a not-found message to comm_fun.mesbox.
            comm_fun.mesbox(Me, "搜索失败,找不到记录!")
        End If
    End Sub
    Private Function GetData() As DataTable

        ' userId and type arrive encrypted and URL-encoded, as news_detail's back handler writes
        ' them. They are decoded here and re-encrypted for each link below.
        Dim userid As String = System.Web.HttpUtility.UrlDecode(DES.Decrypt(Request.QueryString("userId")))
        Dim type As String = System.Web.HttpUtility.UrlDecode(DES.Decrypt(Request.QueryString("type")))
        ' Every detail link carries an encrypted "True" for isVip, so news_detail shows its back
        ' buttons when it is reached from this list.
        Dim isVip As String = System.Web.HttpUtility.UrlEncode(DES.Encrypt("True"))

        Dim cmd As SqlCommand = New SqlCommand()

        cmd.CommandText = sql
        cmd.Connection = comm_fun.get_cn()
        cmd.Connection.Open()

        Dim da As New SqlDataAdapter(cmd)
        Dim ds As New DataSet
        Try
            ' The type is bound as a parameter. An unknown type returns no rows.
            cmd.Parameters.Add("@type", SqlDbType.VarChar).Value = type
            da.Fill(ds)
        Finally
            cmd.Connection.Close()
            cmd.Connection.Dispose()
        End Try
        Dim dt As DataTable = ds.Tables(0)
        ds.Dispose()
        da.Dispose()

        ' The user id is the same for every row, so it is encrypted once, outside the loop.
        Dim userid_encrypt As String = System.Web.HttpUtility.UrlEncode(DES.Encrypt(userid))
        If dt.Rows.Count > 0 Then

            For Each dr As DataRow In dt.Rows

                ' Each AR_KEY is encrypted and URL-encoded so that news_detail can decrypt it back
                ' to the key it queries by. The anchor's text is the article title.
                Dim key As String = System.Web.HttpUtility.UrlEncode(DES.Encrypt(dr("AR_KEY").ToString))
                dr("AR_LINK") = String.Format("<a href= " & " news_detail.aspx?key={0}&userid={1}&isVip={2}&type={3}>{4}</a>", key, userid_encrypt, isVip, System.Web.HttpUtility.UrlEncode(DES.Encrypt(type)), dr("AR_TITLE").ToString)


            Next

        End If
        Return dt
    End Function
    ''' <summary>
    ''' A page change reruns the full query and rebinds the whole table with the new page index,
    ''' leaving the grid to pick that page's rows.
    ''' </summary>
    Private Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgd_data.PageIndexChanged
        Try

            Dim dt As DataTable = GetData()

            If dt.Rows.Count > 0 Then

                dgd_data.CurrentPageIndex = e.NewPageIndex
                dgd_data.DataSource = dt
                dgd_data.DataBind()

            Else

                dgd_data.Visible = False
            End If

        Catch ex As Exception
            ' Unlike Page_Load, a paging failure is written into the response and also passed to
            ' comm_fun.mesbox, rather than logged to a file.
            Response.Write(ex.ToString)
            comm_fun.mesbox(Me, "Pagechange fail.please capture the screen then contact administrator")
        End Try

    End Sub

End Class
End Namespace
