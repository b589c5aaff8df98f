Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.UI.HtmlControls
Imports Newtonsoft.Json

Namespace WeChat
''' <summary>
''' 公用函数: 数据库、页面提示、微信平台接口、上传与邮件
''' </summary>
Public Class comm_fun
    Public Enum DateType
        IsOnlyDateTimeType
    End Enum

    Private Shared token As New AccessToken
    ''' <summary>
    ''' MinValue makes the first GetToken call fetch a token.
    ''' </summary>
    Private Shared token_expire As DateTime = DateTime.MinValue

#Region "数据库"
    Public Shared Function get_cn() As SqlConnection
        ' Each call returns a new, unopened connection that the caller owns and should close, for
        ' example with CloseConnection.
        Return New SqlConnection(ConfigurationManager.ConnectionStrings("WeChat").ConnectionString)
    End Function

    Private Shared Function GetAdapter(ByVal sql As String, ByVal cn As SqlConnection, ByVal params As IEnumerable(Of SqlParameter), Optional ByVal trans As SqlTransaction = Nothing) As SqlDataAdapter
        ' A given trans must belong to cn, or the command fails when it runs; Nothing runs without
        ' a transaction.
        Dim cmd As New SqlCommand(sql, cn, trans)
        If params IsNot Nothing Then
            For Each p As SqlParameter In params
                ' A SqlParameter can sit in only one command's collection at a time, so the same
                ' parameter objects cannot be passed to a second call.
                cmd.Parameters.Add(p)
            Next
        End If
        Return New SqlDataAdapter(cmd)
    End Function

    ''' <summary>A closed connection is opened and closed again by the adapter; an open one stays open.</summary>
    Public Shared Function GetDatatable(ByVal sql As String, ByVal cn As SqlConnection, Optional ByVal params As List(Of SqlParameter) = Nothing) As DataTable
        Dim dt As New DataTable
        GetAdapter(sql, cn, params).Fill(dt)
        Return dt
    End Function

    Public Shared Function GetDataSet(ByVal sql As String, ByVal cn As SqlConnection, ByVal params As List(Of SqlParameter)) As DataSet
        Dim ds As New DataSet
        GetAdapter(sql, cn, params).Fill(ds)
        Return ds
    End Function

    Public Shared Function getds(ByVal sql As String, ByVal cn As SqlConnection, ByVal params() As SqlParameter, ByVal table_name As String, ByVal trans As SqlTransaction) As DataSet
        Dim ds As New DataSet
        ' A table_name of "" or Nothing (equal in a VB string comparison) fills under the
        ' adapter's default name "Table"; otherwise the first table takes the given name.
        If table_name = "" Then
            GetAdapter(sql, cn, params, trans).Fill(ds)
        Else
            GetAdapter(sql, cn, params, trans).Fill(ds, table_name)
        End If
        Return ds
    End Function

    Public Shared Sub CloseConnection(ByVal cn As SqlConnection)
        If cn Is Nothing Then Exit Sub
        ' Errors from Close and Dispose are swallowed, so this can run in a Finally block without
        ' replacing the first exception. Nothing is ignored.
        Try
            cn.Close()
            cn.Dispose()
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "转换"
    Public Shared Function convert_string(ByVal value As Object) As String
        ' Nothing and DBNull both become "", so database fields can be read without null checks.
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString()
    End Function

    Public Shared Function convert_date(ByVal value As Object, ByVal format As String, ByVal type As DateType) As String
        Dim s As String = convert_string(value)
        ' Unparsable text yields "" instead of throwing; IsDate and CDate both follow the current
        ' culture.
        If s = "" OrElse Not IsDate(s) Then Return ""
        ' An empty format falls back to year-month-day with 24-hour time and seconds.
        If format = "" Then format = "yyyy-MM-dd HH:mm:ss"
        Return CDate(s).ToString(format)
    End Function

    Public Shared Function convert_to_zero(ByVal value As String) As Double
        ' "7200" gives 7200, while "", Nothing or "abc" give 0 instead of throwing.
        If IsNumeric(value) Then Return CDbl(value)
        Return 0
    End Function

    Public Shared Function ConvertDateTimeInt(ByVal time As DateTime) As Long
        ' The epoch is read as UTC and moved into local time, so subtracting gives Unix seconds
        ' for a local time. At UTC+8 it becomes 08:00 local on the epoch day, and a local time one
        ' hour after that gives 3600. CLng rounds any fractional second.
        Return CLng((time - New DateTime(1970, 1, 1).ToLocalTime()).TotalSeconds)
    End Function
#End Region

#Region "页面提示"
    Private Shared Function js_string(ByVal message As String) As String
        ' Builds a single-quoted JavaScript literal: quotes are escaped, CR is dropped and LF
        ' becomes \n, so "It's" + CRLF + "ok" becomes 'It\'s\nok'.
        Return "'" & message.Replace("'", "\'").Replace(vbCr, "").Replace(vbLf, "\n") & "'"
    End Function

    Public Shared Sub mesbox(ByVal page As Page, ByVal message As String)
        ' The script key "mesbox" is shared with mesbox_new, and a page registers a given type and
        ' key only once, so only the first message of a request is shown. Browser.Alerts reads
        ' these alerts back.
        page.ClientScript.RegisterStartupScript(page.GetType(), "mesbox", "alert(" & js_string(message) & ");", True)
    End Sub

    Public Shared Sub mesbox_new(ByVal page As Page, ByVal message As String, ByVal control_id As String)
        ' After the alert, the script focuses the element with control_id if the page has one; a
        ' missing element is skipped without a script error.
        page.ClientScript.RegisterStartupScript(page.GetType(), "mesbox", "alert(" & js_string(message) & ");var c=document.getElementById(" & js_string(control_id) & ");if(c){c.focus();}", True)
    End Sub
#End Region

#Region "微信平台"
    ''' <summary>The platform's hosts as the code names them, led to the host that PlatformUrl in web.config names.</summary>
    Private Shared Function PlatformUrl(ByVal url As String) As String
        Dim host As String = ConfigurationManager.AppSettings("PlatformUrl")
        ' Without a PlatformUrl setting, requests go to the platform unchanged.
        If String.IsNullOrEmpty(host) Then Return url
        Return Regex.Replace(url, "^https://(api|api\.mch|open)\.weixin\.qq\.com", host.TrimEnd("/"c), RegexOptions.IgnoreCase)
    End Function

    Public Shared Function GetDataFromUrl(ByVal url As String, ByVal postData As String) As String
        Using client As New WebClient
            client.Encoding = Encoding.UTF8
            ' UploadString sends postData as UTF-8 and throws WebException on an error status
            ' instead of returning the body.
            Return client.UploadString(PlatformUrl(url), "POST", postData)
        End Using
    End Function

    Private Shared Function GetUrl(ByVal url As String) As String
        Using client As New WebClient
            client.Encoding = Encoding.UTF8
            Return client.DownloadString(PlatformUrl(url))
        End Using
    End Function

    ''' <summary>The service account's access token, kept until it expires.</summary>
    Public Shared Function GetToken() As String
        SyncLock token
            ' Nothing and "" both count as having no token. The lock on the shared token object
            ' lets concurrent requests share one fetch rather than each asking the platform.
            If token.access_token = "" OrElse DateTime.Now >= token_expire Then
                Dim answer As String = GetUrl("https://api.weixin.qq.com/cgi-bin/token?grant_type=client_credential&appid=" & ConfigurationManager.AppSettings("AppId") & "&secret=" & ConfigurationManager.AppSettings("AppSecret"))
                Dim new_token As AccessToken = JsonConvert.DeserializeObject(Of AccessToken)(answer)
                ' An answer without access_token, such as an error reply, is thrown with its full
                ' text.
                If String.IsNullOrEmpty(new_token.access_token) Then Throw New Exception(answer)
                token.access_token = new_token.access_token
                ' Expiry is set 60 seconds early so the token is not used just as it lapses;
                ' expires_in "7200" keeps it for 7140 s. A missing or non-numeric expires_in gives
                ' 0, which is an expiry already past, so the next call fetches again.
                token_expire = DateTime.Now.AddSeconds(convert_to_zero(new_token.expires_in) - 60)
            End If
            Return token.access_token
        End SyncLock
    End Function

    Public Shared Function GetJasonTxt(ByVal openId As String, ByVal content As String) As String
        ' Produces {"touser":…,"msgtype":"text","text":{"content":…}}, with properties in
        ' declaration order.
        Return JsonConvert.SerializeObject(New With {.touser = openId, .msgtype = "text", .text = New With {.content = content}})
    End Function

    Public Shared Function PostRequestToWecharServer(Of T)(ByVal data As PostData) As T
        ' Posts data.JsonData to data.PostUrl and maps the JSON answer onto T; fields missing from
        ' the answer keep T's defaults.
        Return JsonConvert.DeserializeObject(Of T)(GetDataFromUrl(data.PostUrl, data.JsonData))
    End Function

    Public Shared Function GetWebAccessOpenId() As String
        ' Both entry points share WebAccessOpenId and differ only in which AppId/AppSecret pair of
        ' web.config they pass.
        Return WebAccessOpenId(ConfigurationManager.AppSettings("AppId"), ConfigurationManager.AppSettings("AppSecret"))
    End Function

    Public Shared Function GetWebAccessOpenIdForApple() As String
        Return WebAccessOpenId(ConfigurationManager.AppSettings("AppleAppId"), ConfigurationManager.AppSettings("AppleAppSecret"))
    End Function

    ''' <summary>
    ''' Web sign-in: without a code the browser is sent to the platform's authorize page, which
    ''' comes back to this page with one; the code is then exchanged for the user's openid.
    ''' </summary>
    Private Shared Function WebAccessOpenId(ByVal app_id As String, ByVal secret As String) As String
        Dim context As HttpContext = HttpContext.Current
        ' Each sign-in reaches this twice: first without a code, then on the platform's return to
        ' the same URL with the code added.
        Dim code As String = context.Request.QueryString("code")
        If String.IsNullOrEmpty(code) Then
            ' redirect_uri is this page's full, escaped URL, so the platform brings the browser
            ' back here. Response.Redirect with one argument also ends the response.
            context.Response.Redirect(PlatformUrl("https://open.weixin.qq.com/connect/oauth2/authorize?appid=" & app_id & "&redirect_uri=" & HttpUtility.UrlEncode(context.Request.Url.AbsoluteUri) & "&response_type=code&scope=snsapi_base&state=STATE#wechat_redirect"))
            Return ""
        End If
        ' The code is exchanged on the server, together with the secret, for the user's openid.
        Dim answer As String = GetUrl("https://api.weixin.qq.com/sns/oauth2/access_token?appid=" & app_id & "&secret=" & secret & "&code=" & code & "&grant_type=authorization_code")
        Dim access As WebAccess = JsonConvert.DeserializeObject(Of WebAccess)(answer)
        If String.IsNullOrEmpty(access.openid) Then Throw New Exception(answer)
        ' The openid is kept in the session, where later pages of the visit can read it without
        ' another round trip.
        context.Session("openid") = access.openid
        Return access.openid
    End Function
#End Region

#Region "门店与位置"
    Public Shared Sub UpdateAppleCache()
        Dim cn As SqlConnection = get_cn()
        Try
            ' Runs on an unopened connection. The left join keeps centres whose city has no
            ' WC_CITY row, giving them a DBNull city.
            Dim dt As DataTable = GetDatatable("select ce.ce_code,ce.ce_desc,ce.cb_address,ce.CE_GPS_LAT,ce.CE_GPS_LNG,ce.ce_belong_city,ct.city,ce.main from WC_SERVICE_CENTER ce left join WC_CITY ct on ce.ce_belong_city = ct.ct_id", cn)
            ' Empty business and distance columns are added for callers to fill in per request.
            dt.Columns.Add("business", GetType(String))
            dt.Columns.Add("distance", GetType(Double))
            ' DateTime.MaxValue means no absolute expiry. The table leaves the cache after 30
            ' minutes without use, and this must be called again to reload it.
            HttpContext.Current.Cache.Insert("apple", dt, Nothing, DateTime.MaxValue, TimeSpan.FromMinutes(30))
        Finally
            ' The connection is closed even when the query throws.
            CloseConnection(cn)
        End Try
    End Sub

    ''' <summary>WGS-84 (the platform's GPS) to the map's BD-09 coordinates, through GCJ-02.</summary>
    Public Shared Function convert_gps(ByVal lng As Double, ByVal lat As Double) As GPSpoint
        ' a and ee enter the formulas below as an ellipsoid's semi-major axis in metres and its
        ' squared eccentricity.
        Const a As Double = 6378245.0
        Const ee As Double = 0.00669342162296594
        ' Offsets are measured from 105°E, 35°N, and the polynomial and sine terms give the shift
        ' in metres. Arguments come lng first, lat second.
        Dim x As Double = lng - 105.0, y As Double = lat - 35.0
        Dim dlat As Double = -100.0 + 2.0 * x + 3.0 * y + 0.2 * y * y + 0.1 * x * y + 0.2 * Math.Sqrt(Math.Abs(x)) _
            + (20.0 * Math.Sin(6.0 * x * Math.PI) + 20.0 * Math.Sin(2.0 * x * Math.PI)) * 2.0 / 3.0 _
            + (20.0 * Math.Sin(y * Math.PI) + 40.0 * Math.Sin(y / 3.0 * Math.PI)) * 2.0 / 3.0 _
            + (160.0 * Math.Sin(y / 12.0 * Math.PI) + 320 * Math.Sin(y * Math.PI / 30.0)) * 2.0 / 3.0
        Dim dlng As Double = 300.0 + x + 2.0 * y + 0.1 * x * x + 0.1 * x * y + 0.1 * Math.Sqrt(Math.Abs(x)) _
            + (20.0 * Math.Sin(6.0 * x * Math.PI) + 20.0 * Math.Sin(2.0 * x * Math.PI)) * 2.0 / 3.0 _
            + (20.0 * Math.Sin(x * Math.PI) + 40.0 * Math.Sin(x / 3.0 * Math.PI)) * 2.0 / 3.0 _
            + (150.0 * Math.Sin(x / 12.0 * Math.PI) + 300.0 * Math.Sin(x / 30.0 * Math.PI)) * 2.0 / 3.0
        Dim radlat As Double = lat / 180.0 * Math.PI
        ' magic is 1 − e²·sin²(lat), from which the meridian and parallel radii of curvature
        ' follow.
        Dim magic As Double = 1 - ee * Math.Sin(radlat) * Math.Sin(radlat)
        Dim sqrtmagic As Double = Math.Sqrt(magic)
        ' Dividing metres by radius·π/180 turns each shift into degrees. Latitude uses the
        ' meridian radius a(1−e²)/magic^1.5, and longitude uses a/√magic·cos(lat).
        Dim gcj_lat As Double = lat + (dlat * 180.0) / ((a * (1 - ee)) / (magic * sqrtmagic) * Math.PI)
        Dim gcj_lng As Double = lng + (dlng * 180.0) / (a / sqrtmagic * Math.Cos(radlat) * Math.PI)
        ' The second step puts GCJ-02 into polar form, nudges the radius and angle by small
        ' periodic terms, and then adds the fixed 0.0065/0.006 offsets.
        Dim x_pi As Double = Math.PI * 3000.0 / 180.0
        Dim z As Double = Math.Sqrt(gcj_lng * gcj_lng + gcj_lat * gcj_lat) + 0.00002 * Math.Sin(gcj_lat * x_pi)
        Dim theta As Double = Math.Atan2(gcj_lat, gcj_lng) + 0.000003 * Math.Cos(gcj_lng * x_pi)
        Return New GPSpoint With {.lng = z * Math.Cos(theta) + 0.0065, .lat = z * Math.Sin(theta) + 0.006}
    End Function
#End Region

#Region "上传、邮件、来访IP"
    ''' <summary>"" when the chosen file has the extension and is no larger than max_kb.</summary>
    Public Shared Function CheckUploadFile(ByVal file As HtmlInputFile, ByVal ext As String, ByVal max_kb As Integer, ByVal required As Boolean) As String
        ' Checks run in order: missing file, extension, then size, and the first failure's message
        ' is returned. A missing file counts as an error only when required is set.
        If file.PostedFile Is Nothing OrElse file.PostedFile.FileName = "" Then
            Return IIf(required, "请选择要上传的文件!", "")
        End If
        ' The extension is compared without its dot and case-insensitively, so "photo.JPG" passes
        ' for ext "jpg".
        If Not Path.GetExtension(file.PostedFile.FileName).TrimStart("."c).Equals(ext, StringComparison.OrdinalIgnoreCase) Then
            Return "只能上传 " & ext & " 格式的文件!"
        End If
        ' For example, max_kb 500 allows up to 512000 bytes.
        If file.PostedFile.ContentLength > max_kb * 1024 Then
            Return "文件大小不能超过 " & max_kb & " KB!"
        End If
        Return ""
    End Function

    Public Shared Sub UploadFile(ByVal file As HtmlInputFile, ByVal folder As String, ByVal file_name As String)
        ' folder is a virtual path mapped under the site; CreateDirectory does nothing if the
        ' folder already exists.
        Dim path As String = HttpContext.Current.Server.MapPath(folder)
        Directory.CreateDirectory(path)
        file.PostedFile.SaveAs(System.IO.Path.Combine(path, file_name))
    End Sub

    ''' <summary>SMTP host and port come from web.config's system.net/mailSettings.</summary>
    Public Shared Sub SendMail(ByVal from_address As String, ByVal to_address As String, ByVal subject As String, ByVal body As String)
        Using client As New Net.Mail.SmtpClient
            client.Send(New Net.Mail.MailMessage(from_address, to_address, subject, body))
        End Using
    End Sub

    ''' <summary>"" when the caller's address is among the AllowIP addresses of web.config.</summary>
    Public Shared Function IsValidIP() As String
        Dim ip As String = HttpContext.Current.Request.UserHostAddress
        ' A missing setting becomes "", which gives one empty entry that matches no address.
        ' Entries are compared exactly, so a space after a comma stays part of the next entry.
        Dim allowed As String() = convert_string(ConfigurationManager.AppSettings("AllowIP")).Split(","c)
        If Array.IndexOf(allowed, ip) >= 0 Then Return ""
        Return "IP " & ip & " 没有权限"
    End Function
#End Region
End Class
End Namespace
