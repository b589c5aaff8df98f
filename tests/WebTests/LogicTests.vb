Public Class LogicTests
    <Fact>
    Public Sub GetJasonTxt_IsTheCustomMessageBody()
        Dim json = Newtonsoft.Json.Linq.JObject.Parse(comm_fun.GetJasonTxt("o1", "hi ""x"""))
        Assert.Equal("o1", json("touser").ToString())
        Assert.Equal("text", json("msgtype").ToString())
        Assert.Equal("hi ""x""", json("text")("content").ToString())
    End Sub
End Class
