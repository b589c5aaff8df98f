Namespace WeChat
Partial Public Class customer_news_reply2

    '''<summary>
    '''form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''title1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents title1 As Global.WeChat.pagetitle

    '''<summary>
    '''Navigate1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Navigate1 As Global.WeChat.Navigate

    '''<summary>
    '''panel_vip_customer 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents panel_vip_customer As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''dgVipCustomer 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents dgVipCustomer As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''panel_general_customer 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents panel_general_customer As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''dgGeneralCustomer 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents dgGeneralCustomer As Global.System.Web.UI.WebControls.DataGrid
End Class
End Namespace
