' Data classes for a WeChat integration: shapes for call results and web access tokens, user and
' group records, a request URL builder, and a parser for incoming XML messages. PostData joins a
' checked base endpoint with a token from comm_fun.GetToken and with optional openid and lang
' query parameters. RequestXML parses the posted XML once, in its constructor, and fills its
' properties by message type. Text messages set Content, and event messages set EventType and
' EventKey. Location events also set both coordinates, and every property the parse does not touch
' stays an empty string.
Imports System
Imports System.Xml

Namespace WeChat
Public Class ActionResult
    Public errcode As String = ""
    Public errmsg As String = ""
End Class

Public Class WebAccess
    Public access_token As String = ""
    Public expires_in As String = ""
    Public refresh_token As String = ""
    Public openid As String = ""
    Public scope As String = ""
    Public unionid As String = ""
End Class

Public Class PostData
    ''' <summary>
    ''' The token is read once, when the instance is created, so every PostUrl built from this
    ''' instance reuses that value.
    ''' </summary>
    Private Token As String = comm_fun.GetToken
    Public BaseUrl As String = String.Empty
    Public OpenId As String = String.Empty
    Public Lang As String = String.Empty
    Public JsonData As String = String.Empty
    Public ReadOnly Property PostUrl As String
        Get
            ' This is a case-insensitive substring test, so the prefix may appear anywhere in
            ' BaseUrl. A failing check throws each time PostUrl is read, not when BaseUrl is set.
            If Not BaseUrl.ToLower.Contains("https://api.weixin.qq.com/") Then
                Throw New Exception("Please specify the right wechat interface !")
            End If
            Dim tmpUrl As String = BaseUrl
            tmpUrl &= "?access_token=" & Token
            ' IIf returns Object, hence ToString. For example, an OpenId of "o1" with an empty
            ' Lang gives BaseUrl & "?access_token=" & token & "&openid=o1". Values are appended
            ' without URL encoding.
            tmpUrl &= IIf(OpenId = String.Empty, "", "&openid=" & OpenId).ToString
            tmpUrl &= IIf(Lang = String.Empty, "", "&lang=" & Lang).ToString
            Return tmpUrl
        End Get
    End Property
End Class

Public Class SendGroupMsg : Inherits ErrorInfo
    Public msg_id As String = ""
End Class

Public Class Group : Inherits ErrorInfo
    Public name As String = ""
    ''' <summary>
    ''' Nullable, so an id or count missing from a response stays Nothing instead of reading as
    ''' zero.
    ''' </summary>
    Public id As Integer? = Nothing
    Public count As Integer? = Nothing
End Class

Public Class UserInfo
    Public subscribe As String = ""
    Public openid As String = ""
    Public nickname As String = ""
    Public sex As Integer = 1
    Public language As String = ""
    Public city As String = ""
    Public province As String = ""
    Public country As String = ""
    Public headimgurl As String = ""
    Public subscribe_time As String = ""
    Public subscribe_time_format As String = ""
End Class

Public Class RequestXML

    Public Sub New(ByVal post_xml As String)
        Dim xml As New XmlDocument
        ' Clearing the resolver stops LoadXml from fetching external resources that the document
        ' refers to.
        xml.XmlResolver = Nothing
        xml.LoadXml(post_xml)
        Dim xmlroot As XmlElement = xml.DocumentElement
        Dim rawMsgType As String = xmlroot.SelectSingleNode("MsgType").InnerText  '基本消息
        ' SelectSingleNode returns Nothing for an absent child, so InnerText then throws.
        ' ToUserName, FromUserName, CreateTime and MsgType must be direct children of the root
        ' element.
        ToUserName = xmlroot.SelectSingleNode("ToUserName").InnerText
        FromUserName = xmlroot.SelectSingleNode("FromUserName").InnerText
        CreateTime = xmlroot.SelectSingleNode("CreateTime").InnerText
        ' Lowercasing lets "Text" or "EVENT" match the cases below. Any other type leaves Content,
        ' the event fields and the coordinates empty.
        MsgType = xmlroot.SelectSingleNode("MsgType").InnerText.ToLower

        Select Case MsgType
            Case "text"   '文本消息
                m_content = xmlroot.SelectSingleNode("Content").InnerText
                Exit Sub
            Case "event"
                EventType = xmlroot.SelectSingleNode("Event").InnerText.ToLower
                If Not xmlroot.SelectSingleNode("EventKey") Is Nothing Then
                    ' EventKey is optional. It is lowercased before "qrscene_" is removed, so
                    ' "QRSCENE_123" becomes "123", and the prefix is stripped wherever it occurs
                    ' in the key.
                    EventKey = xmlroot.SelectSingleNode("EventKey").InnerText.ToLower.Replace("qrscene_", "")
                End If
                ' Because EventType was lowercased, "LOCATION" also matches. Latitude goes to
                ' Location_X and Longitude to Location_Y, and both nodes must exist or InnerText
                ' throws.
                If EventType = "location" Then
                    m_location_X = xmlroot.SelectSingleNode("Latitude").InnerText.ToLower
                    m_location_Y = xmlroot.SelectSingleNode("Longitude").InnerText.ToLower
                End If
                Exit Sub

        End Select

    End Sub

    Public Property EventKey As String   '事件邀请码或扫描码
        Get
            Return m_EventKey
        End Get
        Set(ByVal value As String)
            m_EventKey = value
        End Set
    End Property
    Public Property EventType As String  '事件
        Get
            Return m_EventType
        End Get
        Set(ByVal value As String)
            m_EventType = value
        End Set
    End Property

    ''' <summary>
    ''' Backing fields start as "", so values that were never parsed read as empty rather than
    ''' Nothing.
    ''' </summary>
    Private m_EventKey As String = ""
    Private m_EventType As String = ""

    Public Property ToUserName As String
        Get
            Return m_toUserName
        End Get
        Set(ByVal value As String)
            m_toUserName = value
        End Set
    End Property
    Public Property FromUserName As String
        Get
            Return m_fromUserName
        End Get
        Set(ByVal value As String)
            m_fromUserName = value
        End Set
    End Property
    Public Property CreateTime As String
        Get
            Return m_createTime
        End Get
        Set(ByVal value As String)
            m_createTime = value
        End Set
    End Property
    Public Property MsgType As String  '消息类型
        Get
            Return m_msgType
        End Get
        Set(ByVal value As String)
            m_msgType = value
        End Set
    End Property
    Public Property Content As String  '文本消息内容
        Get
            Return m_content
        End Get
        Set(ByVal value As String)
            m_content = value
        End Set
    End Property

    Public Property Location_X As String  '地理位置纬度
        Get
            Return m_location_X
        End Get
        Set(ByVal value As String)
            m_location_X = value
        End Set
    End Property
    Public Property Location_Y As String '地理位置经度
        Get
            Return m_location_Y
        End Get
        Set(ByVal value As String)
            m_location_Y = value
        End Set
    End Property
    ''' <summary>
    ''' The constructor never sets Scale, Label or PicUrl. They hold values only when callers assign
    ''' them.
    ''' </summary>
    Public Property Scale As String  '地图缩放大小
        Get
            Return m_scale
        End Get
        Set(ByVal value As String)
            m_scale = value
        End Set
    End Property
    Public Property Label As String  '地理位置信息
        Get
            Return m_label
        End Get
        Set(ByVal value As String)
            m_label = value
        End Set
    End Property
    Public Property PicUrl As String
        Get
            Return m_picUrl
        End Get
        Set(ByVal value As String)
            m_picUrl = value
        End Set
    End Property

    Private m_toUserName As String = ""
    Private m_fromUserName As String = ""
    Private m_createTime As String = ""
    Private m_msgType As String = ""
    Private m_content As String = ""
    Private m_location_X As String = ""
    Private m_location_Y As String = ""
    Private m_scale As String = ""
    Private m_label As String = ""
    Private m_picUrl As String = ""

End Class

End Namespace
