Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WeChat.cn.com.elbelio.www
    
    ''' <summary>
    ''' SOAP client proxy for a single GetCardData operation; the base SoapHttpClientProtocol does
    ''' the serialization and HTTP transport, and this class adds sync and async entry points plus
    ''' credential handling tied to the Url.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.81.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Service1Soap", [Namespace]:="http://tempuri.org/")>  _
    Public Class Service1
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the completion delegate, which is created on the first async call and reused by
        ''' every later call.
        ''' </summary>
        Private GetCardDataOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False means UseDefaultCredentials was set automatically for a localhost Url, so the Url
        ''' setter may turn it off again; True means the Url setter leaves it alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Goes through the Shadows Url property below, so its credential check runs while the
            ' flag is still False.
            Me.Url = My.MySettings.Default.WeChat_cn_com_elbelio_www_Service1
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This must come after the assignment above, because the UseDefaultCredentials
                ' setter marks the choice as explicit. Resetting the flag lets a later move to a
                ' non-local Url clear the credentials.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local starting Url marks the credential choice as fixed, so no later Url
                ' change will alter it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows hides the base property, so code holding the object as a SoapHttpClientProtocol
        ''' skips this setter's logic.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' MyBase.Url still holds the old address here, because it is only assigned below.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the explicit flag stays False; for
                    ' example, moving from localhost on port 8080 to a remote host turns the
                    ' credentials off.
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
                ' Any caller assignment pins the choice, so the Url setter no longer changes it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only when at least one handler is attached when the call finishes.
        ''' </summary>
        Public Event GetCardDataCompleted As GetCardDataCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetCardData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCardData(ByVal user_id As String) As System.Data.DataSet
            ' Arguments are sent by position, so the array must follow the operation's parameter
            ' order. results(0) holds the DataSet, and the cast throws if the response is of
            ' another type.
            Dim results() As Object = Me.Invoke("GetCardData", New Object() {user_id})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetCardDataAsync(ByVal user_id As String)
            ' Passes Nothing as the state, so this call cannot be singled out by CancelAsync.
            Me.GetCardDataAsync(user_id, Nothing)
        End Sub
        
        Public Overloads Sub GetCardDataAsync(ByVal user_id As String, ByVal userState As Object)
            If (Me.GetCardDataOperationCompleted Is Nothing) Then
                Me.GetCardDataOperationCompleted = AddressOf Me.OnGetCardDataOperationCompleted
            End If
            ' userState tags the pending call for CancelAsync and comes back in the completion
            ' event.
            Me.InvokeAsync("GetCardData", New Object() {user_id}, Me.GetCardDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCardDataOperationCompleted(ByVal arg As Object)
            ' Reads the event's implicit delegate field; with no handlers the result is dropped.
            If (Not (Me.GetCardDataCompletedEvent) Is Nothing) Then
                ' InvokeAsync hands the callback an InvokeCompletedEventArgs, so this cast matches
                ' what the base class passes.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCardDataCompleted(Me, New GetCardDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending call that was started with the same userState.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing and the empty string return False before the Uri constructor below is
            ' reached.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws for relative or malformed strings.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
