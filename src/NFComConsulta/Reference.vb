' Provides four SOAP 1.2 client proxies, one per namespace, each sending a single XML request
' message to one remote operation and returning the response element as an XmlNode. Each proxy
' reads its endpoint from application settings in its constructor and offers a blocking call plus
' an event-based asynchronous pair. The asynchronous completion callback wraps the framework's
' results in a typed event-args class whose Result property rethrows failures. The Url and
' UseDefaultCredentials properties share a private flag. Default credentials are switched on
' automatically for a localhost endpoint on port 1024 or above, and switched off again when Url
' later moves elsewhere, unless the caller set them. The four proxies differ only in operation
' name, namespace, settings key and, for NFComRecepcao, a String rather than XmlNode payload.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFComConsulta
    
    ''' <summary>
    ''' Proxy for the nfcomConsultaNF operation; the binding attribute ties it to the Soap12 binding
    ''' of the service description, while HTTP transport, XML serialization and async bookkeeping
    ''' all come from SoapHttpClientProtocol.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFComConsultaSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComConsulta")>  _
    Public Class NFComConsulta
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegate created on the first async call and reused by every later one, so
        ''' InvokeAsync always receives the same callback instance.
        ''' </summary>
        Private nfcomConsultaNFOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were chosen automatically for a localhost endpoint;
        ''' while False, the Url setter may turn them off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Set before any call so the envelope format and content type match the Soap12
            ' binding.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Goes through the shadowed Url setter; the endpoint comes from application settings,
            ' so changing the setting redirects every new instance.
            Me.Url = Global.CentralNFe.Net.My.MySettings.Default.CentralNFe_Net_NFComConsulta_NFComConsulta
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment passes through the shadowed setter, which marks the flag True;
                ' the next line resets it so a later Url change can still undo this automatic
                ' choice.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a remote endpoint the current credential setting is treated as deliberate,
                ' so later Url changes never alter it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: the constructor turned credentials on for localhost port 8080;
                ' assigning a remote host then turns them off. Writing MyBase directly keeps the
                ' flag False. If the caller had set UseDefaultCredentials, or the new URL is also
                ' localhost on a high port, nothing changes.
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
                ' Any assignment, even of the current value, marks the setting as the caller's, so
                ' the Url setter leaves it alone from then on.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised once per nfcomConsultaNFAsync call from the completion callback below; with no
        ''' handler attached the result is dropped.
        ''' </summary>
        Public Event nfcomConsultaNFCompleted As nfcomConsultaNFCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal with Bare parameters: the nfcomDadosMsg node is written directly as the
        ''' body element in the service namespace with no wrapper, and the nfcomResultMsg element is
        ''' read back from the response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfcom/wsdl/NFComConsulta/nfcomConsultaNF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfcomConsultaNF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComConsulta")> ByVal nfcomDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute("nfcomResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComConsulta", IsNullable:=true)> System.Xml.XmlNode
            ' Blocks until the response arrives; a SOAP fault surfaces as SoapException and
            ' transport failures as WebException, otherwise results(0) holds the deserialized
            ' return element.
            Dim results() As Object = Me.Invoke("nfcomConsultaNF", New Object() {nfcomDadosMsg})
            ' IsNullable on the return element lets a nil response come back as Nothing.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfcomConsultaNFAsync(ByVal nfcomDadosMsg As System.Xml.XmlNode)
            ' Passes Nothing as userState, so overlapping calls through this overload share one
            ' state value; the framework expects a distinct state object for each call that is
            ' pending at the same time.
            Me.nfcomConsultaNFAsync(nfcomDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfcomConsultaNFAsync(ByVal nfcomDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' Lazy creation means the delegate exists only once an async call has been made.
            If (Me.nfcomConsultaNFOperationCompleted Is Nothing) Then
                Me.nfcomConsultaNFOperationCompleted = AddressOf Me.OnnfcomConsultaNFOperationCompleted
            End If
            ' Returns at once; the completion callback is posted through the synchronization
            ' context captured at this call, so in a UI application handlers run on the calling
            ' thread.
            Me.InvokeAsync("nfcomConsultaNF", New Object() {nfcomDadosMsg}, Me.nfcomConsultaNFOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfcomConsultaNFOperationCompleted(ByVal arg As Object)
            ' nfcomConsultaNFCompletedEvent is the backing field VB creates for the event;
            ' checking it skips building event args when nothing is listening.
            If (Not (Me.nfcomConsultaNFCompletedEvent) Is Nothing) Then
                ' Results is the same array Invoke would return; Error and Cancelled report a
                ' failed or cancelled call here instead of throwing.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfcomConsultaNFCompleted(Me, New nfcomConsultaNFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending call started with this userState; its completion event then
            ' reports Cancelled, and reading Result throws.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing yields False without parsing, so the constructor and Url setter can call
            ' this before an endpoint exists.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws UriFormatException for a relative or malformed URL, so
            ' such a value fails in the Url setter before any request is made.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Carries the outcome of one async nfcomConsultaNF call to handlers; Error, Cancelled and
    ''' UserState live in the base class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfcomConsultaNFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Array received from the framework; element 0 is the response node.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws TargetInvocationException wrapping Error if the call failed, or
                ' InvalidOperationException if it was cancelled, so handlers should test Error and
                ' Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' Nothing when the response element was nil.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace

Namespace NFComRecepcaoEvento
    
    ''' <summary>
    ''' Proxy for the nfcomRecepcaoEvento operation, bound to its own Soap12 binding and namespace,
    ''' with the same credential and async rules as NFComConsulta.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFComRecepcaoEventoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComRecepcaoEvento")>  _
    Public Class NFComRecepcaoEvento
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private nfcomRecepcaoEventoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Endpoint comes from its own settings key, so each proxy can point to a different
            ' server.
            Me.Url = Global.CentralNFe.Net.My.MySettings.Default.CentralNFe_Net_NFComRecepcaoEvento_NFComRecepcaoEvento
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Undoes the True set by the shadowed setter on the line above, keeping the
                ' automatic choice reversible.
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
                ' Switches automatic credentials off only when moving from a high-port localhost
                ' URL to any other URL while the flag is False.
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
                ' After this, Url changes no longer affect credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Fired from OnnfcomRecepcaoEventoOperationCompleted once per async request.
        ''' </summary>
        Public Event nfcomRecepcaoEventoCompleted As nfcomRecepcaoEventoCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfcom/wsdl/NFComRecepcaoEvento/nfcomRecepcaoEvento", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfcomRecepcaoEvento(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComRecepcaoEvento")> ByVal nfcomDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute("nfcomResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComRecepcaoEvento", IsNullable:=true)> System.Xml.XmlNode
            ' The message node is sent as the Bare body element; faults and transport errors
            ' propagate as exceptions from Invoke.
            Dim results() As Object = Me.Invoke("nfcomRecepcaoEvento", New Object() {nfcomDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfcomRecepcaoEventoAsync(ByVal nfcomDadosMsg As System.Xml.XmlNode)
            ' Shares the Nothing userState with every other call made through this overload.
            Me.nfcomRecepcaoEventoAsync(nfcomDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfcomRecepcaoEventoAsync(ByVal nfcomDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.nfcomRecepcaoEventoOperationCompleted Is Nothing) Then
                ' Created once and reused for all later async calls on this instance.
                Me.nfcomRecepcaoEventoOperationCompleted = AddressOf Me.OnnfcomRecepcaoEventoOperationCompleted
            End If
            ' Runs in the background; completion is marshalled to the context captured here.
            Me.InvokeAsync("nfcomRecepcaoEvento", New Object() {nfcomDadosMsg}, Me.nfcomRecepcaoEventoOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfcomRecepcaoEventoOperationCompleted(ByVal arg As Object)
            ' Skips building event args when no handler is attached to
            ' nfcomRecepcaoEventoCompleted.
            If (Not (Me.nfcomRecepcaoEventoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfcomRecepcaoEventoCompleted(Me, New nfcomRecepcaoEventoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class; only the call whose userState matches is cancelled.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes this constructor throw.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Ports below 1024, including the HTTP and HTTPS defaults, never count as local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Outcome of one async nfcomRecepcaoEvento call, read through Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfcomRecepcaoEventoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Rethrows the stored error, or throws on cancellation, before results(0) is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace

Namespace NFComRecepcao
    
    ''' <summary>
    ''' Proxy for the nfcomRecepcao operation; unlike its three siblings it takes its payload as a
    ''' String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFComRecepcaoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComRecepcao")>  _
    Public Class NFComRecepcao
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private nfcomRecepcaoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Endpoint is read from the NFComRecepcao settings key during construction.
            Me.Url = Global.CentralNFe.Net.My.MySettings.Default.CentralNFe_Net_NFComRecepcao_NFComRecepcao
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Reset after the shadowed setter marked it True, so a later Url change can still
                ' revoke the automatic choice.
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
                ' Credentials turned on by the constructor for localhost are switched off when Url
                ' points elsewhere, unless the caller set them.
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
                ' Marks credentials as caller-owned from here on.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event nfcomRecepcaoCompleted As nfcomRecepcaoCompletedEventHandler
        
        ''' <summary>
        ''' Because the payload is a String, XmlSerializer writes it as escaped text content of the
        ''' nfcomDadosMsg element rather than as child XML; the reply is still parsed into an
        ''' XmlNode.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfcom/wsdl/NFComRecepcao/nfcomRecepcao", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfcomRecepcao(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComRecepcao")> ByVal nfcomDadosMsg As String) As <System.Xml.Serialization.XmlElementAttribute("nfcomResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComRecepcao", IsNullable:=true)> System.Xml.XmlNode
            ' Blocking call; results(0) is the nfcomResultMsg element or Nothing for a nil reply.
            Dim results() As Object = Me.Invoke("nfcomRecepcao", New Object() {nfcomDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfcomRecepcaoAsync(ByVal nfcomDadosMsg As String)
            ' Uses Nothing as userState, like the other single-argument overloads.
            Me.nfcomRecepcaoAsync(nfcomDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfcomRecepcaoAsync(ByVal nfcomDadosMsg As String, ByVal userState As Object)
            If (Me.nfcomRecepcaoOperationCompleted Is Nothing) Then
                Me.nfcomRecepcaoOperationCompleted = AddressOf Me.OnnfcomRecepcaoOperationCompleted
            End If
            ' The String payload is serialized the same way as in the blocking call.
            Me.InvokeAsync("nfcomRecepcao", New Object() {nfcomDadosMsg}, Me.nfcomRecepcaoOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfcomRecepcaoOperationCompleted(ByVal arg As Object)
            ' Without a handler on nfcomRecepcaoCompleted the completed result is discarded.
            If (Not (Me.nfcomRecepcaoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfcomRecepcaoCompleted(Me, New nfcomRecepcaoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' The host must be the name localhost itself, not a loopback address.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Outcome of one async nfcomRecepcao call; Result gives the response node.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfcomRecepcaoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed or was cancelled, so Error and Cancelled come first.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace

Namespace NFComStatusServico
    
    ''' <summary>
    ''' Proxy for the nfcomStatusServicoNF operation, with the same endpoint, credential and async
    ''' handling as the other three proxies.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFComStatusServicoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComStatusServico")>  _
    Public Class NFComStatusServico
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private nfcomStatusServicoNFOperationCompleted As System.Threading.SendOrPostCallback
        
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Endpoint is taken from the NFComStatusServico settings key.
            Me.Url = Global.CentralNFe.Net.My.MySettings.Default.CentralNFe_Net_NFComStatusServico_NFComStatusServico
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
                ' Same rule as the other proxies: only an automatic localhost choice is reversed,
                ' and only when the new URL is not local.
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
                ' Explicit assignment disables the automatic adjustment in the Url setter.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event nfcomStatusServicoNFCompleted As nfcomStatusServicoNFCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfcom/wsdl/NFComStatusServico/nfcomStatusServicoNF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfcomStatusServicoNF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComStatusServico")> ByVal nfcomDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute("nfcomResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfcom/wsdl/NFComStatusServico", IsNullable:=true)> System.Xml.XmlNode
            ' Sends the request node Bare in the body and returns results(0), the nfcomResultMsg
            ' element.
            Dim results() As Object = Me.Invoke("nfcomStatusServicoNF", New Object() {nfcomDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfcomStatusServicoNFAsync(ByVal nfcomDadosMsg As System.Xml.XmlNode)
            ' Delegates with a Nothing userState.
            Me.nfcomStatusServicoNFAsync(nfcomDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfcomStatusServicoNFAsync(ByVal nfcomDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.nfcomStatusServicoNFOperationCompleted Is Nothing) Then
                Me.nfcomStatusServicoNFOperationCompleted = AddressOf Me.OnnfcomStatusServicoNFOperationCompleted
            End If
            ' Completion arrives through OnnfcomStatusServicoNFOperationCompleted on the captured
            ' context.
            Me.InvokeAsync("nfcomStatusServicoNF", New Object() {nfcomDadosMsg}, Me.nfcomStatusServicoNFOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfcomStatusServicoNFOperationCompleted(ByVal arg As Object)
            ' Event args are built only when nfcomStatusServicoNFCompleted has a handler.
            If (Not (Me.nfcomStatusServicoNFCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfcomStatusServicoNFCompleted(Me, New nfcomStatusServicoNFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancellation is matched by userState against pending calls.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Example: localhost on port 1024 is local, on port 1023 it is not.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Outcome of one async nfcomStatusServicoNF call, exposed through Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfcomStatusServicoNFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                Me.RaiseExceptionIfNecessary
                ' Reached only when the call neither failed nor was cancelled; element 0 may be
                ' Nothing for a nil reply.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
