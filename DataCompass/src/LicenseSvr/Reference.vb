' Client proxy for a SOAP licensing service with three remote operations: emailing a license file,
' emailing a license key, and validating a key against an email address. Each operation has a
' blocking method that calls Invoke and casts the first returned value. Each also has two async
' overloads that call InvokeAsync with a cached callback, and that callback wraps the base-class
' completion data in a typed args class and raises the matching Completed event. The constructor
' reads the endpoint from application settings. Url and UseDefaultCredentials are shadowed so that
' default credentials, switched on only for a localhost endpoint, are switched off again when the
' URL later moves away from localhost, unless the caller chose them explicitly.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace LicenseSvr
    
    ''' <summary>
    ''' SoapHttpClientProtocol does the SOAP serialization and HTTP transport, and the binding
    ''' attribute ties this class to the wsLicensingSoap binding that the method attributes below
    ''' refer to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="wsLicensingSoap", [Namespace]:="http://tempuri.org/DataCompassLicensingService/Service1")>  _
    Public Class wsLicensing
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these callback fields is created on the first async call of its operation and
        ''' reused for every later call, so one delegate instance serves all pending requests of
        ''' that operation.
        ''' </summary>
        Private EmailLicenseFileOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EmailLicenseKeyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ValidateKeyOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were turned on by the constructor itself. Any
        ''' assignment through the shadowed UseDefaultCredentials setter makes it true, and from
        ''' then on the Url setter leaves credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The assignment goes through the shadowed Url setter below, so the credential reset
            ' logic also runs for this first URL.
            Me.Url = My.MySettings.Default.DataCompass_LicenseSvr_wsLicensing
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which marks the choice as explicit, so
                ' the next line must follow it to mark the choice as automatic again.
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
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writing to MyBase bypasses the shadowed setter, so the flag stays false and
                    ' a later move back to a local URL is still treated as automatic.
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
                ' Recording the caller's choice stops the Url setter from overriding it later.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' These events are raised only from the completion callbacks below, and only when at least
        ''' one handler is attached.
        ''' </summary>
        Public Event EmailLicenseFileCompleted As EmailLicenseFileCompletedEventHandler
        
        Public Event EmailLicenseKeyCompleted As EmailLicenseKeyCompletedEventHandler
        
        Public Event ValidateKeyCompleted As ValidateKeyCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DataCompassLicensingService/Service1/EmailLicenseFile", RequestNamespace:="http://tempuri.org/DataCompassLicensingService/Service1", ResponseNamespace:="http://tempuri.org/DataCompassLicensingService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EmailLicenseFile(ByVal sEmail As String, ByVal sFullname As String, ByVal LicenseDays As Integer, ByVal UsersQuantity As Integer) As Boolean
            ' Invoke blocks until the reply arrives. The argument array must follow the parameter
            ' order of the method carrying the SOAP attribute, and element 0 of the results is the
            ' service's return value. A SOAP fault or transport error is thrown here instead of
            ' being returned.
            Dim results() As Object = Me.Invoke("EmailLicenseFile", New Object() {sEmail, sFullname, LicenseDays, UsersQuantity})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so the completed event carries no caller token for this
        ''' call.
        ''' </summary>
        Public Overloads Sub EmailLicenseFileAsync(ByVal sEmail As String, ByVal sFullname As String, ByVal LicenseDays As Integer, ByVal UsersQuantity As Integer)
            Me.EmailLicenseFileAsync(sEmail, sFullname, LicenseDays, UsersQuantity, Nothing)
        End Sub
        
        Public Overloads Sub EmailLicenseFileAsync(ByVal sEmail As String, ByVal sFullname As String, ByVal LicenseDays As Integer, ByVal UsersQuantity As Integer, ByVal userState As Object)
            If (Me.EmailLicenseFileOperationCompleted Is Nothing) Then
                Me.EmailLicenseFileOperationCompleted = AddressOf Me.OnEmailLicenseFileOperationCompleted
            End If
            ' userState comes back on the completed event args and is the key CancelAsync uses to
            ' find this pending call.
            Me.InvokeAsync("EmailLicenseFile", New Object() {sEmail, sFullname, LicenseDays, UsersQuantity}, Me.EmailLicenseFileOperationCompleted, userState)
        End Sub
        
        Private Sub OnEmailLicenseFileOperationCompleted(ByVal arg As Object)
            ' EmailLicenseFileCompletedEvent is the backing field VB creates for the event.
            ' Testing it skips building args when nobody listens.
            If (Not (Me.EmailLicenseFileCompletedEvent) Is Nothing) Then
                ' On error or cancellation, Results may hold no usable value. The typed args class
                ' below defers that check until Result is read.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EmailLicenseFileCompleted(Me, New EmailLicenseFileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DataCompassLicensingService/Service1/EmailLicenseKey", RequestNamespace:="http://tempuri.org/DataCompassLicensingService/Service1", ResponseNamespace:="http://tempuri.org/DataCompassLicensingService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EmailLicenseKey(ByVal sEmail As String, ByVal sFullname As String, ByVal LicenseDays As Integer, ByVal UsersQuantity As Integer) As String
            ' Same request shape as EmailLicenseFile, but the reply is read as a String rather
            ' than a Boolean.
            Dim results() As Object = Me.Invoke("EmailLicenseKey", New Object() {sEmail, sFullname, LicenseDays, UsersQuantity})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub EmailLicenseKeyAsync(ByVal sEmail As String, ByVal sFullname As String, ByVal LicenseDays As Integer, ByVal UsersQuantity As Integer)
            Me.EmailLicenseKeyAsync(sEmail, sFullname, LicenseDays, UsersQuantity, Nothing)
        End Sub
        
        Public Overloads Sub EmailLicenseKeyAsync(ByVal sEmail As String, ByVal sFullname As String, ByVal LicenseDays As Integer, ByVal UsersQuantity As Integer, ByVal userState As Object)
            If (Me.EmailLicenseKeyOperationCompleted Is Nothing) Then
                Me.EmailLicenseKeyOperationCompleted = AddressOf Me.OnEmailLicenseKeyOperationCompleted
            End If
            ' Follows the same lazy-callback and userState rules as EmailLicenseFileAsync.
            Me.InvokeAsync("EmailLicenseKey", New Object() {sEmail, sFullname, LicenseDays, UsersQuantity}, Me.EmailLicenseKeyOperationCompleted, userState)
        End Sub
        
        Private Sub OnEmailLicenseKeyOperationCompleted(ByVal arg As Object)
            ' Skips the event entirely when no handler is attached to EmailLicenseKeyCompleted.
            If (Not (Me.EmailLicenseKeyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EmailLicenseKeyCompleted(Me, New EmailLicenseKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DataCompassLicensingService/Service1/ValidateKey", RequestNamespace:="http://tempuri.org/DataCompassLicensingService/Service1", ResponseNamespace:="http://tempuri.org/DataCompassLicensingService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ValidateKey(ByVal sEmail As String, ByVal sKey As String) As String
            ' Only the email and the key are sent, in that order, and the string reply is returned
            ' unchanged.
            Dim results() As Object = Me.Invoke("ValidateKey", New Object() {sEmail, sKey})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ValidateKeyAsync(ByVal sEmail As String, ByVal sKey As String)
            Me.ValidateKeyAsync(sEmail, sKey, Nothing)
        End Sub
        
        Public Overloads Sub ValidateKeyAsync(ByVal sEmail As String, ByVal sKey As String, ByVal userState As Object)
            If (Me.ValidateKeyOperationCompleted Is Nothing) Then
                Me.ValidateKeyOperationCompleted = AddressOf Me.OnValidateKeyOperationCompleted
            End If
            ' Follows the same lazy-callback and userState rules as the other async operations.
            Me.InvokeAsync("ValidateKey", New Object() {sEmail, sKey}, Me.ValidateKeyOperationCompleted, userState)
        End Sub
        
        Private Sub OnValidateKeyOperationCompleted(ByVal arg As Object)
            If (Not (Me.ValidateKeyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ValidateKeyCompleted(Me, New ValidateKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending call whose userState matches. Its completed event then reports
        ''' Cancelled, and reading Result on those args throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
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
    
    ''' <summary>
    ''' Carries the Boolean reply of an async EmailLicenseFile call together with its error,
    ''' cancellation flag and caller token.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class EmailLicenseFileCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                ' RaiseExceptionIfNecessary throws when the call was cancelled or failed, wrapping
                ' the failure, so a bad results array is never cast.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the String reply of an async EmailLicenseKey call. Reading Result follows the same
    ''' error rules as the class above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class EmailLicenseKeyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Element 0 holds the service's return value, as in the blocking EmailLicenseKey
                ' method.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the String reply of an async ValidateKey call. Handlers should check Error or
    ''' Cancelled before reading Result to avoid an exception.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ValidateKeyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Each handler signature receives the proxy as sender and the typed args for its own
    ''' operation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub EmailLicenseFileCompletedEventHandler(ByVal sender As Object, ByVal e As EmailLicenseFileCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub EmailLicenseKeyCompletedEventHandler(ByVal sender As Object, ByVal e As EmailLicenseKeyCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub ValidateKeyCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateKeyCompletedEventArgs)
    
End Namespace
