Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The customer pages on the started site. Sign-in goes through the platform stand-in, which
''' signs in the openid written to run/platform/signin_openid.txt; the tests of this class run one at a time.
''' </summary>
Public Class CustomerTests
    ''' <summary>
    ''' Folder shared with the test platform service, which reads signin_openid.txt and writes
    ''' bookings.jsonl and orders.jsonl.
    ''' </summary>
    Private Shared ReadOnly Platform As String = Path.Combine(Browser.RunFolder, "platform")

    ''' <summary>
    ''' Takes alternate names and values, as in F("a","1","b","2"). A repeated name keeps its last
    ''' value, and an odd count throws IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function F(ParamArray kv() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To kv.Length - 1 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    Private Shared Function NewOpenId() As String
        ' Gives 26 characters, new on each call, so rows left by earlier runs are not matched.
        Return "oT" & Guid.NewGuid().ToString("N").Substring(0, 24)
    End Function

    ''' <summary>Opens a page that signs the customer in: to the platform's authorize page and back with a code.</summary>
    Private Shared Function SignIn(ByVal page As String, ByVal openid As String) As Browser
        ' The file is written before the request because the platform service answers the
        ' authorize step with this openid.
        File.WriteAllText(Path.Combine(Platform, "signin_openid.txt"), openid)
        Dim b As New Browser
        b.Get(page)
        ' The site's PlatformUrl setting points the authorize redirect at the local platform
        ' service, so this also checks that rewrite.
        Assert.StartsWith("http://127.0.0.1:8081/connect/oauth2/authorize?", b.Location)
        ' Browser follows no redirect by itself. The first Follow loads the authorize page, which
        ' redirects back with a code; the second loads the page with that code, where
        ' WebAccessOpenId exchanges it and stores the openid in the session.
        b.Follow()
        b.Follow()
        Return b
    End Function

    Private Shared Function MobileOf(ByVal openid As String) As String
        Dim p As New List(Of SqlParameter) From {New SqlParameter("@id", openid)}
        Dim dt = comm_fun.GetDatatable("select CU_MOBILE_NO from WC_CUSTOMER where CU_WECHAT_ID=@id", comm_fun.get_cn(), p)
        ' Nothing when the openid has no customer row, as before binding.
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0).ToString())
    End Function

    Private Shared Function Values(ByVal body As String, ByVal pattern As String) As String
        ' Joins group 1 of every match with commas in page order, or gives "" when nothing
        ' matches.
        Return String.Join(",", Regex.Matches(body, pattern).Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
    End Function

    <Fact>
    Public Sub Register_BindsTheNumberToTheOpenIdOfTheLink()
        Dim id = NewOpenId()
        Dim b As New Browser
        ' The id is sent DES-encrypted and escaped, because Base64 may contain "+", "/" and "="
        ' that a query string would alter.
        b.Get("common/register.aspx?id=" & Uri.EscapeDataString(DES.Encrypt(id)))
        b.PostBack(F("txt_mobile_no", "13812345678", "txt_name", "李四", "btn_register", "绑定"))
        Assert.Contains("成功绑定手机号码和微信号", b.Alerts())
        Assert.Equal("13812345678", MobileOf(id))
        ' Without an id the page shows its error and no register button, so nothing can be bound.
        b.Get("common/register.aspx")
        Assert.Contains("未传入微信ID", b.Body)
        Assert.DoesNotContain("btn_register", b.Body)
    End Sub

    <Fact>
    Public Sub RegisterPhone_BindsTheSignedInCustomer_ThenGoesToTheRepairStatus()
        Dim id = NewOpenId()
        Dim b = SignIn("common/register_phone.aspx", id)
        Assert.Equal(200, b.Status)
        ' The "+86" prefix is accepted here, and a successful bind answers with a 302 rather than
        ' a page.
        b.PostBack(F("txt_mobile_no", "+8615912345678", "txt_name", "赵六", "btn_register", "绑定"))
        Assert.Equal(302, b.Status)
        Assert.EndsWith("RepairStatus_Enquery.aspx", b.Location)
        Assert.Equal("+8615912345678", MobileOf(id))
        ' bound already: straight on; the skip button goes there too
        Assert.EndsWith("RepairStatus_Enquery.aspx", SignIn("common/register_phone.aspx", "oCustBound0001").Location)
        ' A fresh, unbound openid, so that the skip button is what leads on.
        b = SignIn("common/register_phone.aspx", NewOpenId())
        b.PostBack(F("btn_skip", "跳过"))
        Assert.EndsWith("RepairStatus_Enquery.aspx", b.Location)
    End Sub

    <Fact>
    Public Sub MobileNumbers_BothPagesTakeAny1Numbers()
        Dim b As New Browser
        b.Get("common/register.aspx?id=" & Uri.EscapeDataString(DES.Encrypt(NewOpenId())))
        ' Empty gives the fill-in message; ten digits or a "+85" prefix give the wrong-number
        ' message; eleven digits starting with 1 are bound.
        b.PostBack(F("txt_mobile_no", "", "btn_register", "绑定"))
        Assert.Contains("请填写手机号", b.Body)
        For Each bad In {"1381234567", "+8513812345678"}
            b.PostBack(F("txt_mobile_no", bad, "btn_register", "绑定"))
            Assert.Contains("请填写正确的手机号", b.Body)
        Next
        b.PostBack(F("txt_mobile_no", "15912345678", "btn_register", "绑定"))
        Assert.Contains("成功绑定手机号码和微信号", b.Alerts())
        b = SignIn("common/register_phone.aspx", NewOpenId())
        ' register_phone also refuses a ten-digit number that starts with 2.
        b.PostBack(F("txt_mobile_no", "2591234567", "btn_register", "绑定"))
        Assert.Contains("请填写正确的手机号", b.Body)
    End Sub

    <Fact>
    Public Sub AppleBattery_EligibleSerial_NearestCentre_Booking()
        Dim b = SignIn("common/apple_battery.aspx", "oCustShanghai01")
        ' For this Shanghai customer SH02 comes pre-checked in the centre list.
        b.PostBack(F("txt_sn", "ABCQ5XYZGRYG", "btn_check_sn", "检查"))
        Assert.Matches("value=""SH02"" checked", b.Body)
        b.PostBack(F("rbl_center", "SH02", "btn_save", "下一步"))
        ' A random name makes this run's line identifiable in bookings.jsonl, which still holds
        ' the lines of earlier runs.
        Dim name = "王" & Guid.NewGuid().ToString("N").Substring(0, 8)
        b.PostBack(F("txt_mobile_no", "13700000004", "txt_name", name, "btn_appointment", "预约"))
        Assert.Contains("预约成功", b.Body)
        ' Last picks this run's booking, and each expected JSON field must then appear in it,
        ' including RD_TYPE "1".
        Dim booking = File.ReadAllLines(Path.Combine(Platform, "bookings.jsonl")).Last(Function(l) l.Contains(name))
        For Each field In {"""RD_SERIAL_NO"":""ABCQ5XYZGRYG""", """RD_PHONE"":""13700000004""", """RD_WECHAT_ID"":""oCustShanghai01""", """RD_CENTER"":""SH02""", """RD_TYPE"":""1"""}
            Assert.Contains(field, booking)
        Next
    End Sub

    <Fact>
    Public Sub Serial_OutsideTheRangeOrTooShort_IsRefused()
        Dim b = SignIn("common/apple_battery.aspx", "oCustShanghai01")
        b.PostBack(F("txt_sn", "", "btn_check_sn", "检查"))
        Assert.Contains("请填写序列号", b.Alerts())
        ' Each serial differs from the accepted one in a single character or is too short, and
        ' each must leave the centre list out.
        For Each sn In {"ABCQ2XYZGRYG", "ABCQ5XYZGRYA", "ABCQ"}
            b.PostBack(F("txt_sn", sn, "btn_check_sn", "检查"))
            Assert.Contains("不符合本计划条件", b.Body)
            Assert.DoesNotContain("rbl_center", b.Body)
        Next
    End Sub

    <Fact>
    Public Sub NearestCentres_AreThoseOfTheNearestCentresCity_NearestFirst_WithAMainBusiness()
        ' nearest to this customer is BJ03, which has no main business: the other Beijing centres only
        Dim b = SignIn("common/apple_battery.aspx", "oCustBeijing001")
        b.PostBack(F("txt_sn", "ABCQ5XYZGRYG", "btn_check_sn", "检查"))
        ' Values keeps page order, so this also checks that BJ01 is listed before BJ02.
        Assert.Equal("BJ01,BJ02", Values(b.Body, "name=""rbl_center"" value=""(\w+)"""))
        ' no stored location: asked for it, nothing offered
        b = SignIn("common/apple_battery.aspx", NewOpenId())
        b.PostBack(F("txt_sn", "ABCQ5XYZGRYG", "btn_check_sn", "检查"))
        Assert.Contains("请先允许", b.Alerts())
        Assert.Equal("", Values(b.Body, "name=""rbl_center"" value=""(\w+)"""))
    End Sub

    <Fact>
    Public Sub CityList_OffersItsCentres_AndThePickedOneIsChosen()
        Dim b = SignIn("common/apple_battery.aspx", "oCustBeijing001")
        b.PostBack(F("txt_sn", "ABCQ5XYZGRYG", "btn_check_sn", "检查"))
        ' Posting with ddl_city as the event target acts like the list's auto-postback.
        b.PostBack(F("ddl_city", "上海"), "ddl_city")
        Assert.Equal("SH01,SH02", Values(b.Body, "<option value=""(SH\d+)"""))
        ' The page also emits script that reveals the address block.
        Assert.Contains("show('shopAddress');", b.Body)
        b.PostBack(F("ddl_city", "上海", "ddl_center", "SH01"), "ddl_center")
        Assert.Matches("value=""SH01"" checked", b.Body)
    End Sub

    <Fact>
    Public Sub NewsList_PagesOfOneType_DetailWithItsLink_AndBack()
        Dim b As New Browser
        b.Get("common/news_list.aspx?userId=" & Uri.EscapeDataString(DES.Encrypt("u1")) & "&type=" & Uri.EscapeDataString(DES.Encrypt("S")))
        Assert.Contains("屏幕清洁技巧</a>", b.Body)
        Assert.DoesNotContain("业界新闻一", b.Body)
        Assert.DoesNotContain("电池保养技巧", b.Body)
        ' The pager link's __doPostBack target is HTML-encoded with &#39; quotes; posting back
        ' with it and no fields loads page 2.
        b.PostBack(Nothing, Regex.Match(b.Body, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">2<").Groups(1).Value)
        ' The detail link is taken from page 2, since that item is not on page 1.
        Dim link = Regex.Match(b.Body, "<a href=\s*(news_detail\.aspx\?[^>]+)>电池保养技巧</a>").Groups(1).Value
        b.Get("common/" & link)
        Assert.Contains("电池保养技巧", b.Body)
        Assert.Contains("充电到八成即可。", b.Body)
        ' The item's link goes through the site's redirect page, with its target URL-encoded.
        Assert.Contains("redirect?url=https%3a%2f%2fwww.example.com%2ftips%2fbattery", b.Body)
        b.PostBack(F("btn_back", "返回列表"))
        ' The back button redirects with the user id under the lowercase name userid, still
        ' DES-encrypted and escaped; decrypting it gives back "u1".
        Assert.Equal("u1", DES.Decrypt(Uri.UnescapeDataString(Regex.Match(b.Location, "userid=([^&]*)").Groups(1).Value)))
        b.Follow()
        Assert.Contains("屏幕清洁技巧</a>", b.Body)
    End Sub

    <Fact>
    Public Sub NewsPages_AMangledQueryValue_IsLoggedNotShown()
        ' The site writes its logs under files/Log in the source folder, which is reached from the
        ' run folder.
        Dim folder = Path.Combine(Browser.RunFolder, "..", "001_WeChat", "src", "WeChat", "files", "Log")
        ' Listing the files before and after lets Except find the log files this test adds.
        Dim logs = Function() If(Directory.Exists(folder), Directory.GetFiles(folder, "Log_*.txt"), New String() {})
        Dim before = logs()
        Dim b As New Browser
        ' "x" is not Base64, so decrypting type fails. The page must still answer 200, and the
        ' failure must show up in a new log file.
        b.Get("common/news_list.aspx?type=x")
        Assert.Equal(200, b.Status)
        Assert.Contains(logs().Except(before), Function(l) File.ReadAllText(l).Contains("news_list"))
        b.Get("common/news_detail.aspx?key=x")
        ' No exception text may reach the page.
        Assert.DoesNotContain("Exception", b.Body)
        Assert.Contains(logs().Except(before), Function(l) File.ReadAllText(l).Contains("news_detail"))
    End Sub

    Private Shared Function PayParam(ByVal body As String) As Dictionary(Of String, String)
        ' Reads the "name":"value" pairs of the page's payParam object; an unquoted value would
        ' not be matched.
        Dim js = Regex.Match(body, "var payParam = \{([^}]*)\};").Groups(1).Value
        Return Regex.Matches(js, """(\w+)"":""([^""]*)""").Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
    End Function

    <Fact>
    Public Sub PayTest_OrdersForTheSignedInCustomer_AndSignsThePayParameters()
        Dim b As New Browser
        ' A browser with no session is sent to the platform's authorize page first.
        b.Get("common/test_html_pay.aspx?total_fee=1")
        Assert.StartsWith("https://open.weixin.qq.com/connect/oauth2/authorize?appid=YOUR_APP_ID&", b.Location)
        Dim id = NewOpenId()
        ' Signing in through register_phone puts the openid in this browser's session, which the
        ' pay page then uses.
        b = SignIn("common/register_phone.aspx", id)
        b.Get("common/test_html_pay.aspx?total_fee=1")
        Dim pay = PayParam(b.Body)
        ' the stand-in gives a prepay id only to a unified order whose signature is right
        Dim prepay = Regex.Match(pay("package"), "^prepay_id=(wx\w+)$").Groups(1).Value
        ' Single requires exactly one order line with this prepay id.
        Dim order = File.ReadAllLines(Path.Combine(Platform, "orders.jsonl")).Single(Function(l) l.Contains(prepay))
        Assert.Contains("""openid"":""" & id & """", order)
        Assert.Contains("""total_fee"":1,", order)
        Assert.Contains("""trade_state"":""NOTPAY""", order)
        ' the phone checks paySign (MD5 of the sorted parameters and the merchant key) and the time stamp
        Dim text = String.Join("&", pay.Where(Function(kv) kv.Key <> "paySign").OrderBy(Function(kv) kv.Key, StringComparer.Ordinal).Select(Function(kv) kv.Key & "=" & kv.Value)) & "&key=YOUR_API_KEY"
        Using md5 = Security.Cryptography.MD5.Create()
            ' BitConverter gives uppercase hex with dashes, and removing the dashes gives the form
            ' paySign is compared in.
            Assert.Equal(BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", ""), pay("paySign"))
        End Using
        ' The Unix time stamp must lie between five minutes ago and five seconds ahead.
        Assert.InRange(CLng(pay("timeStamp")), DateTimeOffset.UtcNow.ToUnixTimeSeconds() - 300, DateTimeOffset.UtcNow.ToUnixTimeSeconds() + 5)
    End Sub
End Class
