' Calls a remote SOAP license service that has two operations, requesting an activation key either
' from account details or from a server key. Each operation comes as a blocking call and as an
' Async pair. The Async pair creates its completion callback on first use, stores it in a field
' and raises a typed event when the call finishes. The event args carry the raw results, and their
' Result property throws if the call failed or was cancelled. Url and UseDefaultCredentials are
' shadowed so that default credentials turned on automatically for a localhost URL are turned off
' again when the URL moves elsewhere, unless the caller set them.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace LicenseQuery
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="LicenseQuerySoap", [Namespace]:="Welnovel.DNN.Modules.Licenses")>  _
    Public Class LicenseQuery
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the completion delegate for RequestActivationKeyAsync. It is created on the first
        ''' async call and reused by every later one.
        ''' </summary>
        Private RequestActivationKeyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RequestActivationKeyFromServerKeyOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were switched on automatically for a local URL. The
        ''' Url setter undoes that automatic choice only in this state, and any explicit assignment
        ''' to UseDefaultCredentials sets this flag to True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' This assignment goes through the shadowed Url setter below, not straight to the base
            ' property.
            Me.Url = "http://www.licenses.example/DesktopModules/Licenses/LicenseQuery" &  _
                ".asmx"
            ' With the fixed non-local host set above, this check is False. The Else branch then
            ' marks the credentials as already decided, so later Url changes leave them alone.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which sets the flag to True, so the next
                ' line puts it back to False to record the choice as automatic.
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
                ' All three conditions must hold: the old URL is local, the credential choice was
                ' automatic, and the new URL is not local. Example: moving from localhost on port
                ' 8080 with the flag False to a remote host turns default credentials off. Moving
                ' from one local URL to another keeps them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the shadowed setter does not flip the
                    ' flag to True.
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
                ' Any explicit assignment, True or False, pins the value so that the Url setter
                ' never changes it afterwards.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event RequestActivationKeyCompleted As RequestActivationKeyCompletedEventHandler
        
        Public Event RequestActivationKeyFromServerKeyCompleted As RequestActivationKeyFromServerKeyCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("Welnovel.DNN.Modules.Licenses/RequestActivationKey", RequestNamespace:="Welnovel.DNN.Modules.Licenses", ResponseNamespace:="Welnovel.DNN.Modules.Licenses", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RequestActivationKey(ByVal ServerKey As String, ByVal Account As String, ByVal Invoice As String, ByVal DeveloperKey As String, ByVal SoftwareCode As String, ByVal SendEmail As Boolean) As LicenseResponse
            ' Invoke maps this array onto this method's parameters by position, so the order must
            ' match the signature. Element 0 of the result holds the deserialized LicenseResponse.
            Dim results() As Object = Me.Invoke("RequestActivationKey", New Object() {ServerKey, Account, Invoice, DeveloperKey, SoftwareCode, SendEmail})
            Return CType(results(0),LicenseResponse)
        End Function
        
        Public Overloads Sub RequestActivationKeyAsync(ByVal ServerKey As String, ByVal Account As String, ByVal Invoice As String, ByVal DeveloperKey As String, ByVal SoftwareCode As String, ByVal SendEmail As Boolean)
            ' Uses Nothing as the user state, so this call cannot be singled out later with
            ' CancelAsync.
            Me.RequestActivationKeyAsync(ServerKey, Account, Invoice, DeveloperKey, SoftwareCode, SendEmail, Nothing)
        End Sub
        
        Public Overloads Sub RequestActivationKeyAsync(ByVal ServerKey As String, ByVal Account As String, ByVal Invoice As String, ByVal DeveloperKey As String, ByVal SoftwareCode As String, ByVal SendEmail As Boolean, ByVal userState As Object)
            ' The delegate is built lazily and cached, so repeated async calls do not allocate a
            ' new one.
            If (Me.RequestActivationKeyOperationCompleted Is Nothing) Then
                Me.RequestActivationKeyOperationCompleted = AddressOf Me.OnRequestActivationKeyOperationCompleted
            End If
            ' Returns at once. The outcome, including any error or cancellation, arrives only
            ' through RequestActivationKeyCompleted.
            Me.InvokeAsync("RequestActivationKey", New Object() {ServerKey, Account, Invoice, DeveloperKey, SoftwareCode, SendEmail}, Me.RequestActivationKeyOperationCompleted, userState)
        End Sub
        
        Private Sub OnRequestActivationKeyOperationCompleted(ByVal arg As Object)
            ' RequestActivationKeyCompletedEvent is the backing field Visual Basic creates for the
            ' event. With no subscribers, the completed result is simply dropped.
            If (Not (Me.RequestActivationKeyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors and cancellation are not thrown here. They are passed along in the args
                ' and surface when Result is read.
                RaiseEvent RequestActivationKeyCompleted(Me, New RequestActivationKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("Welnovel.DNN.Modules.Licenses/RequestActivationKeyFromServerKey", RequestNamespace:="Welnovel.DNN.Modules.Licenses", ResponseNamespace:="Welnovel.DNN.Modules.Licenses", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RequestActivationKeyFromServerKey(ByVal ServerKey As String, ByVal DeveloperKey As String, ByVal SoftwareCode As String) As String
            ' Returns the service's reply as a plain string, not as a LicenseResponse like the
            ' other operation.
            Dim results() As Object = Me.Invoke("RequestActivationKeyFromServerKey", New Object() {ServerKey, DeveloperKey, SoftwareCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub RequestActivationKeyFromServerKeyAsync(ByVal ServerKey As String, ByVal DeveloperKey As String, ByVal SoftwareCode As String)
            Me.RequestActivationKeyFromServerKeyAsync(ServerKey, DeveloperKey, SoftwareCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' Works like the RequestActivationKey async pair, but with its own cached delegate and its
        ''' own completion event.
        ''' </summary>
        Public Overloads Sub RequestActivationKeyFromServerKeyAsync(ByVal ServerKey As String, ByVal DeveloperKey As String, ByVal SoftwareCode As String, ByVal userState As Object)
            If (Me.RequestActivationKeyFromServerKeyOperationCompleted Is Nothing) Then
                Me.RequestActivationKeyFromServerKeyOperationCompleted = AddressOf Me.OnRequestActivationKeyFromServerKeyOperationCompleted
            End If
            Me.InvokeAsync("RequestActivationKeyFromServerKey", New Object() {ServerKey, DeveloperKey, SoftwareCode}, Me.RequestActivationKeyFromServerKeyOperationCompleted, userState)
        End Sub
        
        Private Sub OnRequestActivationKeyFromServerKeyOperationCompleted(ByVal arg As Object)
            ' Without subscribers to RequestActivationKeyFromServerKeyCompleted, the result is
            ' discarded.
            If (Not (Me.RequestActivationKeyFromServerKeyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RequestActivationKeyFromServerKeyCompleted(Me, New RequestActivationKeyFromServerKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending call started with the same userState object. Its completion
            ' event then reports Cancelled, and reading Result throws.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for a non-empty URL whose host is "localhost" in any letter case and
        ''' whose port is 1024 or higher. Examples: localhost on port 8080 gives True, and localhost
        ''' on port 80 gives False. A string that is not an absolute URI makes the Uri constructor
        ''' throw instead of returning False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is System.String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (System.String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Carries the reply of RequestActivationKey, read from XML in the service namespace. The three
    ''' values are kept exactly as received, with no checks.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="Welnovel.DNN.Modules.Licenses")>  _
    Public Class LicenseResponse
        
        Private errorCodeField As Integer
        
        Private returnMessageField As String
        
        Private validationKeyField As String
        
        Public Property ErrorCode() As Integer
            Get
                Return Me.errorCodeField
            End Get
            Set
                Me.errorCodeField = value
            End Set
        End Property
        
        Public Property ReturnMessage() As String
            Get
                Return Me.returnMessageField
            End Get
            Set
                Me.returnMessageField = value
            End Set
        End Property
        
        Public Property ValidationKey() As String
            Get
                Return Me.validationKeyField
            End Get
            Set
                Me.validationKeyField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub RequestActivationKeyCompletedEventHandler(ByVal sender As Object, ByVal e As RequestActivationKeyCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class RequestActivationKeyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw result array from the service call. Element 0 is the operation's return value.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As LicenseResponse
            Get
                ' Throws if the call failed or was cancelled, so the cast below runs only after a
                ' successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),LicenseResponse)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub RequestActivationKeyFromServerKeyCompletedEventHandler(ByVal sender As Object, ByVal e As RequestActivationKeyFromServerKeyCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class RequestActivationKeyFromServerKeyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw result array for the server-key operation. Element 0 is the returned string.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws the stored error, or a cancellation error, before any access to the
                ' results.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
