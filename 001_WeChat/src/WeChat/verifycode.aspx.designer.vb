Namespace WeChat
Partial Public Class VerifyCodeControl

    '''<summary>
    '''htxt_vcode 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents htxt_vcode As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''htxt_spm 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents htxt_spm As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''htxt_url 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents htxt_url As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''htxt_count 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents htxt_count As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''htxt_direction 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents htxt_direction As Global.System.Web.UI.WebControls.HiddenField
End Class
End Namespace
