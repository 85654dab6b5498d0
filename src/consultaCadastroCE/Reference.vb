' Sends an XML node as a SOAP 1.2 message to a remote endpoint and returns the node from the
' reply, synchronously or via an event. The constructor fixes the protocol version and reads the
' address from application settings. It then decides whether to send default credentials, enabling
' them only for a localhost address on port 1024 or above. A private flag lets the Url setter undo
' that automatic choice when the address becomes remote, but not when the caller set the
' credentials.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace consultaCadastroCE
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CadConsultaCadastroSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4")>  _
    Public Class CadConsultaCadastro4
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private consultaCadastroOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Starts as False until the constructor settles it; only the Url setter reads it.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Set before any request, so every call of this instance uses SOAP 1.2 envelopes and
            ' content type, matching the binding named above.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            Me.Url = My.MySettings.Default.CentralDranolix_Net_consultaCadastroCE_CadConsultaCadastro4
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Without this reset the flag would stay true from the setter call above and the
                ' Url setter could never drop the credentials.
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
                ' Moving from localhost port 8080 to a remote host turns credentials off when the
                ' constructor enabled them, yet keeps them if the caller had set them.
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
                ' The flag is never cleared again after this, so the caller's choice lasts for the
                ' life of the instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event consultaCadastroCompleted As consultaCadastroCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4/consultaCadastro", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function consultaCadastro(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4")> System.Xml.XmlNode
            ' Invoke serializes nfeDadosMsg as the body element, sends it and deserializes the
            ' reply; element 0 is the response node.
            Dim results() As Object = Me.Invoke("consultaCadastro", New Object() {nfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub consultaCadastroAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            Me.consultaCadastroAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub consultaCadastroAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' Lazy creation keeps one delegate per instance, shared by all asynchronous calls.
            If (Me.consultaCadastroOperationCompleted Is Nothing) Then
                Me.consultaCadastroOperationCompleted = AddressOf Me.OnconsultaCadastroOperationCompleted
            End If
            Me.InvokeAsync("consultaCadastro", New Object() {nfeDadosMsg}, Me.consultaCadastroOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultaCadastroOperationCompleted(ByVal arg As Object)
            ' When nobody has subscribed, the completion is ignored.
            If (Not (Me.consultaCadastroCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultaCadastroCompleted(Me, New consultaCadastroCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Targets the outstanding call whose userState is this same object.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal serviceUrl As String) As Boolean
            If ((serviceUrl Is Nothing)  _
                        OrElse (serviceUrl Is String.Empty)) Then
                Return false
            End If
            ' A value that is not an absolute URI makes this throw, so a bad address fails here
            ' rather than at call time.
            Dim wsUri As System.Uri = New System.Uri(serviceUrl)
            ' Port 1024 counts as local, port 1023 does not; a different host always gives false.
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
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws when Error is set or the call was cancelled, before the result array is
                ' touched.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
