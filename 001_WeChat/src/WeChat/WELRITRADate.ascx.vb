Namespace WeChat
''' <summary>
''' Wraps a date text box. Its settings live in hidden fields, so they are posted back with the page
''' and survive postbacks, unlike ordinary server-side fields of the control.
''' </summary>
Public Class WELRITRADate
    Inherits System.Web.UI.UserControl
    
    Public Enum Language
        English = 1
        Chinese = 2
    End Enum
    Public Enum DateType
        OnlyBeforeToday = 1
        OnlyToday = 2
        OnlyAfterToday = 3
        All = 0
    End Enum
    Public Enum DateFormat
        OnlyDate = 1
        OnlyDatetime = 2
        DateOrDatetime = 3
    End Enum
    Public Property Text As String
        Get
            Return TxtDate.Text
        End Get
        Set(value As String)
            TxtDate.Text = value
        End Set
    End Property
    Public Property item_name As String
        Set(ByVal value As String)
            hf_item_name.Value = value
        End Set
        Get
            Return hf_item_name.Value
        End Get
    End Property
    ''' <summary>
    ''' The Boolean is written to the hidden field as text and converted back on read. The setter
    ''' also enables or disables the text box, which keeps the two in step.
    ''' </summary>
    Public Property Enabled() As Boolean
        Set(ByVal value As Boolean)
            hf_enable.Value = value
            TxtDate.Enabled = value
        End Set
        Get
            Return hf_enable.Value
        End Get
    End Property

    ''' <summary>
    ''' Stored as the enum's integer value, 1 or 2, and turned back into the enum through CInt on
    ''' read. check_date_limit follows the same pattern.
    ''' </summary>
    Public Property message_language As Language
        Set(ByVal value As Language)
            hf_message_language.Value = value
        End Set
        Get
            Return CInt(hf_message_language.Value)
        End Get
    End Property

    Public Property check_date_limit As DateType
        Set(ByVal value As DateType)
            hf_check_date_limit.Value = value
        End Set
        Get
            Return CInt(hf_check_date_limit.Value)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other enum properties, this one stores the member name, for example OnlyDatetime,
    ''' because the getter parses it back by name with Enum.Parse.
    ''' </summary>
    Public Property date_type As DateFormat
        Set(ByVal value As DateFormat)
            hf_date_type.Value = GetDateFormatString(value)
        End Set
        Get
            Return CType([Enum].Parse(GetType(DateFormat), hf_date_type.Value), DateFormat)
        End Get
    End Property
    ''' <summary>
    ''' Any value other than OnlyDate or OnlyDatetime, including a number with no enum member, maps
    ''' to DateOrDatetime. The stored text is therefore always a name that the date_type getter can
    ''' parse.
    ''' </summary>
    Public Function GetDateFormatString(ByVal df_obj As DateFormat) As String
        Select Case df_obj
            Case DateFormat.OnlyDate
                Return "OnlyDate"
            Case DateFormat.OnlyDatetime
                Return "OnlyDatetime"
            Case Else
                Return "DateOrDatetime"
        End Select
    End Function

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
    End Sub
    ''' <summary>
    ''' jQuery is registered before the datetimepicker plugin that builds on it. Includes are keyed,
    ''' so each script is emitted once per page even when several of these controls are placed on
    ''' it.
    ''' </summary>
    Protected Overrides Sub OnInit(e As EventArgs)
        Me.Page.ClientScript.RegisterClientScriptInclude("jquery.js", Me.Parent.Page.ResolveClientUrl("~/Common/jquery.js"))
        Me.Page.ClientScript.RegisterClientScriptInclude("jquery.datetimepicker.js", Me.Parent.Page.ResolveClientUrl("~/Common/datetimepicker/jquery.datetimepicker.js"))
    End Sub
End Class
End Namespace
