' Calls a remote AllPassword_Update SOAP operation with a user id, a password and a system value.
' The call can block until the string result comes back, or run asynchronously and report through
' the AllPassword_UpdateCompleted event. The endpoint comes from application settings when the
' object is built. The shadowed Url and UseDefaultCredentials properties share a private flag, so
' default credentials turned on automatically for a local endpoint are turned off again if the
' address later moves elsewhere.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace WeChat.ChangePWD
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WSChangePWDSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class WSChangePWD
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private AllPassword_UpdateOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were enabled automatically for a local endpoint;
        ''' any caller assignment of UseDefaultCredentials sets it true.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = Global.My.MySettings.Default.WeChat_ChangePWD_WSChangePWD
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This must follow the previous line, because the shadowed setter it calls has
                ' just set the flag to true.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' The check reads the old address before it is replaced. For example, moving from
                ' localhost on port 8080 to another host turns credentials off, unless a caller
                ' had set them. MyBase is written directly so the flag stays false.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event AllPassword_UpdateCompleted As AllPassword_UpdateCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AllPassword_Update", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AllPassword_Update(ByVal us_id As String, ByVal us_password As String, ByVal us_system As String) As String
            ' The arguments are sent in parameter order, and the first element of the returned
            ' array is the string result.
            Dim results() As Object = Me.Invoke("AllPassword_Update", New Object() {us_id, us_password, us_system})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub AllPassword_UpdateAsync(ByVal us_id As String, ByVal us_password As String, ByVal us_system As String)
            Me.AllPassword_UpdateAsync(us_id, us_password, us_system, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub AllPassword_UpdateAsync(ByVal us_id As String, ByVal us_password As String, ByVal us_system As String, ByVal userState As Object)
            ' The callback delegate is created on the first asynchronous call and reused for every
            ' later one.
            If (Me.AllPassword_UpdateOperationCompleted Is Nothing) Then
                Me.AllPassword_UpdateOperationCompleted = AddressOf Me.OnAllPassword_UpdateOperationCompleted
            End If
            Me.InvokeAsync("AllPassword_Update", New Object() {us_id, us_password, us_system}, Me.AllPassword_UpdateOperationCompleted, userState)
        End Sub
        
        Private Sub OnAllPassword_UpdateOperationCompleted(ByVal arg As Object)
            ' Nothing is raised without subscribers; otherwise results, error, cancellation and
            ' user state are copied into the typed event arguments.
            If (Not (Me.AllPassword_UpdateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AllPassword_UpdateCompleted(Me, New AllPassword_UpdateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Null or empty text gives false. Any other text is parsed as a Uri, so a malformed
        ''' address throws here. Only host localhost, compared case-insensitively, on port 1024 or
        ''' higher counts as local; localhost on port 80 gives false.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
