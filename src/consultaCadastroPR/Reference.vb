' Posts an XML request node to the consultaCadastro operation of a SOAP 1.2 endpoint and returns
' the XML reply node, either by a blocking call or asynchronously through the
' consultaCadastroCompleted event. The URL is loaded from application settings in the constructor.
' A private flag records whether default credentials were enabled automatically for a localhost
' URL or set by the caller, and the shadowed Url setter reverts only the automatic case.
Option Strict On
Option Explicit On


Namespace consultaCadastroPR
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CadConsultaCadastro4Soap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4")>  _
    Public Class CadConsultaCadastro4
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private consultaCadastroOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Stays False only after the constructor's automatic localhost choice; every caller write
        ''' to UseDefaultCredentials sets it True, and Url changes then leave credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' The settings value passes through the shadowed Url setter, so its credential check
            ' also runs on this first assignment.
            Me.Url = Global.CentralNFe.Net.My.MySettings.Default.CentralDranolix_Net_consultaCadastroPR_CadConsultaCadastro4
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Undoes the True that the property setter just stored, marking this choice as
                ' automatic.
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
                ' Compares the current base URL with the new value before overwriting it. Example:
                ' moving from localhost:8080 to a remote host disables automatic default
                ' credentials.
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
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event consultaCadastroCompleted As consultaCadastroCompletedEventHandler
        
        ''' <summary>
        ''' Bare literal style: nfeDadosMsg is itself the body element in the service namespace,
        ''' with no operation wrapper, and the reply is read from the nfeResultMsg element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4/consultaCadastro", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function consultaCadastro(<System.Xml.Serialization.XmlElementAttribute(Namespace:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", Namespace:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4")> System.Xml.XmlNode
            ' Blocks for the round trip; a SOAP fault is raised as an exception.
            Dim results() As Object = Me.Invoke("consultaCadastro", New Object() {nfeDadosMsg})
            ' The sole output value is at index 0 of the results array.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub consultaCadastroAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            Me.consultaCadastroAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub consultaCadastroAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' Built lazily, once, and shared by all asynchronous calls on this instance.
            If (Me.consultaCadastroOperationCompleted Is Nothing) Then
                Me.consultaCadastroOperationCompleted = AddressOf Me.OnconsultaCadastroOperationCompleted
            End If
            ' Returns immediately; the framework later calls OnconsultaCadastroOperationCompleted,
            ' and userState is handed back and used by CancelAsync.
            Me.InvokeAsync("consultaCadastro", New Object() {nfeDadosMsg}, Me.consultaCadastroOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultaCadastroOperationCompleted(ByVal arg As Object)
            ' Nothing is raised, and errors are lost, when no handler is attached.
            If (Not (Me.consultaCadastroCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultaCadastroCompleted(Me, New consultaCadastroCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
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
            ' New Uri throws for relative or malformed text, and the error escapes the constructor
            ' or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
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
                ' Throws instead of returning: a failed call rethrows its error wrapped in
                ' TargetInvocationException, and a cancelled call gives InvalidOperationException.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
