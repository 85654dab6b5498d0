' Client for three SOAP operations (nfeIntegracaoContab, nfeIntegracaoSEAPA and
' nfeIntegracaoOrgao), each taking an XmlNode and returning the XmlNode from the reply. Every
' operation has a blocking form built on Invoke and an async form built on InvokeAsync. Each async
' operation has its own lazily created callback and its own completion event, so results from one
' operation never raise another's event. The endpoint comes from application settings. The
' shadowed Url and UseDefaultCredentials properties switch off default credentials chosen
' automatically for a localhost endpoint once the URL points elsewhere, unless the caller set
' them.
Option Strict On
Option Explicit On


Namespace nfeIntegracaoContab
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeIntegracaoSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeIntegracao")>  _
    Public Class NFeIntegracao
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of the three callback fields is filled on the first async call to its own operation
        ''' and then reused.
        ''' </summary>
        Private nfeIntegracaoContabOperationCompleted As System.Threading.SendOrPostCallback
        
        Private nfeIntegracaoSEAPAOperationCompleted As System.Threading.SendOrPostCallback
        
        Private nfeIntegracaoOrgaoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False means the current credential setting was picked automatically and may be undone by
        ''' the Url setter; any assignment through UseDefaultCredentials makes it true.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Since the base URL is still unset, the shadowed setter sees no local old URL and
            ' leaves credentials as they are.
            Me.Url = My.MySettings.Default.CentralDranolix_Net_nfeIntegracaoContab_NFeIntegracao
            ' The flag must be cleared after the assignment below, because the shadowed
            ' UseDefaultCredentials setter marks it true.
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
                ' All three conditions must hold. Example: old URL on localhost port 9000, flag
                ' false, new URL on a remote host, so default credentials are switched off. Moving
                ' between two localhost URLs, or from a remote URL, keeps the current setting.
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
                ' Records that the caller decided, so later Url changes keep this value.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each event is raised only by its own operation's completion method below.
        ''' </summary>
        Public Event nfeIntegracaoContabCompleted As nfeIntegracaoContabCompletedEventHandler
        
        Public Event nfeIntegracaoSEAPACompleted As nfeIntegracaoSEAPACompletedEventHandler
        
        Public Event nfeIntegracaoOrgaoCompleted As nfeIntegracaoOrgaoCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeIntegracao/nfeIntegracaoContab", RequestNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeIntegracao", ResponseNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeIntegracao", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function nfeIntegracaoContab(ByVal nfeDadosMsgDownload As System.Xml.XmlNode) As System.Xml.XmlNode
            ' The node is wrapped in an element named after the operation. Invoke blocks and
            ' returns the reply parts, and element 0 is the returned node. Faults and transport
            ' errors are thrown from Invoke.
            Dim results() As Object = Me.Invoke("nfeIntegracaoContab", New Object() {nfeDadosMsgDownload})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeIntegracaoContabAsync(ByVal nfeDadosMsgDownload As System.Xml.XmlNode)
            Me.nfeIntegracaoContabAsync(nfeDadosMsgDownload, Nothing)
        End Sub
        
        Public Overloads Sub nfeIntegracaoContabAsync(ByVal nfeDadosMsgDownload As System.Xml.XmlNode, ByVal userState As Object)
            ' The delegate is created once per instance and reused for every later
            ' nfeIntegracaoContab async call.
            If (Me.nfeIntegracaoContabOperationCompleted Is Nothing) Then
                Me.nfeIntegracaoContabOperationCompleted = AddressOf Me.OnnfeIntegracaoContabOperationCompleted
            End If
            ' The call returns immediately. userState travels to the event args and is the key
            ' CancelAsync uses to cancel this call.
            Me.InvokeAsync("nfeIntegracaoContab", New Object() {nfeDadosMsgDownload}, Me.nfeIntegracaoContabOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeIntegracaoContabOperationCompleted(ByVal arg As Object)
            ' Reads the hidden delegate field behind the event; if no handler is attached, the
            ' completion data is dropped.
            If (Not (Me.nfeIntegracaoContabCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeIntegracaoContabCompleted(Me, New nfeIntegracaoContabCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeIntegracao/nfeIntegracaoSEAPA", RequestNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeIntegracao", ResponseNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeIntegracao", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function nfeIntegracaoSEAPA(ByVal nfeDadosMsgDownload As System.Xml.XmlNode) As System.Xml.XmlNode
            ' Same wrapped request shape as nfeIntegracaoContab, under a different SOAP action.
            ' Element 0 of the reply is the returned node.
            Dim results() As Object = Me.Invoke("nfeIntegracaoSEAPA", New Object() {nfeDadosMsgDownload})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeIntegracaoSEAPAAsync(ByVal nfeDadosMsgDownload As System.Xml.XmlNode)
            Me.nfeIntegracaoSEAPAAsync(nfeDadosMsgDownload, Nothing)
        End Sub
        
        Public Overloads Sub nfeIntegracaoSEAPAAsync(ByVal nfeDadosMsgDownload As System.Xml.XmlNode, ByVal userState As Object)
            ' Lazily creates this operation's own callback, separate from the other two
            ' operations.
            If (Me.nfeIntegracaoSEAPAOperationCompleted Is Nothing) Then
                Me.nfeIntegracaoSEAPAOperationCompleted = AddressOf Me.OnnfeIntegracaoSEAPAOperationCompleted
            End If
            Me.InvokeAsync("nfeIntegracaoSEAPA", New Object() {nfeDadosMsgDownload}, Me.nfeIntegracaoSEAPAOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeIntegracaoSEAPAOperationCompleted(ByVal arg As Object)
            ' Raised only when a handler is attached. The args type comes from this operation's
            ' own event args class.
            If (Not (Me.nfeIntegracaoSEAPACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeIntegracaoSEAPACompleted(Me, New nfeIntegracaoSEAPACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeIntegracao/nfeIntegracaoOrgao", RequestNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeIntegracao", ResponseNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeIntegracao", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function nfeIntegracaoOrgao(ByVal nfeDadosMsgDownload As System.Xml.XmlNode) As System.Xml.XmlNode
            ' Blocking call; element 0 of the reply array is cast to XmlNode and returned.
            Dim results() As Object = Me.Invoke("nfeIntegracaoOrgao", New Object() {nfeDadosMsgDownload})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeIntegracaoOrgaoAsync(ByVal nfeDadosMsgDownload As System.Xml.XmlNode)
            Me.nfeIntegracaoOrgaoAsync(nfeDadosMsgDownload, Nothing)
        End Sub
        
        Public Overloads Sub nfeIntegracaoOrgaoAsync(ByVal nfeDadosMsgDownload As System.Xml.XmlNode, ByVal userState As Object)
            ' This operation's callback is built on first use and then reused.
            If (Me.nfeIntegracaoOrgaoOperationCompleted Is Nothing) Then
                Me.nfeIntegracaoOrgaoOperationCompleted = AddressOf Me.OnnfeIntegracaoOrgaoOperationCompleted
            End If
            Me.InvokeAsync("nfeIntegracaoOrgao", New Object() {nfeDadosMsgDownload}, Me.nfeIntegracaoOrgaoOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeIntegracaoOrgaoOperationCompleted(ByVal arg As Object)
            ' Without subscribers the completion is ignored; otherwise the base completion data is
            ' passed on.
            If (Not (Me.nfeIntegracaoOrgaoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeIntegracaoOrgaoCompleted(Me, New nfeIntegracaoOrgaoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancellation is keyed by the userState given to the async call, whichever operation
        ''' started it.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns true only for host localhost in any case on port 1024 or higher. For example,
        ''' localhost on port 5000 gives true and localhost on port 80 gives false. Null or empty
        ''' input gives false, and a string that is not an absolute URI makes the Uri constructor
        ''' throw.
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
    
    ''' <summary>
    ''' Completion data for nfeIntegracaoContab async calls; it keeps the raw reply array until
    ''' Result is read.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeIntegracaoContabCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed (wrapping the error in a TargetInvocationException) or
                ' was cancelled, so results(0) is read only after a successful reply.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
