' Wraps a SOAP web service as a client proxy: ws_center_info_from_fentalin exposes five remote
' operations, each as a blocking call that returns the first element of the response array and as
' a pair of Async overloads that report back through a matching Completed event. The async path
' runs InvokeAsync, then a private On...OperationCompleted callback, which wraps the framework's
' InvokeCompletedEventArgs in a typed event-args class whose Result property rethrows any error or
' cancellation. The endpoint comes from application settings, and the shadowed Url and
' UseDefaultCredentials properties share one flag, so default credentials are switched on
' automatically only for a localhost service on a port of 1024 or higher.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WeChat.ehr
    
    ''' <summary>
    ''' Client proxy whose members map one to one onto the remote operations; every call goes
    ''' through the base class's Invoke or InvokeAsync, which build the SOAP message from the
    ''' attribute on the calling method.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ws_center_info_from_fentalinSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class ws_center_info_from_fentalin
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these completion delegates is created on the first Async call of its operation
        ''' and then reused, so all later calls of that operation share one callback instance.
        ''' </summary>
        Private Add_UserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Update_UserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Update_UsersToAdminOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Update_User_PWDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCenterBusinessOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the credential choice should no longer follow the URL: set by any explicit
        ''' UseDefaultCredentials assignment, or by the constructor when the configured URL is not
        ''' local.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' This goes through the shadowed Url setter; MyBase.Url has no value yet, so
            ' IsLocalFileSystemWebService returns false for it and the credential reset in the
            ' setter cannot fire here.
            Me.Url = My.MySettings.Default.WeChat_ehr_ws_wechat
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigning through the shadowed property sets the flag to true, so the next line
                ' must run after it to mark this choice as automatic; otherwise a later move to a
                ' remote Url would keep default credentials on.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local URL the flag is set at once, which means later Url changes never
                ' alter UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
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
                ' Any explicit assignment, even of the current value, stops the Url setter from
                ' ever changing this setting again.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' These events are raised only from the private completion callbacks, on the context
        ''' InvokeAsync captured, with this proxy as sender.
        ''' </summary>
        Public Event Add_UserCompleted As Add_UserCompletedEventHandler
        
        Public Event Update_UserCompleted As Update_UserCompletedEventHandler
        
        Public Event Update_UsersToAdminCompleted As Update_UsersToAdminCompletedEventHandler
        
        Public Event Update_User_PWDCompleted As Update_User_PWDCompletedEventHandler
        
        Public Event GetCenterBusinessCompleted As GetCenterBusinessCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Add_User", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Add_User(ByVal UR_USER_ID As String, ByVal UR_NAME As String, ByVal UR_CENTER As String, ByVal UR_EMAIL As String, ByVal UR_PWD As String, ByVal UR_ACTIVE As Boolean) As String
            ' Invoke pairs the array entries by position with this method's parameters, so the
            ' array must keep the same order as the signature; a SOAP fault or transport error
            ' surfaces as an exception here.
            Dim results() As Object = Me.Invoke("Add_User", New Object() {UR_USER_ID, UR_NAME, UR_CENTER, UR_EMAIL, UR_PWD, UR_ACTIVE})
            ' The single return value of the wrapped response is element 0; CType turns it into a
            ' String, giving Nothing if the service returned none.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub Add_UserAsync(ByVal UR_USER_ID As String, ByVal UR_NAME As String, ByVal UR_CENTER As String, ByVal UR_EMAIL As String, ByVal UR_PWD As String, ByVal UR_ACTIVE As Boolean)
            ' Convenience overload that passes Nothing as userState.
            Me.Add_UserAsync(UR_USER_ID, UR_NAME, UR_CENTER, UR_EMAIL, UR_PWD, UR_ACTIVE, Nothing)
        End Sub
        
        Public Overloads Sub Add_UserAsync(ByVal UR_USER_ID As String, ByVal UR_NAME As String, ByVal UR_CENTER As String, ByVal UR_EMAIL As String, ByVal UR_PWD As String, ByVal UR_ACTIVE As Boolean, ByVal userState As Object)
            ' Creating the delegate only when it is still Nothing keeps one callback per operation
            ' for the lifetime of the proxy.
            If (Me.Add_UserOperationCompleted Is Nothing) Then
                Me.Add_UserOperationCompleted = AddressOf Me.OnAdd_UserOperationCompleted
            End If
            ' Returns at once; the outcome arrives later through OnAdd_UserOperationCompleted, and
            ' userState is handed back unchanged in the event arguments.
            Me.InvokeAsync("Add_User", New Object() {UR_USER_ID, UR_NAME, UR_CENTER, UR_EMAIL, UR_PWD, UR_ACTIVE}, Me.Add_UserOperationCompleted, userState)
        End Sub
        
        Private Sub OnAdd_UserOperationCompleted(ByVal arg As Object)
            ' Add_UserCompletedEvent is the hidden backing field Visual Basic creates for the
            ' event; testing it skips building event arguments when nobody has subscribed.
            If (Not (Me.Add_UserCompletedEvent) Is Nothing) Then
                ' The base class always passes its InvokeCompletedEventArgs through this Object
                ' parameter, so the cast recovers the results, error, cancellation flag and user
                ' state.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error and Cancelled are passed on as they are; a handler learns of a
                ' failure only when it reads Result or checks Error.
                RaiseEvent Add_UserCompleted(Me, New Add_UserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Update_User", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Update_User(ByVal UR_USER_ID As String, ByVal UR_NAME As String, ByVal UR_EMAIL As String, ByVal UR_ACTIVE As Boolean) As String
            ' Same pattern as Add_User, but the request carries only the id, name, email and
            ' active flag, so the center and password are not sent.
            Dim results() As Object = Me.Invoke("Update_User", New Object() {UR_USER_ID, UR_NAME, UR_EMAIL, UR_ACTIVE})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub Update_UserAsync(ByVal UR_USER_ID As String, ByVal UR_NAME As String, ByVal UR_EMAIL As String, ByVal UR_ACTIVE As Boolean)
            Me.Update_UserAsync(UR_USER_ID, UR_NAME, UR_EMAIL, UR_ACTIVE, Nothing)
        End Sub
        
        Public Overloads Sub Update_UserAsync(ByVal UR_USER_ID As String, ByVal UR_NAME As String, ByVal UR_EMAIL As String, ByVal UR_ACTIVE As Boolean, ByVal userState As Object)
            If (Me.Update_UserOperationCompleted Is Nothing) Then
                Me.Update_UserOperationCompleted = AddressOf Me.OnUpdate_UserOperationCompleted
            End If
            ' Argument order here must match the Update_User signature, as in the blocking call.
            Me.InvokeAsync("Update_User", New Object() {UR_USER_ID, UR_NAME, UR_EMAIL, UR_ACTIVE}, Me.Update_UserOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdate_UserOperationCompleted(ByVal arg As Object)
            If (Not (Me.Update_UserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Update_UserCompleted(Me, New Update_UserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Update_UsersToAdmin", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Update_UsersToAdmin(ByVal UR_USER_ID As String, ByVal UR_SUPERVISOR As String, ByVal UR_HOUSEHOLD_PHONE_NO As String) As String
            ' Sends the user id together with a supervisor and household phone number and returns
            ' the service's string reply.
            Dim results() As Object = Me.Invoke("Update_UsersToAdmin", New Object() {UR_USER_ID, UR_SUPERVISOR, UR_HOUSEHOLD_PHONE_NO})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub Update_UsersToAdminAsync(ByVal UR_USER_ID As String, ByVal UR_SUPERVISOR As String, ByVal UR_HOUSEHOLD_PHONE_NO As String)
            Me.Update_UsersToAdminAsync(UR_USER_ID, UR_SUPERVISOR, UR_HOUSEHOLD_PHONE_NO, Nothing)
        End Sub
        
        Public Overloads Sub Update_UsersToAdminAsync(ByVal UR_USER_ID As String, ByVal UR_SUPERVISOR As String, ByVal UR_HOUSEHOLD_PHONE_NO As String, ByVal userState As Object)
            If (Me.Update_UsersToAdminOperationCompleted Is Nothing) Then
                Me.Update_UsersToAdminOperationCompleted = AddressOf Me.OnUpdate_UsersToAdminOperationCompleted
            End If
            Me.InvokeAsync("Update_UsersToAdmin", New Object() {UR_USER_ID, UR_SUPERVISOR, UR_HOUSEHOLD_PHONE_NO}, Me.Update_UsersToAdminOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdate_UsersToAdminOperationCompleted(ByVal arg As Object)
            If (Not (Me.Update_UsersToAdminCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Update_UsersToAdminCompleted(Me, New Update_UsersToAdminCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Update_User_PWD", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Update_User_PWD(ByVal UR_USER_ID As String, ByVal UR_PWD As String) As String
            ' Sends only the user id and the new password value and returns the service's string
            ' reply.
            Dim results() As Object = Me.Invoke("Update_User_PWD", New Object() {UR_USER_ID, UR_PWD})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub Update_User_PWDAsync(ByVal UR_USER_ID As String, ByVal UR_PWD As String)
            Me.Update_User_PWDAsync(UR_USER_ID, UR_PWD, Nothing)
        End Sub
        
        Public Overloads Sub Update_User_PWDAsync(ByVal UR_USER_ID As String, ByVal UR_PWD As String, ByVal userState As Object)
            If (Me.Update_User_PWDOperationCompleted Is Nothing) Then
                Me.Update_User_PWDOperationCompleted = AddressOf Me.OnUpdate_User_PWDOperationCompleted
            End If
            Me.InvokeAsync("Update_User_PWD", New Object() {UR_USER_ID, UR_PWD}, Me.Update_User_PWDOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdate_User_PWDOperationCompleted(ByVal arg As Object)
            If (Not (Me.Update_User_PWDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Update_User_PWDCompleted(Me, New Update_User_PWDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetCenterBusiness", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCenterBusiness(ByVal pwd As String, ByVal main_business As String, ByVal other_business As String) As System.Data.DataTable
            ' The response element is turned into a System.Data.DataTable by XML deserialization,
            ' so the caller gets a detached table rather than a live connection.
            Dim results() As Object = Me.Invoke("GetCenterBusiness", New Object() {pwd, main_business, other_business})
            ' If element 0 is not a DataTable, CType throws InvalidCastException here.
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub GetCenterBusinessAsync(ByVal pwd As String, ByVal main_business As String, ByVal other_business As String)
            Me.GetCenterBusinessAsync(pwd, main_business, other_business, Nothing)
        End Sub
        
        Public Overloads Sub GetCenterBusinessAsync(ByVal pwd As String, ByVal main_business As String, ByVal other_business As String, ByVal userState As Object)
            If (Me.GetCenterBusinessOperationCompleted Is Nothing) Then
                Me.GetCenterBusinessOperationCompleted = AddressOf Me.OnGetCenterBusinessOperationCompleted
            End If
            Me.InvokeAsync("GetCenterBusiness", New Object() {pwd, main_business, other_business}, Me.GetCenterBusinessOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCenterBusinessOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCenterBusinessCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCenterBusinessCompleted(Me, New GetCenterBusinessCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class, which cancels only the pending call started with this same
        ''' userState object; calls started through the overloads without userState pass Nothing.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether the endpoint counts as a local service; this result drives both the
        ''' constructor's credential choice and the reset in the Url setter.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed url makes the Uri constructor throw, so both callers pass
            ' that exception on.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Typed result for Update_UsersToAdminAsync, built only by the proxy's completion callback.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Update_UsersToAdminCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw response array; only element 0 is read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' RaiseExceptionIfNecessary throws when the call failed or was cancelled, so
                ' reading Result never hands back a value from an unsuccessful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Typed result for Update_User_PWDAsync, working the same way as the class above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Update_User_PWDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Checks for error or cancellation before any cast is tried, so handlers should
                ' test Error or Cancelled first if they must not catch exceptions.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
End Namespace
