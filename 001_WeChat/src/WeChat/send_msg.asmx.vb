Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient

Namespace WeChat
''' <summary>
''' Each web method answers with a status string that starts with "ok@" or "err@" and is followed by
''' a message, instead of throwing to the caller.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class send_msg
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' When True, both web methods skip the IsValidIP check; otherwise any non-empty string from
    ''' IsValidIP rejects the call.
    ''' </summary>
    Dim Gtest As Boolean = False
    <WebMethod()> _
    Public Function SendByPhoneNo(ByVal Mstr_phone As String, ByVal Mstr_content As String) As String

        Try
            Dim wechatid As String
            If Not Gtest Then
                Dim ip_err As String = IsValidIP()
                If ip_err <> "" Then
                    Return "err@" & ip_err
                End If
            End If
            wechatid = get_wechat_id(Mstr_phone)
            ' Success is detected by "ok@" anywhere in the lookup result, and every occurrence is
            ' removed, so "ok@abc" becomes the id "abc" before sending.
            If wechatid.IndexOf("ok@") >= 0 Then
                wechatid = wechatid.Replace("ok@", "")
                Return SendByWechatId(wechatid, Mstr_content)
            Else
                ' Lookup failures, such as a phone number with no customer row, pass through
                ' unchanged.
                Return wechatid
            End If

        Catch ex As Exception
            ' This also catches exceptions from SendByWechatId, which has no handler of its own.
            Return "err@" & ex.Message
        End Try

    End Function

    Private Function get_wechat_id(ByVal str_phone As String) As String
        Dim mstr_result As String = "err@"
        Dim mstr_sql As String
        Dim mcls_param(0) As SqlParameter
        Dim mcn As SqlConnection = Nothing
        Dim mdat_table As DataTable
        Dim mstr_wechat_id As String

        Try
            ' TOP 1 without ORDER BY means that when several customers share a mobile number, the
            ' id of any one of them may be used.
            mstr_sql = "SELECT TOP 1 [CU_WECHAT_ID] FROM [WC_CUSTOMER] WHERE CU_MOBILE_NO=@CU_MOBILE_NO"

            mcls_param(0) = New SqlParameter("@CU_MOBILE_NO", str_phone)

            mcn = get_cn()
            mcn.Open()

            mdat_table = getds(mstr_sql, mcn, mcls_param, "", Nothing).Tables(0)

            mcn.Close()
            mcn.Dispose()

            If mdat_table.Rows.Count > 0 Then
                mstr_wechat_id = "ok@" & convert_string(mdat_table.Rows(0).Item(0))
            Else
                mstr_wechat_id = "err@数据库没有手机号"
            End If

            Return mstr_wechat_id

        Catch ex As Exception
            Return "err@" & ex.Message
        Finally
            ' Runs on every path, including when get_cn fails and mcn is still Nothing, and after
            ' the explicit Close and Dispose on success.
            CloseConnection(mcn)
        End Try
    End Function

    <WebMethod()> _
    Public Function SendByWechatId(ByVal str_wechat_id As String, ByVal str_content As String) As String
        If Not Gtest Then
            Dim ip_err As String = IsValidIP()
            If ip_err <> "" Then
                Return "err@" & ip_err
            End If
        End If
        ' A token is fetched on every send and placed in the query string of the WeChat custom
        ' message endpoint.
        Dim token As String = GetToken()
        Dim para As String = GetJasonTxt(str_wechat_id, str_content)
        Dim url As String = "https://api.weixin.qq.com/cgi-bin/message/custom/send?access_token=" & token
        Dim rtn As String = GetDataFromUrl(url, para)
        Dim result As ActionResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ActionResult)(rtn)

        ' errcode is compared as the string "0"; any other code is appended to the failure text.
        If result.errcode = "0" Then
            Return "ok@发送成功"
        Else
            Return "err@发送失败:" & result.errcode
        End If
    End Function

    Private Sub write_log(ByVal log_type As String, ByVal content As String)
        Dim log_folder As String

        Try
            ' Creates one folder per day under the parent of the service directory; file names
            ' carry the time to the millisecond plus log_type, and any I/O error is silently
            ' ignored.
            log_folder = Server.MapPath("..") & "\files\Log\" & Format(Now(), "yyyyMMdd")

            If Not System.IO.Directory.Exists(log_folder) Then
                System.IO.Directory.CreateDirectory(log_folder)
            End If

            System.IO.File.WriteAllText(log_folder & "\" & Format(Now(), "yyyyMMdd_HHmmss_fff") & "_" & log_type & ".txt", content)
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
