Option Strict On
Option Explicit On


Namespace PosWs
    
    ''' <summary>
    ''' Service1 is a SOAP client proxy: each operation has a blocking method that calls Invoke, and
    ''' an Async pair that starts the call with InvokeAsync and later raises the matching Completed
    ''' event. Every response comes back as an Object array whose first element is cast to the
    ''' declared return type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4927"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Service1Soap", [Namespace]:="http://posservice.example/")>  _
    Public Class Service1
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callbacks are created on the first Async call of each operation and reused
        ''' for later calls.
        ''' </summary>
        Private HelloWorldOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private execSQLCmdOperationCompleted As System.Threading.SendOrPostCallback
        
        Private execSPOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is False only while the constructor itself has turned on default credentials for a
        ''' localhost endpoint. Once it is True, the Url setter leaves the credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The endpoint comes from application settings. The assignment goes through the
            ' shadowed Url property below.
            Me.Url = My.MySettings.Default.PosCom_PosWs_Service1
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
                ' Default credentials are turned off only when all three hold: the current
                ' endpoint is local, the credentials were set automatically, and the new endpoint
                ' is not local. Moving from localhost to a remote server therefore does not carry
                ' the automatic credentials over.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, even False, counts as an explicit choice. After it, changing Url no
        ''' longer touches the credentials.
        ''' </summary>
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
        Public Event HelloWorldCompleted As HelloWorldCompletedEventHandler
        
        '''<remarks/>
        Public Event getDataCompleted As getDataCompletedEventHandler
        
        '''<remarks/>
        Public Event execSQLCmdCompleted As execSQLCmdCompletedEventHandler
        
        '''<remarks/>
        Public Event execSPCompleted As execSPCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://posservice.example/HelloWorld", RequestNamespace:="http://posservice.example/", ResponseNamespace:="http://posservice.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HelloWorld() As String
            ' The zero-length array New Object(-1) {} sends the request with no parameters.
            Dim results() As Object = Me.Invoke("HelloWorld", New Object(-1) {})
            ' Invoke returns the response values in order, and element 0 holds the operation's
            ' return value.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub HelloWorldAsync()
            Me.HelloWorldAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub HelloWorldAsync(ByVal userState As Object)
            ' The delegate is built once and then reused by every later HelloWorldAsync call on
            ' this instance.
            If (Me.HelloWorldOperationCompleted Is Nothing) Then
                Me.HelloWorldOperationCompleted = AddressOf Me.OnHelloWorldOperationCompleted
            End If
            ' The call returns at once. The userState value identifies this call in the Completed
            ' event and in CancelAsync.
            Me.InvokeAsync("HelloWorld", New Object(-1) {}, Me.HelloWorldOperationCompleted, userState)
        End Sub
        
        Private Sub OnHelloWorldOperationCompleted(ByVal arg As Object)
            ' HelloWorldCompletedEvent is the backing field VB creates for the event. When no
            ' handler is attached, the result is discarded.
            If (Not (Me.HelloWorldCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The untyped completion data is repackaged into the typed args, so handlers read
                ' the reply through Result.
                RaiseEvent HelloWorldCompleted(Me, New HelloWorldCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://posservice.example/getData", RequestNamespace:="http://posservice.example/", ResponseNamespace:="http://posservice.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getData(ByVal strCmd As String) As System.Data.DataTable
            ' strCmd is sent as the single request element, and the reply is deserialized as a
            ' DataTable.
            Dim results() As Object = Me.Invoke("getData", New Object() {strCmd})
            Return CType(results(0),System.Data.DataTable)
        End Function
        
        '''<remarks/>
        Public Overloads Sub getDataAsync(ByVal strCmd As String)
            Me.getDataAsync(strCmd, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub getDataAsync(ByVal strCmd As String, ByVal userState As Object)
            If (Me.getDataOperationCompleted Is Nothing) Then
                Me.getDataOperationCompleted = AddressOf Me.OngetDataOperationCompleted
            End If
            ' The callback reaches OngetDataOperationCompleted, which raises getDataCompleted only
            ' if a handler is attached.
            Me.InvokeAsync("getData", New Object() {strCmd}, Me.getDataOperationCompleted, userState)
        End Sub
        
        Private Sub OngetDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.getDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getDataCompleted(Me, New getDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://posservice.example/execSQLCmd", RequestNamespace:="http://posservice.example/", ResponseNamespace:="http://posservice.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function execSQLCmd(ByVal strCmd As String) As Integer
            Dim results() As Object = Me.Invoke("execSQLCmd", New Object() {strCmd})
            ' The service's integer reply is unboxed from element 0.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub execSQLCmdAsync(ByVal strCmd As String)
            Me.execSQLCmdAsync(strCmd, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub execSQLCmdAsync(ByVal strCmd As String, ByVal userState As Object)
            If (Me.execSQLCmdOperationCompleted Is Nothing) Then
                Me.execSQLCmdOperationCompleted = AddressOf Me.OnexecSQLCmdOperationCompleted
            End If
            ' Works like getDataAsync: the same lazily created callback pattern, and userState
            ' passes through to the event.
            Me.InvokeAsync("execSQLCmd", New Object() {strCmd}, Me.execSQLCmdOperationCompleted, userState)
        End Sub
        
        Private Sub OnexecSQLCmdOperationCompleted(ByVal arg As Object)
            If (Not (Me.execSQLCmdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent execSQLCmdCompleted(Me, New execSQLCmdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://posservice.example/execSP", RequestNamespace:="http://posservice.example/", ResponseNamespace:="http://posservice.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function execSP(ByVal strSpName As String) As Integer
            Dim results() As Object = Me.Invoke("execSP", New Object() {strSpName})
            ' strSpName is the only argument sent, and the integer reply is returned unchanged.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub execSPAsync(ByVal strSpName As String)
            Me.execSPAsync(strSpName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub execSPAsync(ByVal strSpName As String, ByVal userState As Object)
            If (Me.execSPOperationCompleted Is Nothing) Then
                Me.execSPOperationCompleted = AddressOf Me.OnexecSPOperationCompleted
            End If
            Me.InvokeAsync("execSP", New Object() {strSpName}, Me.execSPOperationCompleted, userState)
        End Sub
        
        Private Sub OnexecSPOperationCompleted(ByVal arg As Object)
            If (Not (Me.execSPCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent execSPCompleted(Me, New execSPCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' This cancels the pending asynchronous call that was started with the same userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws for a relative or malformed string, so a bad URL fails
            ' here.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4927"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class HelloWorldCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This holds the raw response values, and they are read only through Result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Being Friend, instances can only be created inside this assembly, by the proxy's
        ''' completion handler.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' This throws if the call failed or was cancelled, so a value is returned only
                ' after the call succeeded.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
End Namespace
