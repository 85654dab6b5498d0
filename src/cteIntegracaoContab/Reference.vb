' Provides a SOAP 1.2 client proxy for one remote operation that sends an XmlNode and receives an
' XmlNode. Unlike a bare call, the request and response are wrapped in an element named after the
' operation. The blocking call is cteIntegracaoContab; cteIntegracaoContabAsync runs it in the
' background and reports through the cteIntegracaoContabCompleted event with a
' cteIntegracaoContabCompletedEventArgs. The endpoint is read from application settings. The
' shadowed Url and UseDefaultCredentials properties share a flag that withdraws automatically
' enabled default credentials when the endpoint moves off localhost.
Namespace cteIntegracaoContab
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CTeIntegracaoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/cte/wsdl/CTeIntegracao")>  _
    Public Class CTeIntegracao
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Delegate given to InvokeAsync; it is created on the first async call and kept for the
        ''' following ones.
        ''' </summary>
        Private cteIntegracaoContabOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Tells the Url setter whether credentials came from a caller (True) or were switched on
        ''' automatically for a local endpoint (False).
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Sets SOAP 1.2 before any call so requests use that envelope format.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            Me.Url = Global.CentralNFe.Net.My.MySettings.Default.CentralNFe_Net_cteIntegracaoContab_CTeIntegracao
            ' Local endpoints get default credentials automatically. The flag is cleared after the
            ' shadowed setter sets it, so the choice stays revocable; otherwise the flag is True
            ' and credentials are never adjusted by Url.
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
                ' Compares the current address with the incoming one before storing it. Going from
                ' localhost port 8443 to a remote host turns automatic credentials off, but not
                ' when a caller assigned UseDefaultCredentials earlier.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Uses the base setter so the flag keeps its False value.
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
                ' Marks credentials as caller-chosen, which blocks the Url setter from altering
                ' them.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event cteIntegracaoContabCompleted As cteIntegracaoContabCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/cte/wsdl/CTeIntegracao/cteIntegracaoContab", RequestNamespace:="http://www.portalfiscal.inf.br/cte/wsdl/CTeIntegracao", ResponseNamespace:="http://www.portalfiscal.inf.br/cte/wsdl/CTeIntegracao", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function cteIntegracaoContab(ByVal xml As System.Xml.XmlNode) As System.Xml.XmlNode
            ' With wrapped style, the xml argument becomes a child element named xml inside the
            ' operation element. The first returned part, unwrapped from the response element, is
            ' the result node.
            Dim results() As Object = Me.Invoke("cteIntegracaoContab", New Object() {xml})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub cteIntegracaoContabAsync(ByVal xml As System.Xml.XmlNode)
            ' No userState is attached, so the call cannot be told apart from other untagged calls
            ' in the completed event or in CancelAsync.
            Me.cteIntegracaoContabAsync(xml, Nothing)
        End Sub
        
        Public Overloads Sub cteIntegracaoContabAsync(ByVal xml As System.Xml.XmlNode, ByVal userState As Object)
            ' Built once so all async calls share the same callback.
            If (Me.cteIntegracaoContabOperationCompleted Is Nothing) Then
                Me.cteIntegracaoContabOperationCompleted = AddressOf Me.OncteIntegracaoContabOperationCompleted
            End If
            Me.InvokeAsync("cteIntegracaoContab", New Object() {xml}, Me.cteIntegracaoContabOperationCompleted, userState)
        End Sub
        
        Private Sub OncteIntegracaoContabOperationCompleted(ByVal arg As Object)
            ' Skips raising when nothing is subscribed, which also discards any error from the
            ' call.
            If (Not (Me.cteIntegracaoContabCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cteIntegracaoContabCompleted(Me, New cteIntegracaoContabCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards cancellation of the async call tagged with this userState to the base
            ' class.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Null or empty means not local and avoids parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Parsing a relative or invalid address throws UriFormatException to the caller of Url
            ' or the constructor.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' True only for host localhost, compared ignoring case, with port at least 1024; port
            ' 80 or a numeric loopback address gives False.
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
    Public Class cteIntegracaoContabCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Invocation results; only index 0 is used.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws when the call ended in error or cancellation, so Result is readable only
                ' after a successful completion.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace
