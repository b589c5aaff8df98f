Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Data
Imports Newtonsoft.Json
Imports System.Text
Namespace WeChat
''' <summary>
''' Server side of a WeChat JSAPI payment test page: it creates a unified order for the session's
''' openid, then signs the parameters that the in-browser payment call needs.
''' </summary>
Public Class test_html_pay
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Stays empty unless the session has an openid and both order creation and signing finish
    ''' without an exception.
    ''' </summary>
    Public wxJsApiParam As String = ""
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' openID 如果没有创建的话，就不在微信上，需要跳转

            If IsNothing(Session("openid")) Then
                ' With no openid in the session, the user is sent through WeChat OAuth with
                ' snsapi_base scope, and the redirect_uri names a different page.
                Response.Redirect("https://open.weixin.qq.com/connect/oauth2/authorize?appid=YOUR_APP_ID&redirect_uri=http%3a%2f%2fwww.payshop.example%2fwechat%2fcommon%2ftest_html_product.aspx&response_type=code&scope=snsapi_base&state=test#wechat_redirect")
                Exit Sub
            Else
                Dim wx_openid As String = Convert.ToString(Session("openid"))
                ' Passed unchanged into the order's total_fee field, and is Nothing when the query
                ' parameter is absent.
                Dim fee As String = Request.QueryString("total_fee")

                ' The order number is "n" followed by 14 digits of the local time, down to the
                ' second.
                Dim tb As DataTable = create_order(wx_openid, "n" & Format(Now, "yyyyMMddHHmmss"), "test", fee)
                ' The reply's single root element with flat children loads as a one-row table; any
                ' other shape skips the prepay_id step.
                If tb.Rows.Count = 1 Then
                    Dim dr As DataRow = tb.Rows(0)

                    ' If result_code is not success, hf_prepay_id keeps its previous value, yet
                    ' the JSAPI parameters below are still built from it.
                    If dr("result_code").ToString().ToLower() = "success" Then
                        hf_prepay_id.Value = dr("prepay_id").ToString()
                    End If
                Else
                End If
                wxJsApiParam = create_pay_jason()
            End If
        Catch ex As Exception
            Response.Write(ex.ToString())
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Signs the five JSAPI fields and returns them as a quoted "key":"value" list without braces.
    ''' </summary>
    Public Function create_pay_jason() As String
        ' The nonce is 17 digits of the local time down to milliseconds, inside the 32-character
        ' limit.
        Dim rd_key As String = Format(Now, "yyyyMMddHHmmssfff")
        Dim key As String = "YOUR_API_KEY"
        ' 必须得是 ordinal 排序

        Dim pay_data As New SortedDictionary(Of String, String)
        pay_data.Add("appId", "YOUR_APP_ID")
        pay_data.Add("timeStamp", comm_fun.ConvertDateTimeInt(DateTime.Now).ToString())
        pay_data.Add("nonceStr", rd_key) ' 32位以内
        pay_data.Add("package", "prepay_id=" & hf_prepay_id.Value)
        pay_data.Add("signType", "MD5")

        Dim strSB As New StringBuilder(2048)
        ' The sorted keys give "appId=…&nonceStr=…&package=…&signType=…&timeStamp=…", with no "&"
        ' before the first pair.
        For Each item As KeyValuePair(Of String, String) In pay_data
            If (strSB.ToString().Length > 0) Then
                strSB.Append("&")
            End If
            strSB.Append(item.Key).Append("=").Append(item.Value)
        Next
        ' The merchant key goes last and is never emitted in the returned text.
        strSB.Append("&").Append("key").Append("=").Append(key)

        Dim temp_paySign As String = MD5(strSB.ToString)
        ' len=32  

        Dim strJson As New StringBuilder(2048)

        For Each item As KeyValuePair(Of String, String) In pay_data
            ' Each pair ends with a comma and newline, and values are written unescaped.
            strJson.Append("""").Append(item.Key).Append(""":""").Append(item.Value).AppendLine(""",")
        Next
        ' paySign is appended last with no trailing comma, so the result can sit directly inside
        ' an object literal.
        strJson.Append("""paySign"":""").Append(temp_paySign).Append("""")
        write_log("pay_jason", strJson.ToString())

        Return strJson.ToString
    End Function
    ''' <summary>
    ''' Signs the order fields, posts them as XML to the unified-order endpoint and parses the
    ''' reply.
    ''' </summary>
    Public Function create_order(ByVal openid As String, ByVal order_no As String, ByVal order_desc As String, ByVal fee As String) As DataTable

        Dim rd_key As String = Format(Now, "yyyyMMddHHmmssfff")
        Dim spbill_create_ip As String = "203.0.113.79"
        Dim key As String = "YOUR_API_KEY"

        ' 必须得是 ordinal 排序

        Dim send_data As New SortedDictionary(Of String, String)
        send_data.Add("appid", "YOUR_APP_ID")
        send_data.Add("mch_id", "YOUR_MCH_ID")
        send_data.Add("nonce_str", rd_key)
        send_data.Add("body", order_desc)
        send_data.Add("attach", "订单号" & order_no)
        send_data.Add("out_trade_no", order_no)
        send_data.Add("total_fee", fee)
        send_data.Add("time_start", DateTime.Now.ToString("yyyyMMddHHmmss"))
        ' The order expires 10 minutes after time_start, with both times taken from the local
        ' clock.
        send_data.Add("time_expire", DateTime.Now.AddMinutes(10).ToString("yyyyMMddHHmmss")) ' 10分钟内未支付，过期
        send_data.Add("goods_tag", "test")
        send_data.Add("spbill_create_ip", spbill_create_ip)
        send_data.Add("notify_url", "http://www.payshop.example/WeChat/common/welritra_pay.aspx")
        send_data.Add("trade_type", "JSAPI")
        send_data.Add("openid", openid)

        Dim strSB As New StringBuilder(2048)
        For Each item As KeyValuePair(Of String, String) In send_data
            If (strSB.ToString().Length > 0) Then
                strSB.Append("&")
            End If
            strSB.Append(item.Key).Append("=").Append(item.Value)
        Next
        ' Same signing scheme as create_pay_jason: the sorted pairs are joined with "&", then
        ' "&key=" and the key are appended.
        strSB.Append("&").Append("key").Append("=").Append(key)

        Dim temp_sign As String = MD5(strSB.ToString) ' len=32
        Dim strXml As New StringBuilder(2048)
        strXml.AppendLine("<xml>")
        For Each item As KeyValuePair(Of String, String) In send_data
            ' Values are XML-escaped here, while the signature above covers the raw values.
            strXml.Append("<").Append(item.Key).Append(">").Append(System.Security.SecurityElement.Escape(item.Value)).Append("</").Append(item.Key).AppendLine(">")
        Next
        strXml.Append("<sign>").Append(temp_sign).AppendLine("</sign>")
        strXml.Append("</xml>")
        Dim access_token As String = comm_fun.GetToken
        Dim strSend As String = strXml.ToString
        Dim strUrl As String = "https://api.mch.weixin.qq.com/pay/unifiedorder"
        Dim strReceive As String = comm_fun.GetDataFromUrl(strUrl, strSend)
        write_log("Receive", strReceive)


        Dim ds As New DataSet()
        Dim settings As New System.Xml.XmlReaderSettings()
        ' DTD processing is prohibited and the resolver is Nothing, so the reply cannot pull in
        ' external entities.
        settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        settings.XmlResolver = Nothing
        ds.ReadXml(System.Xml.XmlReader.Create(New StringReader(strReceive), settings))
        ' Throws if the reply produced no tables.
        Dim dt As DataTable = ds.Tables(0)

        Return dt
    End Function


    ''' <summary>
    ''' Appends one line to a per-day log file; any IO error is swallowed so logging never
    ''' interrupts payment.
    ''' </summary>
    Private Sub write_log(ByVal log_type As String, ByVal content As String)
        Try
            ' Gives e.g. <parent>\files\Log\yyyyMMdd\yyyyMMdd_Receive.txt.
            Dim path As String = Server.MapPath("..") & "\files\Log\" & Format(Now, "yyyyMMdd")
            If Not Directory.Exists(path) Then
                Directory.CreateDirectory(path)
            End If
            File.AppendAllText(path & "\" & Format(Now, "yyyyMMdd") & "_" & log_type & ".txt", content & Environment.NewLine)
        Catch ex As Exception

        End Try
    End Sub
    Public Shared Function MD5(toCryString As String) As String

        Dim m As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim bb() As Byte = System.Text.Encoding.UTF8.GetBytes(toCryString)
        ' BitConverter yields "AB-CD-…"; uppercasing and removing dashes leaves 32 uppercase hex
        ' characters.
        Return BitConverter.ToString(m.ComputeHash(bb)).ToUpper.Replace("-", "")
    End Function
End Class
End Namespace
