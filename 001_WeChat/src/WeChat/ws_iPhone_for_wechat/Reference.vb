Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WeChat.ws_iPhone_for_wechat
    
    ''' <summary>
    ''' SOAP client for the ws_for_wechat service: each remote operation has a blocking method, two
    ''' Async overloads that return at once, and a Completed event that delivers the result later.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ws_for_wechatSoap", [Namespace]:="http://tempuri.org/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DictionaryEntry()))>  _
    Public Class ws_for_wechat
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback fields start as Nothing and are set on the first Async call of their operation;
        ''' later calls reuse the same delegate.
        ''' </summary>
        Private Get_Province_InfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Get_City_Info_ByProvinceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Get_Center_Info_ByProvinceCityOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Insert_Cust_Register_detailOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether the caller chose the credential setting, so the Url setter only resets
        ''' credentials that were switched on automatically.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The endpoint address comes from application settings, and is assigned through the
            ' shadowed Url property so the local-host rule below applies.
            Me.Url = My.MySettings.Default.WeChat_ws_iPhone_for_wechat_ws_for_wechat
            ' An endpoint on localhost with port 1024 or higher gets default credentials
            ' automatically; the flag stays False to mark the choice as automatic.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other endpoint the flag is set True, so later Url changes never alter
                ' UseDefaultCredentials.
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
                    ' Writes the base property directly, so the flag stays False and this setting
                    ' still counts as automatic.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows only hides the base property: code that sets UseDefaultCredentials through a
        ''' SoapHttpClientProtocol reference bypasses this setter and leaves the flag unchanged.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment through this property, True or False, counts as an explicit
                ' choice and stops the Url setter from changing it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event Get_Province_InfoCompleted As Get_Province_InfoCompletedEventHandler
        
        '''<remarks/>
        Public Event Get_City_Info_ByProvinceCompleted As Get_City_Info_ByProvinceCompletedEventHandler
        
        '''<remarks/>
        Public Event Get_Center_Info_ByProvinceCityCompleted As Get_Center_Info_ByProvinceCityCompletedEventHandler
        
        '''<remarks/>
        Public Event Insert_Cust_Register_detailCompleted As Insert_Cust_Register_detailCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Get_Province_Info", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Get_Province_Info() As System.Data.DataSet
            ' New Object(-1) {} is a zero-length argument array because the operation takes no
            ' parameters; element 0 of the returned array holds the response, cast to DataSet.
            Dim results() As Object = Me.Invoke("Get_Province_Info", New Object(-1) {})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub Get_Province_InfoAsync()
            ' Passing Nothing as userState means this call cannot be singled out later by
            ' CancelAsync.
            Me.Get_Province_InfoAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub Get_Province_InfoAsync(ByVal userState As Object)
            If (Me.Get_Province_InfoOperationCompleted Is Nothing) Then
                ' Created lazily so no delegate is allocated unless the asynchronous form is used.
                Me.Get_Province_InfoOperationCompleted = AddressOf Me.OnGet_Province_InfoOperationCompleted
            End If
            ' Returns immediately; the framework calls the stored callback when the response
            ' arrives, fails or is cancelled.
            Me.InvokeAsync("Get_Province_Info", New Object(-1) {}, Me.Get_Province_InfoOperationCompleted, userState)
        End Sub
        
        Private Sub OnGet_Province_InfoOperationCompleted(ByVal arg As Object)
            ' Get_Province_InfoCompletedEvent is the backing field Visual Basic creates for the
            ' event; it is Nothing when no handler is attached, and then the result is dropped.
            If (Not (Me.Get_Province_InfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The results array, error, cancelled flag and userState are copied into typed
                ' event arguments, whose Result property rethrows a stored failure.
                RaiseEvent Get_Province_InfoCompleted(Me, New Get_Province_InfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Get_City_Info_ByProvince", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Get_City_Info_ByProvince(ByVal ce_province As String) As System.Data.DataSet
            ' The array order must match the service's parameter order; here there is a single
            ' province value.
            Dim results() As Object = Me.Invoke("Get_City_Info_ByProvince", New Object() {ce_province})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub Get_City_Info_ByProvinceAsync(ByVal ce_province As String)
            Me.Get_City_Info_ByProvinceAsync(ce_province, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub Get_City_Info_ByProvinceAsync(ByVal ce_province As String, ByVal userState As Object)
            If (Me.Get_City_Info_ByProvinceOperationCompleted Is Nothing) Then
                Me.Get_City_Info_ByProvinceOperationCompleted = AddressOf Me.OnGet_City_Info_ByProvinceOperationCompleted
            End If
            ' userState travels with the request and comes back in the event arguments, so
            ' handlers can tell overlapping calls apart.
            Me.InvokeAsync("Get_City_Info_ByProvince", New Object() {ce_province}, Me.Get_City_Info_ByProvinceOperationCompleted, userState)
        End Sub
        
        Private Sub OnGet_City_Info_ByProvinceOperationCompleted(ByVal arg As Object)
            If (Not (Me.Get_City_Info_ByProvinceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Get_City_Info_ByProvinceCompleted(Me, New Get_City_Info_ByProvinceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Get_Center_Info_ByProvinceCity", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Get_Center_Info_ByProvinceCity(ByVal ce_province As String, ByVal ce_city As String) As System.Data.DataSet
            ' Province comes first and city second, matching the parameter order of the SOAP
            ' operation.
            Dim results() As Object = Me.Invoke("Get_Center_Info_ByProvinceCity", New Object() {ce_province, ce_city})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub Get_Center_Info_ByProvinceCityAsync(ByVal ce_province As String, ByVal ce_city As String)
            Me.Get_Center_Info_ByProvinceCityAsync(ce_province, ce_city, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub Get_Center_Info_ByProvinceCityAsync(ByVal ce_province As String, ByVal ce_city As String, ByVal userState As Object)
            If (Me.Get_Center_Info_ByProvinceCityOperationCompleted Is Nothing) Then
                Me.Get_Center_Info_ByProvinceCityOperationCompleted = AddressOf Me.OnGet_Center_Info_ByProvinceCityOperationCompleted
            End If
            ' The same callback is reused for every call; the userState value is what tells
            ' concurrent calls apart.
            Me.InvokeAsync("Get_Center_Info_ByProvinceCity", New Object() {ce_province, ce_city}, Me.Get_Center_Info_ByProvinceCityOperationCompleted, userState)
        End Sub
        
        Private Sub OnGet_Center_Info_ByProvinceCityOperationCompleted(ByVal arg As Object)
            If (Not (Me.Get_Center_Info_ByProvinceCityCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Get_Center_Info_ByProvinceCityCompleted(Me, New Get_Center_Info_ByProvinceCityCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Insert_Cust_Register_detail", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Insert_Cust_Register_detail(<System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal dir_para() As DictionaryEntry) As Boolean
            ' The whole array is sent as one argument, with each element serialized as the local
            ' DictionaryEntry type.
            Dim results() As Object = Me.Invoke("Insert_Cust_Register_detail", New Object() {dir_para})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub Insert_Cust_Register_detailAsync(ByVal dir_para() As DictionaryEntry)
            Me.Insert_Cust_Register_detailAsync(dir_para, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub Insert_Cust_Register_detailAsync(ByVal dir_para() As DictionaryEntry, ByVal userState As Object)
            If (Me.Insert_Cust_Register_detailOperationCompleted Is Nothing) Then
                Me.Insert_Cust_Register_detailOperationCompleted = AddressOf Me.OnInsert_Cust_Register_detailOperationCompleted
            End If
            ' Completion goes through OnInsert_Cust_Register_detailOperationCompleted, which
            ' raises the event with a Boolean result.
            Me.InvokeAsync("Insert_Cust_Register_detail", New Object() {dir_para}, Me.Insert_Cust_Register_detailOperationCompleted, userState)
        End Sub
        
        Private Sub OnInsert_Cust_Register_detailOperationCompleted(ByVal arg As Object)
            If (Not (Me.Insert_Cust_Register_detailCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Insert_Cust_Register_detailCompleted(Me, New Insert_Cust_Register_detailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels only the pending call started with this same userState; its Completed event
            ' then reports Cancelled.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether a URL points to a local development server: localhost with a port of
        ''' 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' A Nothing or empty URL counts as non-local, so the constructor and Url setter do
                ' not enable default credentials for it.
                Return false
            End If
            ' System.Uri throws UriFormatException for relative or malformed addresses, and that
            ' exception reaches whoever set Url.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Get_Province_InfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the response values, with the operation's return value at index 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Throws if the call failed or was cancelled, so Result is only read from a
                ' successful response.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Get_City_Info_ByProvinceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The city list returned by the service, stored at index 0 and read through Result.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' A failed or cancelled call throws here instead of returning a DataSet.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Get_Center_Info_ByProvinceCityCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Response values kept until a handler reads Result.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Reading Result after a cancellation raises InvalidOperationException; after a
                ' failure it rethrows the stored error, wrapped.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Insert_Cust_Register_detailCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Element 0 holds the Boolean answer of the insert operation.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' A failed call throws here, so a False Result means the service itself answered
                ' False.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A plain serializable key/value pair in the tempuri.org XML namespace, used as the element
    ''' type of dir_para; it is this type, not System.Collections.DictionaryEntry, that the
    ''' XmlInclude on the client class refers to.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")>  _
    Public Class DictionaryEntry
        ''' <summary>
        ''' Key and Value are typed Object, so only values the XML serializer can handle may be
        ''' sent.
        ''' </summary>
        Public Key As Object
        Public Value As Object
    End Class

    ''' <summary>
    ''' Handlers receive the client that started the call as sender, along with the typed event
    ''' arguments.
    ''' </summary>
    Public Delegate Sub Get_Province_InfoCompletedEventHandler(ByVal sender As Object, ByVal e As Get_Province_InfoCompletedEventArgs)

    ''' <summary>
    ''' Signature for handlers of the city lookup's Completed event.
    ''' </summary>
    Public Delegate Sub Get_City_Info_ByProvinceCompletedEventHandler(ByVal sender As Object, ByVal e As Get_City_Info_ByProvinceCompletedEventArgs)

    ''' <summary>
    ''' Signature for handlers of the center lookup's Completed event.
    ''' </summary>
    Public Delegate Sub Get_Center_Info_ByProvinceCityCompletedEventHandler(ByVal sender As Object, ByVal e As Get_Center_Info_ByProvinceCityCompletedEventArgs)

    ''' <summary>
    ''' Signature for handlers of the insert's Completed event, whose Result is a Boolean.
    ''' </summary>
    Public Delegate Sub Insert_Cust_Register_detailCompletedEventHandler(ByVal sender As Object, ByVal e As Insert_Cust_Register_detailCompletedEventArgs)

End Namespace
