' Calls a remote SOAP web service that reports IIS log details: the log file path for an
' application name, and the type and format of the log at a given path, plus a HelloWorld
' operation. Each operation has a blocking method that returns element 0 of the Invoke result
' array. Each also has an Async pair that caches a completion callback, starts InvokeAsync and
' turns the completion into a typed event whose args expose Result. The endpoint is read from an
' application setting at construction. ServiceUrl and DefaultCredentialsEnabled share one flag
' that decides whether default Windows credentials stay on when the URL changes.
Imports SiteReports
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' The values are set explicitly to 0 through 3, so stored or compared numbers keep their meaning
''' if members are reordered; None is 0 and is therefore the default of an unassigned CheckOutcome
''' variable.
''' </summary>
Public Enum CheckOutcome As Integer
    
    None = 0
    
    Warning = 1
    
    Failure = 2
    
    Success = 3
End Enum

''' <summary>
''' Contract for an object that reports permission problems: one member writes a message, the other
''' checks permissions and can hand the result back through a ByRef flag.
''' </summary>
Public Interface IPermissionReporter
    
    Sub WriteErrorMessage(ByVal message As String)
    
    ''' <summary>
    ''' isPermitted is ByRef so an implementation can write the result into the caller's variable; a
    ''' caller that omits it passes a temporary False and sees no result.
    ''' </summary>
    Sub ConfirmPermissions(Optional ByRef isPermitted As Boolean = False, Optional ByVal showMessage As Boolean = False)
End Interface


Namespace Global.IisServices
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="IISDataServiceSoap", [Namespace]:="http://schemas.microsoft.com/sharepoint/soap/")>  _
    Public Class IisDataServiceClient
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callbacks, one per operation, created on the first Async call of that
        ''' operation and reused afterwards.
        ''' </summary>
        Private HelloWorldOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIISLogTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIISLogFilePathOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetIISLogFormatOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The ServiceUrl setter switches default credentials off on its own only while this is
        ''' False, which is the state the constructor leaves after enabling them for a local
        ''' endpoint.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' MyBase.Url is still empty here, so the setter's first test is False and this
            ' assignment only stores the URL.
            Me.ServiceUrl = Global.SiteReports.My.MySettings.Default.Pelvera_PELMEDOR_Reporting_PELMEDORWindowsManagement_IISDataService
            ' A local endpoint (host localhost, port 1024 or above) gets the current Windows
            ' credentials automatically.
            If (Me.IsLocalFileSystemWebService(Me.ServiceUrl) = true) Then
                Me.DefaultCredentialsEnabled = true
                ' Order matters: the DefaultCredentialsEnabled setter also sets the flag True, so
                ' it is reset to False afterwards to record that credentials were enabled
                ' automatically rather than by the caller.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other endpoint the flag is True, so later ServiceUrl changes never alter
                ' UseDefaultCredentials by themselves.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Property ServiceUrl() As String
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
        
        Public Property DefaultCredentialsEnabled() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the current value, marks the choice as explicit and
                ' stops ServiceUrl from changing credentials later.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event HelloWorldCompleted As HelloWorldCompletedEventHandler
        
        '''<remarks/>
        Public Event GetIISLogTypeCompleted As GetIISLogTypeCompletedEventHandler
        
        '''<remarks/>
        Public Event GetIISLogFilePathCompleted As GetIISLogFilePathCompletedEventHandler
        
        '''<remarks/>
        Public Event GetIISLogFormatCompleted As GetIISLogFormatCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/HelloWorld", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HelloWorld() As String
            ' Invoke sends the request synchronously and throws on a SOAP fault or transport
            ' error; the empty argument array matches an operation with no parameters.
            Dim results() As Object = Me.Invoke("HelloWorld", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub HelloWorldAsync()
            ' Starts the call with no userState, so handlers receive Nothing as e.UserState.
            Me.HelloWorldAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub HelloWorldAsync(ByVal userState As Object)
            ' The callback is created once and cached; InvokeAsync calls it when the request
            ' finishes, on the synchronization context captured when the call started.
            If (Me.HelloWorldOperationCompleted Is Nothing) Then
                Me.HelloWorldOperationCompleted = AddressOf Me.OnHelloWorldOperationCompleted
            End If
            ' userState travels to the completed event and is the key that CancelOperation uses to
            ' cancel this call.
            Me.InvokeAsync("HelloWorld", New Object(-1) {}, Me.HelloWorldOperationCompleted, userState)
        End Sub
        
        Private Sub OnHelloWorldOperationCompleted(ByVal arg As Object)
            ' HelloWorldCompletedEvent is the event's hidden backing delegate; with no handler
            ' attached, the result is dropped and no args object is built.
            If (Not (Me.HelloWorldCompletedEvent) Is Nothing) Then
                ' arg is the InvokeCompletedEventArgs produced by InvokeAsync; its Results, Error,
                ' Cancelled and UserState are passed into the typed args.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HelloWorldCompleted(Me, New HelloWorldCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetIISLogType", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIISLogType(ByVal pStrIISLogFilePath As String) As String
            ' The log path is sent as the single request parameter, and element 0 of the response
            ' is the type string.
            Dim results() As Object = Me.Invoke("GetIISLogType", New Object() {pStrIISLogFilePath})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetIISLogTypeAsync(ByVal pStrIISLogFilePath As String)
            Me.GetIISLogTypeAsync(pStrIISLogFilePath, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetIISLogTypeAsync(ByVal pStrIISLogFilePath As String, ByVal userState As Object)
            ' Same lazy callback caching as HelloWorldAsync.
            If (Me.GetIISLogTypeOperationCompleted Is Nothing) Then
                Me.GetIISLogTypeOperationCompleted = AddressOf Me.OnGetIISLogTypeOperationCompleted
            End If
            Me.InvokeAsync("GetIISLogType", New Object() {pStrIISLogFilePath}, Me.GetIISLogTypeOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIISLogTypeOperationCompleted(ByVal arg As Object)
            ' Skips building args when no handler is attached.
            If (Not (Me.GetIISLogTypeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIISLogTypeCompleted(Me, New GetIISLogTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetIISLogFilePath", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIISLogFilePath(ByVal pStrApplicationName As String) As String
            ' The application name is the single request parameter, and element 0 of the response
            ' is the log path.
            Dim results() As Object = Me.Invoke("GetIISLogFilePath", New Object() {pStrApplicationName})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetIISLogFilePathAsync(ByVal pStrApplicationName As String)
            Me.GetIISLogFilePathAsync(pStrApplicationName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetIISLogFilePathAsync(ByVal pStrApplicationName As String, ByVal userState As Object)
            ' Same lazy callback caching as the other Async methods.
            If (Me.GetIISLogFilePathOperationCompleted Is Nothing) Then
                Me.GetIISLogFilePathOperationCompleted = AddressOf Me.OnGetIISLogFilePathOperationCompleted
            End If
            Me.InvokeAsync("GetIISLogFilePath", New Object() {pStrApplicationName}, Me.GetIISLogFilePathOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIISLogFilePathOperationCompleted(ByVal arg As Object)
            ' Skips building args when no handler is attached.
            If (Not (Me.GetIISLogFilePathCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIISLogFilePathCompleted(Me, New GetIISLogFilePathCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://schemas.microsoft.com/sharepoint/soap/GetIISLogFormat", RequestNamespace:="http://schemas.microsoft.com/sharepoint/soap/", ResponseNamespace:="http://schemas.microsoft.com/sharepoint/soap/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetIISLogFormat(ByVal pStrIISLogFilePath As String) As String
            ' The log path is the single request parameter, and element 0 of the response is the
            ' format string.
            Dim results() As Object = Me.Invoke("GetIISLogFormat", New Object() {pStrIISLogFilePath})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetIISLogFormatAsync(ByVal pStrIISLogFilePath As String)
            Me.GetIISLogFormatAsync(pStrIISLogFilePath, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetIISLogFormatAsync(ByVal pStrIISLogFilePath As String, ByVal userState As Object)
            ' Same lazy callback caching as the other Async methods.
            If (Me.GetIISLogFormatOperationCompleted Is Nothing) Then
                Me.GetIISLogFormatOperationCompleted = AddressOf Me.OnGetIISLogFormatOperationCompleted
            End If
            Me.InvokeAsync("GetIISLogFormat", New Object() {pStrIISLogFilePath}, Me.GetIISLogFormatOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetIISLogFormatOperationCompleted(ByVal arg As Object)
            ' Skips building args when no handler is attached.
            If (Not (Me.GetIISLogFormatCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetIISLogFormatCompleted(Me, New GetIISLogFormatCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Sub CancelOperation(ByVal userState As Object)
            ' Cancels the pending Async call that was started with the same userState; its
            ' completed event then reports Cancelled, and reading Result throws.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing returns False without any parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws UriFormatException for a relative or malformed URL, so
            ' such a value raises an error here instead of returning False.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class HelloWorldCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Response array taken from InvokeCompletedEventArgs; Result reads element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed (the error wrapped in a TargetInvocationException) or
                ' was cancelled (InvalidOperationException), so a value is returned only for a
                ' completed call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetIISLogTypeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Response array; Result reads element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws for a failed or cancelled call before reading the result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetIISLogFilePathCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Response array; Result reads element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws for a failed or cancelled call before reading the result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetIISLogFormatCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Response array; Result reads element 0.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws for a failed or cancelled call before reading the result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub HelloWorldCompletedEventHandler(ByVal sender As Object, ByVal e As HelloWorldCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub GetIISLogFormatCompletedEventHandler(ByVal sender As Object, ByVal e As GetIISLogFormatCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub GetIISLogFilePathCompletedEventHandler(ByVal sender As Object, ByVal e As GetIISLogFilePathCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub GetIISLogTypeCompletedEventHandler(ByVal sender As Object, ByVal e As GetIISLogTypeCompletedEventArgs)
    
End Namespace
