' Client proxy for a remote SOAP partner-data service with three operations: reading a business
' table from a password and business code, reading a partner data set by number, and submitting
' partner contact details, which returns a string. Each operation has a blocking method that calls
' Invoke and casts the first result. Each also has an async pair that calls InvokeAsync and, on
' completion, raises an event carrying a typed args object whose Result rethrows errors. The
' shadowed Url and UseDefaultCredentials properties share one flag so that credentials switched on
' for a local endpoint are dropped when Url moves away.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WeChat.prs
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="partner_dataSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class partner_data
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first async call and reused after that; it routes InvokeAsync completion
        ''' back to OnGetCenterBusinessOperationCompleted.
        ''' </summary>
        Private GetCenterBusinessOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPartnerDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetPartnerDataOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Stays false only while default credentials were turned on by the constructor for a local
        ''' endpoint; any explicit assignment sets it true, which stops the Url setter from changing
        ''' credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The endpoint comes from application settings, so it can be changed without touching
            ' this class.
            Me.Url = My.MySettings.Default.WeChat_prs_partner_data
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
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
                ' All three must hold: the current URL is local, credentials were not set
                ' explicitly, and the new URL is not local. Example: moving from localhost:8080 to
                ' a remote host turns credentials off. This reads MyBase.Url before it is
                ' replaced.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                ' Assigned only after the check, because the check needs the old URL.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Even assigning false marks the flag, so later Url changes leave the caller's
                ' choice alone.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event GetCenterBusinessCompleted As GetCenterBusinessCompletedEventHandler
        
        Public Event GetPartnerDataCompleted As GetPartnerDataCompletedEventHandler
        
        Public Event SetPartnerDataCompleted As SetPartnerDataCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetCenterBusiness", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCenterBusiness(ByVal pwd As String, ByVal business As String) As System.Data.DataTable
            ' Blocks until the response arrives. The argument order must match the service
            ' method's parameters, and results(0) holds its return value.
            Dim results() As Object = Me.Invoke("GetCenterBusiness", New Object() {pwd, business})
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        Public Overloads Sub GetCenterBusinessAsync(ByVal pwd As String, ByVal business As String)
            ' Passes Nothing as user state; that call's completion event then carries Nothing.
            Me.GetCenterBusinessAsync(pwd, business, Nothing)
        End Sub
        
        Public Overloads Sub GetCenterBusinessAsync(ByVal pwd As String, ByVal business As String, ByVal userState As Object)
            If (Me.GetCenterBusinessOperationCompleted Is Nothing) Then
                Me.GetCenterBusinessOperationCompleted = AddressOf Me.OnGetCenterBusinessOperationCompleted
            End If
            ' userState comes back in the completion event's args and is the key CancelAsync uses
            ' to find this call.
            Me.InvokeAsync("GetCenterBusiness", New Object() {pwd, business}, Me.GetCenterBusinessOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when an async call completes, through the callback passed to InvokeAsync. If no
        ''' handler is attached, the outcome, including any error, is discarded.
        ''' </summary>
        Private Sub OnGetCenterBusinessOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCenterBusinessCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' On failure or cancellation, Results may hold nothing useful, so handlers must go
                ' through Result, which checks Error and Cancelled first.
                RaiseEvent GetCenterBusinessCompleted(Me, New GetCenterBusinessCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetPartnerData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPartnerData(ByVal ccc_no As String) As System.Data.DataSet
            ' The reply is cast to DataSet; a reply of Nothing passes through as Nothing.
            Dim results() As Object = Me.Invoke("GetPartnerData", New Object() {ccc_no})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetPartnerDataAsync(ByVal ccc_no As String)
            Me.GetPartnerDataAsync(ccc_no, Nothing)
        End Sub
        
        Public Overloads Sub GetPartnerDataAsync(ByVal ccc_no As String, ByVal userState As Object)
            If (Me.GetPartnerDataOperationCompleted Is Nothing) Then
                Me.GetPartnerDataOperationCompleted = AddressOf Me.OnGetPartnerDataOperationCompleted
            End If
            ' Same pattern as GetCenterBusinessAsync, with one argument and its own lazily created
            ' callback.
            Me.InvokeAsync("GetPartnerData", New Object() {ccc_no}, Me.GetPartnerDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPartnerDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPartnerDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base args into the typed args for GetPartnerDataCompleted handlers.
                RaiseEvent GetPartnerDataCompleted(Me, New GetPartnerDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SetPartnerData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetPartnerData(ByVal reg_no As String, ByVal cust_name As String, ByVal address As String, ByVal phone As String, ByVal contract_person As String, ByVal contract_mobile As String) As String
            ' All six values are sent in this fixed order; swapping two string arguments at the
            ' call site compiles but sends fields under the wrong names.
            Dim results() As Object = Me.Invoke("SetPartnerData", New Object() {reg_no, cust_name, address, phone, contract_person, contract_mobile})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub SetPartnerDataAsync(ByVal reg_no As String, ByVal cust_name As String, ByVal address As String, ByVal phone As String, ByVal contract_person As String, ByVal contract_mobile As String)
            Me.SetPartnerDataAsync(reg_no, cust_name, address, phone, contract_person, contract_mobile, Nothing)
        End Sub
        
        Public Overloads Sub SetPartnerDataAsync(ByVal reg_no As String, ByVal cust_name As String, ByVal address As String, ByVal phone As String, ByVal contract_person As String, ByVal contract_mobile As String, ByVal userState As Object)
            If (Me.SetPartnerDataOperationCompleted Is Nothing) Then
                Me.SetPartnerDataOperationCompleted = AddressOf Me.OnSetPartnerDataOperationCompleted
            End If
            ' Uses the same six-argument order as the blocking SetPartnerData.
            Me.InvokeAsync("SetPartnerData", New Object() {reg_no, cust_name, address, phone, contract_person, contract_mobile}, Me.SetPartnerDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetPartnerDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetPartnerDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers read the service's string reply through e.Result.
                RaiseEvent SetPartnerDataCompleted(Me, New SetPartnerDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending call registered with this userState; its completion event then
        ''' reports Cancelled as true.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' True only for host name localhost, compared ignoring case, on port 1024 or above; null
        ''' returns false, and a malformed or relative URL makes the Uri constructor throw.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetCenterBusinessCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw results array from the completed call; element 0 is the operation's return
        ''' value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, namely the completion handler above, builds these
        ''' args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Data.DataTable
            Get
                ' Throws the call's error wrapped in a TargetInvocationException, or an
                ' InvalidOperationException if the call was cancelled, before results is touched.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataTable)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetPartnerDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Same guard as GetCenterBusinessCompletedEventArgs.Result, but the value is cast to
        ''' DataSet.
        ''' </summary>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SetPartnerDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Yields the string returned by SetPartnerData, after the same error and cancellation
        ''' check.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Handlers for GetCenterBusinessCompleted must match this signature; sender is the
    ''' partner_data instance that started the call.
    ''' </summary>
    Public Delegate Sub GetCenterBusinessCompletedEventHandler(ByVal sender As Object, ByVal e As GetCenterBusinessCompletedEventArgs)

    ''' <summary>
    ''' Signature for GetPartnerDataCompleted handlers.
    ''' </summary>
    Public Delegate Sub GetPartnerDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetPartnerDataCompletedEventArgs)

    ''' <summary>
    ''' Signature for SetPartnerDataCompleted handlers.
    ''' </summary>
    Public Delegate Sub SetPartnerDataCompletedEventHandler(ByVal sender As Object, ByVal e As SetPartnerDataCompletedEventArgs)

End Namespace
