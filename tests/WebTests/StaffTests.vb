Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>The staff pages on the started site as a person uses them, then the rules they rest on.</summary>
Public Class StaffTests
    ''' <summary>
    ''' The password used for the staff01 and lock01 accounts; the forgotten-password mail must
    ''' contain it.
    ''' </summary>
    Private Const Pwd As String = "pass1234"

    ''' <summary>Reads the captcha image as a person does: Debian's tesseract-ocr reads "a + b = c" (or "a x b = c") off a
    ''' cleaned, enlarged copy; a reading whose sum does not hold is dropped for a new image. Gives the fields the control's script fills.</summary>
    Private Shared Function Captcha(ByVal b As Browser) As Dictionary(Of String, String)
        ' Up to 60 images are tried. Each round asks with a new spm, and that spm is posted back
        ' together with the answer.
        For i = 1 To 60
            Dim spm = Guid.NewGuid().ToString("N"), file = Path.GetTempFileName()
            Dim request = CType(WebRequest.Create(Browser.Site & "common/verifycode/verifycode.aspx?spm=" & spm), HttpWebRequest)
            ' Sharing the Browser's cookie container keeps the image request in the same session
            ' as the later post-back.
            request.CookieContainer = b.Cookies
            Using response = request.GetResponse(), image As New Bitmap(response.GetResponseStream())
                Assert.Equal("image/png", response.ContentType)
                ' The cleaned copy goes to a temporary PNG file that tesseract reads and that is
                ' deleted after each round.
                Clean(image).Save(file, Imaging.ImageFormat.Png)
            End Using
            ' --psm 7 reads the image as a single text line, and the whitelist limits the output
            ' to digits, +, x and =.
            Dim ocr = Process.Start(New ProcessStartInfo("tesseract", file & " - --psm 7 -c tessedit_char_whitelist=0123456789+x=") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            ' Standard output is read to its end before WaitForExit. Spaces are then dropped, so
            ' "3 + 4 = 7" becomes "3+4=7".
            Dim text = ocr.StandardOutput.ReadToEnd().Replace(" ", "").Trim()
            ocr.WaitForExit()
            IO.File.Delete(file)
            Dim m = Regex.Match(text, "^(\d+)([+x])(\d+)=(\d+)$")
            ' Only a reading whose arithmetic holds is used, and its c is the answer: "12x3=36"
            ' passes, while "12+3=16" fails and a new image is fetched.
            If m.Success AndAlso If(m.Groups(2).Value = "+", CInt(m.Groups(1).Value) + CInt(m.Groups(3).Value), CInt(m.Groups(1).Value) * CInt(m.Groups(3).Value)) = CInt(m.Groups(4).Value) Then
                Return New Dictionary(Of String, String) From {{"VerifyCodeControl$htxt_spm", spm}, {"VerifyCodeControl$htxt_vcode", m.Groups(4).Value}}
            End If
        Next
        Throw New Exception("no captcha image could be read")
    End Function

    ''' <summary>Keeps the black text (the lines and dots are lighter), follows the strike-through line across
    ''' the image and drops its one pixel high points, enlarges four times.</summary>
    Private Shared Function Clean(ByVal image As Bitmap) As Bitmap
        Dim w = image.Width, h = image.Height
        ' The arrays carry an extra row above and below, so image row y is row y+1 here. Rows 0
        ' and h+1 are never dark, which keeps the y-1 and y+1 lookups in range at the edges.
        Dim dark(w - 1, h + 1) As Boolean, best(w - 1, h + 1) As Integer, from(w - 1, h + 1) As Integer
        For x = 0 To w - 1
            For y = 0 To h - 1
                Dim c = image.GetPixel(x, y)
                ' Dark means not transparent and R+G+B below 360, that is, an average under 120
                ' per channel: (100,100,100) is dark, while (130,130,130) is not.
                dark(x, y + 1) = c.A > 0 AndAlso CInt(c.R) + c.G + c.B < 360
            Next
        Next
        ' A thin point is a dark pixel with light pixels directly above and below it, the shape a
        ' one-pixel-high line leaves.
        Dim thin = Function(x As Integer, y As Integer) dark(x, y) AndAlso Not dark(x, y - 1) AndAlso Not dark(x, y + 1)
        ' best(x, y): the most one pixel high points on a line from the left edge to (x, y); a step up or down costs two.
        For x = 0 To w - 1
            For y = 1 To h
                ' from(x, y) keeps the row of the previous column that the best path came from; it
                ' starts as the same row.
                from(x, y) = y
                If x > 0 Then
                    best(x, y) = best(x - 1, y)
                    For Each y2 In {y - 1, y + 1}
                        ' A diagonal step wins only if it beats staying level after paying two.
                        ' For example, level 5 against diagonal 8 gives 6 with from set to y2,
                        ' while diagonal 6 gives 4 and loses.
                        If y2 >= 1 AndAlso y2 <= h AndAlso best(x - 1, y2) - 2 > best(x, y) Then best(x, y) = best(x - 1, y2) - 2 : from(x, y) = y2
                    Next
                End If
                If thin(x, y) Then best(x, y) += 1
            Next
        Next
        ' The path ends at the right-edge row with the highest score. OrderByDescending is stable,
        ' so among tied rows the topmost wins.
        Dim line = Enumerable.Range(1, h).OrderByDescending(Function(y) best(w - 1, y)).First()
        ' Walking from right to left along from clears only the thin points on the path; where the
        ' line crosses a digit's thicker strokes, the pixels stay dark.
        For x = w - 1 To 0 Step -1
            Dim before = from(x, line)
            If thin(x, line) Then dark(x, line) = False
            line = before
        Next
        ' A white margin of 4 pixels on each side, then the whole picture at four times the size:
        ' a 100x30 image becomes 432x152.
        Dim bw As New Bitmap(w + 8, h + 8), big As New Bitmap(bw.Width * 4, bw.Height * 4)
        Using g = Graphics.FromImage(bw)
            g.Clear(Color.White)
        End Using
        For x = 0 To w - 1
            For y = 0 To h - 1
                ' Padded row y+1 is drawn back as image row y, shifted 4 pixels in from the
                ' margin.
                If dark(x, y + 1) Then bw.SetPixel(x + 4, y + 4, Color.Black)
            Next
        Next
        Using g = Graphics.FromImage(big)
            g.InterpolationMode = Drawing2D.InterpolationMode.Bilinear
            ' Bilinear scaling smooths the enlarged block pixels into grey edges, which the
            ' threshold below turns back into pure black and white.
            g.DrawImage(bw, 0, 0, big.Width, big.Height)
        End Using
        For x = 0 To big.Width - 1
            For y = 0 To big.Height - 1
                big.SetPixel(x, y, If(big.GetPixel(x, y).R < 140, Color.Black, Color.White))
            Next
        Next
        Return big
    End Function

    ''' <summary>login.aspx filled in as a person does; a captcha misread is read again.</summary>
    Private Shared Sub LogIn(ByVal b As Browser, ByVal id As String, ByVal password As String)
        ' Up to three tries. Only the captcha-error alert leads to another try; any other outcome
        ' returns at once, and after three misreads the method returns without failing.
        For i = 1 To 3
            ' Each try reloads the form before a captcha is read for it.
            b.Get("login.aspx")
            Dim f = Captcha(b)
            f("txt_ID") = id : f("txt_pwd") = password : f("btn_submit") = "登录"
            b.PostBack(f)
            If b.Alerts() <> "验证码错误!" Then Return
        Next
    End Sub

    ''' <summary>The mobile app's log-in: the token "id/expiry" in Password_Encrypt_ASC's form (four hex digits a character),
    ''' posted from a page on the host that App_LoginIP names.</summary>
    Private Shared Function AppLogIn(ByVal expiry As DateTime, Optional ByVal referer As String = "http://127.0.0.1/app/") As Browser
        Dim b As New Browser
        ' Each character of "staff01/yyyy-MM-dd HH:mm:ss" becomes its UTF-16 code as four
        ' lower-case hex digits, so "s" gives 0073 and "/" gives 002f, and the token is four times
        ' the length of the text.
        Dim token = String.Concat((("staff01/" & expiry.ToString("yyyy-MM-dd HH:mm:ss")).Select(Function(c) AscW(c).ToString("x4"))))
        ' This is a plain form post with from=app and the token, with no captcha; the referer
        ' header names the page it claims to come from.
        b.Send(Browser.Site & "login.aspx", "application/x-www-form-urlencoded", Encoding.UTF8.GetBytes("from=app&txt_UserID=" & WebUtility.UrlEncode(token)), New Dictionary(Of String, String) From {{"Referer", referer}})
        Return b
    End Function

    ''' <summary>The innermost table rows (a grid's items, also those of a nested grid).</summary>
    Private Shared Function Rows(ByVal html As String) As IEnumerable(Of String)
        ' The lookahead stops a match from crossing any opening <tr. An outer row that holds a
        ' nested table therefore cannot reach a </tr>, and the inner rows match instead;
        ' Singleline lets the dot cross newlines.
        Return Regex.Matches(html, "<tr[^>]*>(?:(?!<tr[ >]).)*?</tr>", RegexOptions.Singleline).Cast(Of Match).Select(Function(m) m.Value)
    End Function

    ''' <summary>The postback target of the link with that text, in the first table row holding rowText.</summary>
    Private Shared Function Target(ByVal html As String, ByVal linkText As String, Optional ByVal rowText As String = "") As String
        ' Rows are tried in document order, and the empty default rowText is contained in every
        ' row, so without it the first row holding such a link wins.
        For Each row In Rows(html).Where(Function(r) r.Contains(rowText))
            ' The target is the first __doPostBack argument as the href shows it HTML-encoded
            ' (&#39; for quotes), with an empty second argument, and the link text must match
            ' exactly.
            Dim link = Regex.Match(row, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)""[^>]*>" & Regex.Escape(linkText) & "</a>")
            If link.Success Then Return link.Groups(1).Value
        Next
        Throw New Exception("no link " & linkText & " in a row with " & rowText)
    End Function

    Private Shared Function Field(ByVal html As String, ByVal id As String) As String
        ' Controls inside grids get prefixed names, so this finds the full posted name ending in
        ' $id, such as prefix$txtReplyContent; it gives an empty string when there is none.
        Return Regex.Match(html, "name=""([^""]*\$" & id & ")""").Groups(1).Value
    End Function

    Private Shared Function Outbox() As String
        Return File.ReadAllText(Path.Combine(Browser.RunFolder, "platform", "outbox.jsonl"))
    End Function

    Private Shared Function Jpeg(ByVal width As Integer, ByVal height As Integer) As Byte()
        ' Only the size matters to the tests; a fresh bitmap of that size is encoded as JPEG.
        Using image As New Bitmap(width, height), ms As New MemoryStream
            image.Save(ms, Imaging.ImageFormat.Jpeg)
            Return ms.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub LogIn_LeadsToMainWithTheUsersCookies()
        Dim b As New Browser
        ' An unknown ID first, then the real one in the same browser, so the failed attempt must
        ' not block the next log-in.
        LogIn(b, "nobody", Pwd)
        Assert.Equal("登陆失败,员工工号不存在!", b.Alerts())
        LogIn(b, "staff01", Pwd)
        Assert.Equal("/wechat/main.aspx", b.Location)
        Dim cookies = b.Cookies.GetCookies(New Uri(Browser.Site))
        Assert.Equal("staff01", cookies("user_id").Value)
        ' The rights cookie holds the function codes URL-encoded: %2c is a comma, so the value
        ' reads WC01,WC02.
        Assert.Equal("WC01%2cWC02", cookies("function_right").Value)
        ' The AUTH cookie is looked for in the raw Set-Cookie header rather than in the cookie
        ' container.
        Assert.Contains("AUTH=", b.Headers("Set-Cookie"))
    End Sub

    <Fact>
    Public Sub AppToken_LogsIn_AnExpiredOneIsTurnedAway()
        Dim b = AppLogIn(Now.AddHours(1))
        Assert.Equal("/wechat/main.aspx", b.Location)
        ' An expiry one minute in the past is refused with an alert instead of a redirect.
        Assert.Equal("请在APP界面重新登录，或者在此界面重新登录。", AppLogIn(Now.AddMinutes(-1)).Alerts())
        ' a page of another host is not the app's
        Assert.Null(AppLogIn(Now.AddHours(1), "http://app.example/").Location)
    End Sub

    <Fact>
    Public Sub ForgottenPassword_IsMailedToTheUser()
        Dim b As New Browser
        b.Get("login.aspx")
        ' The forgot-password button is posted with the ID alone, without any captcha fields.
        b.PostBack(New Dictionary(Of String, String) From {{"txt_ID", "staff01"}, {"btn_forget_pwd", "忘记密码"}})
        Assert.Equal("您的密码已发送到您的公司邮箱。", b.Alerts())
        ' Of the mails written to mail/new, the last one addressed to staff01 is taken.
        Dim mail = Directory.GetFiles(Path.Combine(Browser.RunFolder, "mail", "new")).Select(AddressOf File.ReadAllText).Last(Function(m) m.Contains("To: staff01@company.example"))
        ' The body follows the first blank line and is base64 of UTF-8 text; Convert skips the
        ' leading newlines as whitespace.
        Dim body = Encoding.UTF8.GetString(Convert.FromBase64String(mail.Substring(mail.IndexOf(vbLf & vbLf))))
        Assert.Contains("您的密码是: " & Pwd, body)
    End Sub

    <Fact>
    Public Sub CaptchaImage_ItsAnswerIsAcceptedOnce()
        Dim b As New Browser
        b.Get("login.aspx")
        Dim f = Captcha(b)
        f("txt_ID") = "staff01" : f("txt_pwd") = Pwd : f("btn_submit") = "登录"
        b.PostBack(f)
        ' A 302 means the answer was accepted and the browser is being sent on.
        Assert.Equal(302, b.Status)
        b.Get("login.aspx")
        ' The same spm and answer posted again on a freshly loaded form must now fail, so each
        ' answer is good once.
        b.PostBack(f)
        Assert.Equal("验证码错误!", b.Alerts())
        ' the image is the whole answer: nothing follows the PNG's end
        Dim png = New WebClient().DownloadData(Browser.Site & "common/verifycode/verifycode.aspx?spm=x")
        ' A PNG ends with the 12-byte IEND chunk (length, type, CRC), so the type name starts 8
        ' bytes from the end.
        Assert.Equal("IEND", Encoding.ASCII.GetString(png, png.Length - 8, 4))
    End Sub

    <Fact>
    Public Sub Main_ShowsTheUserAndTheStaffPages()
        Dim b = AppLogIn(Now.AddHours(1))
        b.Get("main.aspx")
        Assert.Contains(">王五</span>", b.Body)
        For Each page In {"customer_news_reply.aspx", "customer_news_reply2.aspx", "upload_Image.aspx"}
            Assert.Contains("href=""common/" & page & """", b.Body)
        Next
    End Sub

    <Fact>
    Public Sub CustomerNewsReply_RepliesDeletesAndPages()
        Dim b = AppLogIn(Now.AddHours(1))
        b.Get("common/customer_news_reply.aspx")
        ' Reply opens an edit row for the matching message; Cancel must close it, with no reply
        ' box left.
        b.PostBack(Nothing, Target(b.Body, "回复", "电池什么时候能换好?"))
        b.PostBack(Nothing, Target(b.Body, "取消"))
        Assert.DoesNotContain("txtReplyContent", b.Body)
        b.PostBack(Nothing, Target(b.Body, "回复", "电池什么时候能换好?"))
        ' A reply of a single space is refused like an empty one.
        b.PostBack(New Dictionary(Of String, String) From {{Field(b.Body, "txtReplyContent"), " "}}, Target(b.Body, "发送"))
        Assert.Equal("请填写回复内容！", b.Alerts())
        Dim reply = "已换好 " & Guid.NewGuid().ToString("N")
        b.PostBack(New Dictionary(Of String, String) From {{Field(b.Body, "txtReplyContent"), reply}}, Target(b.Body, "发送"))
        Assert.Equal("已成功回复会员甲", b.Alerts())
        Assert.Contains(reply, b.Body)
        ' The reply is also sent out, and the outbox line holds the member's openid next to the
        ' exact text.
        Assert.Contains("""touser"":""oVip0001"",""content"":""" & reply & """", Outbox())
        ' Markup stored in a message is shown HTML-encoded rather than rendered.
        Assert.Contains("&lt;i&gt;好的&lt;/i&gt;", b.Body)
        ' Switching to the other customers' messages, then to page 2 of that list, where the
        ' broken-screen message is found.
        b.PostBack(Nothing, Target(b.Body, "其他客户留言"))
        b.PostBack(Nothing, Target(b.Body, "2"))
        Assert.Contains("屏幕碎了", b.Body)
        b.PostBack(Nothing, Target(b.Body, "删除", "发错了"))
        Assert.Equal("删除成功", b.Alerts())
        Assert.DoesNotContain("发错了", b.Body)
    End Sub

    <Fact>
    Public Sub CustomerNewsReply2_RepliesWithAType_MarksDeletesAndPages()
        Dim b = AppLogIn(Now.AddHours(1))
        b.Get("common/customer_news_reply2.aspx")
        ' This message is not on the first page of the member grid dgMsg but on page 2.
        Assert.DoesNotContain("电池什么时候能换好?", b.Body)
        b.PostBack(Nothing, Target(b.Body, "2", "dgMsg"))
        Assert.Contains("电池什么时候能换好?", b.Body)
        b.PostBack(Nothing, Target(b.Body, "1", "dgMsg"))
        ' Clicking the row's mark link flips it: the row turns red, and its link then offers the
        ' other state.
        b.PostBack(Nothing, Target(b.Body, "非重点", "门店几点开门?"))
        ' (?is) lets the match ignore case and cross lines; the row opened with color:red must
        ' hold the new link text before any nested row begins.
        Assert.Matches("(?is)<tr style=""color:red;"">(?:(?!<tr).)*>重点</a>", Rows(b.Body).First(Function(r) r.Contains("门店几点开门?")))
        b.PostBack(Nothing, Target(b.Body, "回复", "可以上门取机吗?"))
        Dim reply = "可以 " & Guid.NewGuid().ToString("N")
        Dim fields = New Dictionary(Of String, String) From {{Field(b.Body, "txtReplyContent"), reply}}
        b.PostBack(fields, Target(b.Body, "发送"))
        ' Without a message type the send is refused; once a type value is set, the send goes
        ' through and the type's name shows in the list.
        Assert.Equal("请填写信息类型！", b.Alerts())
        fields(Field(b.Body, "cbo_type_edit")) = "01"
        b.PostBack(fields, Target(b.Body, "发送"))
        Assert.Equal("已成功回复会员甲", b.Alerts())
        Assert.Contains("咨询", b.Body)
        Assert.Contains("""content"":""" & reply & """", Outbox())
        ' The row to delete is found by its message as the page shows it, HTML-encoded.
        b.PostBack(Nothing, Target(b.Body, "删除", "&lt;b&gt;谢谢&lt;/b&gt;"))
        Assert.Equal("删除成功", b.Alerts())
        Assert.DoesNotContain("谢谢", b.Body)
        b.PostBack(Nothing, Target(b.Body, "其他客户"))
        ' Customer names are collected from the label of each row in the general-customer grid.
        Dim firstPage = Regex.Matches(b.Body, "lblCustomerName[^>]*>([^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        b.PostBack(Nothing, Target(b.Body, "2", "dgGeneralCustomer"))
        Dim secondPage = Regex.Matches(b.Body, "lblCustomerName[^>]*>([^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        ' With the test data, the first page holds five names, the second holds one, and no name
        ' is on both.
        Assert.Equal(5, firstPage.Count)
        Assert.Single(secondPage)
        Assert.DoesNotContain(secondPage(0), firstPage)
    End Sub

    <Fact>
    Public Sub UploadImage_SavesWithAThumbnail_DeletesAndPages()
        Dim b = AppLogIn(Now.AddHours(1))
        b.Get("common/upload_Image.aspx")
        For i = 1 To 6
            ' Six uploads, so the list spans two pages; the client path is a Windows path, and the
            ' page shows only its file name.
            b.PostFile(New Dictionary(Of String, String) From {{"btnUpload", "上传"}}, "txt_file", "C:\photos\photo" & i & ".jpg", Jpeg(60, 40))
            Assert.Equal("上传图片成功!", b.Alerts())
        Next
        ' The stored name of 17 digits plus .jpg is the first such span after the shown name
        ' photo6.jpg.
        Dim name = Regex.Match(b.Body, ">photo6\.jpg</span>.*?>(\d{17}\.jpg)</span>", RegexOptions.Singleline).Groups(1).Value
        Dim folder = Path.Combine(Browser.RunFolder, "..", "001_WeChat", "src", "WeChat", "files", "upload_image")
        Using thumb As New Bitmap(Path.Combine(folder, name.Replace(".jpg", "_small.jpg")))
            ' The thumbnail, saved beside the image with _small added, is half of the 60x40 upload
            ' on each side.
            Assert.Equal(New Size(30, 20), thumb.Size)
        End Using
        ' the link a staff member copies opens the image
        Dim link = Regex.Match(b.Body, "(http://[^&]*/wechat/files/upload_image/" & name & ")&#39;").Groups(1).Value
        Dim image As New Browser
        image.Get(link)
        Assert.Equal("image/jpeg", image.Headers("Content-Type"))
        b.PostBack(Nothing, Target(b.Body, "2"))
        ' photo1.jpg, uploaded first, is looked for on page 2.
        name = Regex.Match(b.Body, ">photo1\.jpg</span>.*?>(\d{17}\.jpg)</span>", RegexOptions.Singleline).Groups(1).Value
        b.PostBack(Nothing, Target(b.Body, "删除", name))
        Assert.Equal("删除成功！", b.Alerts())
        Assert.DoesNotContain(name, b.Body)
        ' Both the image and its thumbnail must be gone from the folder.
        Assert.False(File.Exists(Path.Combine(folder, name)) OrElse File.Exists(Path.Combine(folder, name.Replace(".jpg", "_small.jpg"))))
    End Sub

    <Fact>
    Public Sub TitleShowsTheUser_TabsShowTheirPanel()
        Dim b = AppLogIn(Now.AddHours(1))
        b.Get("common/customer_news_reply2.aspx")
        ' The title control shows the user's name in its label on this page too.
        Assert.Contains("title1_lbl_user_name"">王五<", b.Body)
        Assert.Contains("id=""panel_vip_customer""", b.Body)
        ' Each tab shows only its own panel, so the member panel is gone once the other tab is
        ' chosen.
        b.PostBack(Nothing, Target(b.Body, "其他客户"))
        Assert.Contains("id=""panel_general_customer""", b.Body)
        Assert.DoesNotContain("id=""panel_vip_customer""", b.Body)
    End Sub

    <Fact>
    Public Sub UnsafeInput_ShowsTheErrorPage()
        Dim b As New Browser
        b.Get("login.aspx")
        ' A value holding <script> brings up the error page instead of an alert, and the page
        ' echoes the field's name with its value encoded.
        b.PostBack(New Dictionary(Of String, String) From {{"txt_ID", "<script>"}, {"btn_forget_pwd", "忘记密码"}})
        Assert.Contains("您所输入的内容，含有不安全字符或者特殊符号", b.Body)
        Assert.Contains("txt_ID=&quot;&lt;script&gt;&quot;", b.Body)
    End Sub

    <Fact>
    Public Sub TenWrongPasswords_DeactivateTheAccount()
        Dim b As New Browser
        ' Ten wrong passwords through the full captcha log-in, each answered with the
        ' wrong-password alert.
        For i = 1 To 10
            LogIn(b, "lock01", "wrong")
            Assert.StartsWith("密码错误, 可能是你的密码已被", b.Alerts())
        Next
        LogIn(b, "lock01", Pwd)
        ' The eleventh try, with the right password, is refused as well, since the account is now
        ' inactive.
        Assert.StartsWith("登录密码错误超过10次或者帐号未激活。", b.Alerts())
        ' an administrator activates the account again: the failures before that count no more
        Threading.Thread.Sleep(1100)
        Using cn = comm_fun.get_cn()
            cn.Open()
            ' The account is activated again directly in the database, through the connection that
            ' comm_fun gives.
            Call New SqlClient.SqlCommand("update wc_user set ur_active=1, UR_LAST_ACTIVE_DATE=GETDATE() where ur_user_id='lock01'", cn).ExecuteNonQuery()
        End Using
        LogIn(b, "lock01", Pwd)
        Assert.Equal("/wechat/main.aspx", b.Location)
    End Sub

    <Fact>
    Public Sub ForgottenPassword_IsMailedThreeTimesADay()
        ' Counting the mails to mail01 before and after means that mails left by earlier runs or
        ' other tests do not matter.
        Dim mails = Function() Directory.GetFiles(Path.Combine(Browser.RunFolder, "mail", "new")).Count(Function(f) File.ReadAllText(f).Contains("To: mail01@"))
        Dim before = mails()
        Dim b As New Browser
        b.Get("login.aspx")
        For i = 1 To 4
            b.PostBack(New Dictionary(Of String, String) From {{"txt_ID", "mail01"}, {"btn_forget_pwd", "忘记密码"}})
            ' The first three requests mail the password; only the fourth gets the limit alert,
            ' and it sends nothing.
            Assert.Equal(i = 4, b.Alerts().StartsWith("你已尝试按"))
        Next
        Assert.Equal(before + 3, mails())
    End Sub

    <Fact>
    Public Sub UploadImage_RefusesOtherTypesAndLargeFiles()
        Dim b = AppLogIn(Now.AddHours(1))
        b.Get("common/upload_Image.aspx")
        ' A .png name with JPEG bytes is refused, so the name decides the type, not the content.
        b.PostFile(New Dictionary(Of String, String) From {{"btnUpload", "上传"}}, "txt_file", "photo.png", Jpeg(60, 40))
        Assert.Equal("只能上传 jpg 格式的文件!", b.Alerts())
        ' VB gives the upper bound, so this array holds 512*1024+1 = 524289 bytes, one over 512
        ' KB.
        b.PostFile(New Dictionary(Of String, String) From {{"btnUpload", "上传"}}, "txt_file", "big.jpg", New Byte(512 * 1024) {})
        Assert.Equal("文件大小不能超过 512 KB!", b.Alerts())
    End Sub

    <Fact>
    Public Sub ExpiredLogIn_LeadsToLogin()
        Dim b As New Browser
        ' A fresh browser without log-in cookies is sent to the log-in page.
        b.Get("common/customer_news_reply.aspx")
        Assert.Equal("/wechat/login.aspx", b.Location)
    End Sub
End Class
