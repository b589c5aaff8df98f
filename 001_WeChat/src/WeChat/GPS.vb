Imports System.Data.SqlClient

Namespace WeChat
Public Class GPSpoint
    Public lat As Double
    Public lng As Double
End Class

''' <summary>
''' 客户最后上报的地理位置
''' </summary>
Public Class GPS
    ''' <summary>Nothing when no location is stored for the customer.</summary>
    Public Shared Function find(ByVal wechat_id As String) As GPSpoint
        Dim param As New List(Of SqlParameter)
        param.Add(New SqlParameter("@wechat_id", wechat_id))
        ' get_cn hands over an unopened connection, so the adapter opens and closes it around the
        ' query.
        Dim dt As DataTable = GetDatatable("select CL_LATITUDE,CL_LONGITUDE from WC_CUSTOMER_LOCATION where CL_WECHAT_ID=@wechat_id", get_cn(), param)
        If dt.Rows.Count = 0 Then Return Nothing
        ' Only the first row is read, and a DBNull coordinate makes CDbl throw.
        Return New GPSpoint With {.lat = CDbl(dt.Rows(0)("CL_LATITUDE")), .lng = CDbl(dt.Rows(0)("CL_LONGITUDE"))}
    End Function
End Class
End Namespace
