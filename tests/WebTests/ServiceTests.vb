Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>send_msg.asmx and download.aspx on the started site.</summary>
Public Class ServiceTests
    Private Shared Function Soap(ByVal method As String, ByVal args As String, Optional ByVal from As String = "127.0.0.1") As String
        Dim envelope = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><" & method & " xmlns=""http://tempuri.org/"">" & args & "</" & method & "></soap:Body></soap:Envelope>"
        Dim request = CType(WebRequest.Create(Browser.Site & "common/send_msg.asmx"), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "text/xml; charset=utf-8"
        request.Headers("SOAPAction") = """http://tempuri.org/" & method & """"
        ' Binding the local endpoint to from (port 0 leaves the port to the system) makes the
        ' request leave from that address.
        request.ServicePoint.BindIPEndPointDelegate = Function(sp, remote, retry) New IPEndPoint(IPAddress.Parse(from), 0)
        ' A connection group per address, plus no keep-alive, keeps a pooled connection already
        ' bound to another address from being reused.
        request.ConnectionGroupName = from
        request.KeepAlive = False
        Dim data = Encoding.UTF8.GetBytes(envelope)
        Using s = request.GetRequestStream()
            s.Write(data, 0, data.Length)
        End Using
        Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Dim answer = reader.ReadToEnd()
            ' The answer is the text of the first element named methodResult in the tempuri
            ' namespace; First throws if there is none.
            Return System.Xml.Linq.XDocument.Parse(answer).Descendants(XName.Get(method & "Result", "http://tempuri.org/")).First().Value
        End Using
    End Function

    <Fact>
    Public Sub SendByPhoneNo_SendsThroughThePlatform_OrSaysWhyNot()
        ' A fresh GUID makes the content unique, so finding it in the outbox proves that this call
        ' wrote it.
        Dim content = "到店取机 " & Guid.NewGuid().ToString("N")
        Assert.Equal("ok@发送成功", Soap("SendByPhoneNo", "<Mstr_phone>13800000001</Mstr_phone><Mstr_content>" & content & "</Mstr_content>"))
        Assert.Contains(content, File.ReadAllText(Path.Combine(Browser.RunFolder, "platform", "outbox.jsonl")))
        Assert.Equal("err@数据库没有手机号", Soap("SendByPhoneNo", "<Mstr_phone>19900000000</Mstr_phone><Mstr_content>x</Mstr_content>"))
        Assert.Equal("err@IP 127.0.0.2 没有权限", Soap("SendByPhoneNo", "<Mstr_phone>13800000001</Mstr_phone><Mstr_content>x</Mstr_content>", "127.0.0.2"))
    End Sub

    <Fact>
    Public Sub SendByWechatId_AnswersThePlatformsError()
        ' Empty content is expected to make the platform answer with an error, which the service
        ' passes on after "err@发送失败:".
        Assert.StartsWith("err@发送失败:", Soap("SendByWechatId", "<str_wechat_id>oSomeone</str_wechat_id><str_content></str_content>"))
        Assert.Equal("err@IP 127.0.0.2 没有权限", Soap("SendByWechatId", "<str_wechat_id>oSomeone</str_wechat_id><str_content>x</str_content>", "127.0.0.2"))
    End Sub

    <Fact>
    Public Sub Download_SendsTheFileAsAnAttachment()
        ' The export folder of the site's files, reached from the run folder; download.aspx gets
        ' the path relative to common/.
        Dim folder = Path.Combine(Browser.RunFolder, "..", "001_WeChat", "src", "WeChat", "files", "export")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "report_t.txt"), "a,b")
        Dim b As New Browser
        Assert.Equal("a,b", b.Get("common/download.aspx?path=../files/export/report_t.txt"))
        Assert.Equal("attachment;filename=report_t.txt", b.Headers("Content-Disposition"))
    End Sub
End Class
