Imports System.Data.SqlClient

''' <summary>comm_fun, DES and model.vb called directly; the data helpers and PostData need the started stand-ins.</summary>
Public Class LogicTests
    <Fact>
    Public Sub GetJasonTxt_IsTheCustomMessageBody()
        Dim json = Newtonsoft.Json.Linq.JObject.Parse(comm_fun.GetJasonTxt("o1", "hi ""x"""))
        Assert.Equal("o1", json("touser").ToString())
        Assert.Equal("text", json("msgtype").ToString())
        Assert.Equal("hi ""x""", json("text")("content").ToString())
    End Sub

    <Fact>
    Public Sub DES_TurnsBackWhatItEncrypted_AndAMissingValueIsEmpty()
        Dim secret = DES.Encrypt("oUser/微信")
        Assert.NotEqual("oUser/微信", secret)
        Assert.Equal("oUser/微信", DES.Decrypt(secret))
        Assert.Equal("", DES.Decrypt(Nothing))
        Assert.ThrowsAny(Of Exception)(Function() DES.Decrypt("not-des"))
    End Sub

    <Fact>
    Public Sub RequestXML_ReadsTextAndLocationEvents()
        Dim text As New RequestXML("<xml><ToUserName>gh</ToUserName><FromUserName>o1</FromUserName><CreateTime>1</CreateTime><MsgType>TEXT</MsgType><Content>hello</Content></xml>")
        Assert.Equal("text", text.MsgType)
        Assert.Equal("hello", text.Content)
        Dim loc As New RequestXML("<xml><ToUserName>gh</ToUserName><FromUserName>o1</FromUserName><CreateTime>1</CreateTime><MsgType>event</MsgType><Event>LOCATION</Event><EventKey>QRSCENE_12</EventKey><Latitude>39.9</Latitude><Longitude>116.4</Longitude></xml>")
        Assert.Equal("location", loc.EventType)
        Assert.Equal("12", loc.EventKey)
        Assert.Equal("39.9", loc.Location_X)
        Assert.Equal("116.4", loc.Location_Y)
    End Sub

    <Fact>
    Public Sub ConvertGps_GivesTheMapsCoordinates_LongitudeFirst()
        ' Tiananmen: WGS-84 116.391248,39.907333 is BD-09 116.403963,39.915119 on the map
        Dim p = comm_fun.convert_gps(116.391248, 39.907333)
        Assert.InRange(p.lng, 116.4035, 116.4045)
        Assert.InRange(p.lat, 39.9146, 39.9156)
    End Sub

    <Fact>
    Public Sub PostData_BuildsTheUrlWithTheTokenAndRefusesOtherHosts()
        Dim data As New PostData With {.BaseUrl = "https://api.weixin.qq.com/cgi-bin/user/info", .OpenId = "o1", .Lang = "zh_CN"}
        Assert.Matches("^https://api\.weixin\.qq\.com/cgi-bin/user/info\?access_token=\w+&openid=o1&lang=zh_CN$", data.PostUrl)
        data.BaseUrl = "https://example.com/x"
        Assert.ThrowsAny(Of Exception)(Function() data.PostUrl)
    End Sub

    <Fact>
    Public Sub DataHelpers_RunParameterizedSqlBatchesAndProcedures()
        Using cn = comm_fun.get_cn()
            Dim p As New List(Of SqlParameter) From {New SqlParameter("@f", "CM_TYPE")}
            Assert.True(comm_fun.GetDatatable("select TOP 2 [ST_CODE],(ST_FIELD+' '+ST_DESC) as d from WC_STATUS where ST_FIELD=@f", cn, p).Rows.Count = 2)
            Assert.Equal(ConnectionState.Closed, cn.State)
            cn.Open()
            Dim ds = comm_fun.GetDataSet("select * from wc_user where ur_user_id=@id;select * from wc_system", cn, New List(Of SqlParameter) From {New SqlParameter("@id", "admin")})
            Assert.Equal(2, ds.Tables.Count)
            Assert.Equal(1, ds.Tables(1).Rows.Count)
            Assert.Equal(ConnectionState.Open, cn.State)
            Dim t = comm_fun.getds("select count(*) from WC_STATUS where ST_CODE in (select ST_CODE from WC_STATUS where ST_FIELD=@f)", cn, New SqlParameter() {New SqlParameter("@f", "CM_TYPE")}, "", Nothing).Tables(0)
            Assert.True(CInt(t.Rows(0)(0)) > 0)
            Dim cmd As New SqlCommand("pr_user_active_edit", cn) With {.CommandType = CommandType.StoredProcedure}
            cmd.Parameters.Add("@ur_user_id", SqlDbType.VarChar).Value = "nobody"
            cmd.Parameters.Add("@result", SqlDbType.VarChar, 6).Direction = ParameterDirection.Output
            cmd.ExecuteNonQuery()
            Assert.Equal("0", cmd.Parameters("@result").Value)
            Assert.Throws(Of SqlException)(Function() comm_fun.GetDatatable("select * from no_such_table", cn))
        End Using
    End Sub
End Class
