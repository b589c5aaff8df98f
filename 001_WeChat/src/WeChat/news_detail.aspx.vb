#Region "Imports"

Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Imports Newtonsoft.Json

#End Region

Namespace WeChat
Public Class news_detail
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Query for one article by key. The CASE turns the one-letter AR_TYPE code into its display
    ''' name and yields NULL for any other code. AR_LINK is an empty placeholder column that this
    ''' page never fills.
    ''' </summary>
    Dim sql As String = _
    " SELECT AR_KEY,AR_TITLE,'' as AR_LINK,AR_ADD_DATE,AR_CONTENT," & _
    "(SELECT CASE WHEN AR_TYPE ='P' THEN '当日限免APP推荐' WHEN AR_TYPE ='O' THEN '优秀APP推荐' WHEN AR_TYPE ='S' THEN '使用技巧' WHEN AR_TYPE ='N' THEN '业界新闻' " & _
    " END)[TYPE_NAME]," & _
    "[AR_LOGO_URL] ,[AR_OTHER_URL] " & _
    "from WC_ARTICLE WHERE AR_KEY= @key "
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            ' Each query value goes through DES.Decrypt and is then URL-decoded. news_list builds
            ' its links in the reverse order, encrypting first and then URL-encoding.
            Dim ar_key As String = System.Web.HttpUtility.UrlDecode(DES.Decrypt(Request.QueryString("key")))
            Dim userId As String = System.Web.HttpUtility.UrlDecode(DES.Decrypt(Request.QueryString("userId")))
            Dim isVip As String = System.Web.HttpUtility.UrlDecode(DES.Decrypt(Request.QueryString("isVip")))

            ' isVip must be a string VB can convert to Boolean, such as "True" or "False".
            ' Anything else throws here, the Catch logs it, and the page renders without content.
            ' Links from news_list always carry an encrypted "True".
            btn_back.Visible = CType(isVip, Boolean)
            btn_back1.Visible = CType(isVip, Boolean)

            Dim cmd As SqlCommand = New SqlCommand()
            Dim strSql As New StringBuilder(64)
            strSql.Append(sql)

            cmd.CommandText = strSql.ToString()
            cmd.Connection = comm_fun.get_cn()

            ' The decrypted key is bound as a parameter rather than joined into the SQL text.
            cmd.Parameters.Add("@key", SqlDbType.VarChar).Value = ar_key

            cmd.Connection.Open()
            Dim da As New SqlDataAdapter(cmd)
            Dim ds As New DataSet
            ' The Finally closes and disposes the connection even when Fill throws, and the
            ' exception still reaches the outer Catch.
            Try
                da.Fill(ds)
            Finally
                cmd.Connection.Close()
                cmd.Connection.Dispose()
            End Try
            Dim dt As DataTable = ds.Tables(0)
            ds.Dispose()
            da.Dispose()

            ' When no article matches the key, the labels and the literal stay empty and no
            ' message is shown.
            If dt.Rows.Count > 0 Then

                Dim dr As DataRow = dt.Rows(0)
                lbl_title.Text = dr("AR_TITLE").ToString
                lbl_type.Text = dr("TYPE_NAME").ToString

                ' The value is trimmed before the test, so a whitespace-only AR_OTHER_URL counts
                ' as absent. A DBNull becomes an empty string through ToString.
                Dim hasOtherUrl As Boolean = Not String.IsNullOrEmpty(dr("AR_OTHER_URL").ToString.Trim)

                Dim html As StringBuilder = New StringBuilder(100)
                html.AppendLine("<table width='100%'>")
                html.AppendLine("<tr>")
                ' AR_CONTENT is inserted as raw markup, so the stored content must supply its own
                ' cells inside this row.
                html.AppendLine(dr("AR_CONTENT").ToString)
                html.AppendLine("</tr>")
                If hasOtherUrl Then
                    html.AppendLine("<tr>")
                    html.AppendLine("<td style ='text-align:center;'>")

                    ' The outside address is URL-encoded so that it travels as a single query
                    ' value of the redirect link.
                    html.AppendLine(String.Format("<a href='https://mp.weixin.qq.com/mp/redirect?url={0}'><image src='../images/link.jpg'></image></a>", System.Web.HttpUtility.UrlEncode(dr("AR_OTHER_URL").ToString)))
                    html.AppendLine("</td>")
                    html.AppendLine("</tr>")
                End If
                html.AppendLine("</table>")
                lit_content.Text = html.ToString()

            End If

        Catch ex As Exception
            ' The error goes to the log folder, not to the visitor.
            Dim log_path As String = Server.MapPath("..") & "\files\Log\"
            IO.Directory.CreateDirectory(log_path)
            ' The millisecond timestamp in the file name puts errors from separate requests into
            ' separate files.
            IO.File.WriteAllText(log_path & "Log_" & Format(Now, "yyyyMMdd_HHmmss_fff") & ".txt", ex.ToString)

        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Both back buttons share this handler. It decrypts userId and type and re-encrypts them, so
    ''' news_list receives them in the form its GetData reads. Query-string keys are matched without
    ''' regard to case, so "userid" from news_list links and "userId" here resolve alike.
    ''' </summary>
    Protected Sub btn_back_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn_back.Click, btn_back1.Click
        Dim userid As String = System.Web.HttpUtility.UrlDecode(DES.Decrypt(Request.QueryString("userId")))
        Dim type As String = System.Web.HttpUtility.UrlDecode(DES.Decrypt(Request.QueryString("type")))

        Response.Redirect(String.Format("news_list.aspx?userid={0}&type={1}", System.Web.HttpUtility.UrlEncode(DES.Encrypt(userid)), System.Web.HttpUtility.UrlEncode(DES.Encrypt(type))))

    End Sub

End Class
End Namespace
