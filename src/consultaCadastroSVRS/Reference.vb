' Exposes a single remote SOAP operation as a client proxy that takes a request XmlNode and
' returns the response XmlNode. No SoapVersion is set, so the base class default protocol version
' applies. Calls go through consultaCadastro synchronously or consultaCadastroAsync in the
' background, and background completion is raised as consultaCadastroCompleted with a
' consultaCadastroCompletedEventArgs. The endpoint is read from application settings at
' construction. The Url and UseDefaultCredentials overrides share a flag that decides whether
' automatically enabled default credentials are withdrawn when the endpoint leaves localhost.
Namespace consultaCadastroSVRS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CadConsultaCadastro4Soap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4")>  _
    Public Class CadConsultaCadastro4
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback passed to InvokeAsync, created once and reused by every later async call on
        ''' this instance.
        ''' </summary>
        Private consultaCadastroOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were enabled automatically for a local endpoint;
        ''' any caller assignment or a non-local starting endpoint makes it True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.Url = Global.CentralNFe.Net.My.MySettings.Default.CentralDranolix_Net_consultaCadastroSVRS_CadConsultaCadastro4
            ' The shadowed UseDefaultCredentials setter sets the flag True, so it is put back to
            ' False here to mark the choice as automatic. A non-local endpoint sets it True, which
            ' leaves later Url changes free of credential side effects.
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
                ' The check uses the current address before replacing it. For example, switching
                ' from localhost port 5000 to any remote host turns credentials off when no caller
                ' set them, while switching between two local addresses leaves them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Goes to the base setter so the flag is not flipped to True.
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
                ' After this, Url changes never touch credentials again.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event consultaCadastroCompleted As consultaCadastroCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4/consultaCadastro", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function consultaCadastro(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4", IsNullable:=true)> System.Xml.XmlNode
            ' The single argument is serialized as the bare body element. The first returned part
            ' is the response node, which can be Nothing because the response element is declared
            ' nullable.
            Dim results() As Object = Me.Invoke("consultaCadastro", New Object() {nfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub consultaCadastroAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            ' Starts the call with no userState, so it can only be cancelled by passing Nothing to
            ' CancelAsync.
            Me.consultaCadastroAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub consultaCadastroAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' Lazy creation keeps one delegate for all async calls.
            If (Me.consultaCadastroOperationCompleted Is Nothing) Then
                Me.consultaCadastroOperationCompleted = AddressOf Me.OnconsultaCadastroOperationCompleted
            End If
            Me.InvokeAsync("consultaCadastro", New Object() {nfeDadosMsg}, Me.consultaCadastroOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultaCadastroOperationCompleted(ByVal arg As Object)
            ' Nothing is raised when no handler is attached, so the outcome and any error of the
            ' call are discarded.
            If (Not (Me.consultaCadastroCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultaCadastroCompleted(Me, New consultaCadastroCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards cancellation of the async call tagged with this userState to the base
            ' class.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Null or empty input yields False before any parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Throws UriFormatException for a relative or malformed address, which then propagates
            ' to the constructor or Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Local means host name localhost in any case plus a port of 1024 or more; localhost
            ' on the default port 80 or 443 is not local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class consultaCadastroCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the invocation results; element 0 is the response node.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Rethrows a recorded failure wrapped as inner exception, or throws when the call
                ' was cancelled, before element 0 is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace
