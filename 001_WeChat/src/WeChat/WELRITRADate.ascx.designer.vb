Option Strict On
Option Explicit On


Namespace WeChat
Partial Public Class WELRITRADate

    '''<summary>
    '''TxtDate control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TxtDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''hf_enable control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_enable As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hf_item_name control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_item_name As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hf_message_language control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_message_language As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hf_date_type control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_date_type As Global.System.Web.UI.WebControls.HiddenField

    '''<summary>
    '''hf_check_date_limit control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents hf_check_date_limit As Global.System.Web.UI.WebControls.HiddenField
End Class
End Namespace
