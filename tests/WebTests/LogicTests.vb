''' <summary>model.vb called directly; PostData needs the started platform stand-in.</summary>
Public Class LogicTests
    <Fact>
    Public Sub RequestXML_ReadsTextAndLocationEvents()
        ' The message type is written here as upper-case TEXT, yet the test expects "text" back,
        ' so the message type must come out in lower case.
        Dim text As New RequestXML("<xml><ToUserName>gh</ToUserName><FromUserName>o1</FromUserName><CreateTime>1</CreateTime><MsgType>TEXT</MsgType><Content>hello</Content></xml>")
        Assert.Equal("text", text.MsgType)
        Assert.Equal("hello", text.Content)
        ' A LOCATION event with key QRSCENE_12 is expected to give event type "location", event
        ' key "12", and Latitude and Longitude as Location_X and Location_Y.
        Dim loc As New RequestXML("<xml><ToUserName>gh</ToUserName><FromUserName>o1</FromUserName><CreateTime>1</CreateTime><MsgType>event</MsgType><Event>LOCATION</Event><EventKey>QRSCENE_12</EventKey><Latitude>39.9</Latitude><Longitude>116.4</Longitude></xml>")
        Assert.Equal("location", loc.EventType)
        Assert.Equal("12", loc.EventKey)
        Assert.Equal("39.9", loc.Location_X)
        Assert.Equal("116.4", loc.Location_Y)
    End Sub

    <Fact>
    Public Sub PostData_BuildsTheUrlWithTheTokenAndRefusesOtherHosts()
        Dim data As New PostData With {.BaseUrl = "https://api.weixin.qq.com/cgi-bin/user/info", .OpenId = "o1", .Lang = "zh_CN"}
        ' The parameters must appear in this order: the base, then an access_token of word
        ' characters, then openid, then lang.
        Assert.Matches("^https://api\.weixin\.qq\.com/cgi-bin/user/info\?access_token=\w+&openid=o1&lang=zh_CN$", data.PostUrl)
        ' With a base on any other host, merely reading PostUrl must throw.
        data.BaseUrl = "https://example.com/x"
        Assert.ThrowsAny(Of Exception)(Function() data.PostUrl)
    End Sub
End Class
