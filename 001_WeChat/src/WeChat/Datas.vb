Imports System.Configuration

Namespace WeChat
''' <summary>
''' 代码表 (WC_STATUS) 的缓存数据与系统参数
''' </summary>
Public Class Datas
    ''' <summary>
    ''' Created once, when Datas is first used, from the WC_STATUS rows whose st_field is CM_TYPE,
    ''' ordered by st_code.
    ''' </summary>
    Public Shared MessageType As New DataBasic("CM_TYPE", "select st_code,st_desc from WC_STATUS where st_field='CM_TYPE' order by st_code")
End Class

Public Class SystemParameter
    Public Shared Function Admin_Email() As String
        ' Nothing when web.config has no AdminEmail setting.
        Return ConfigurationManager.AppSettings("AdminEmail")
    End Function
End Class
End Namespace
