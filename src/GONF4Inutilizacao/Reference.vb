' Wraps one remote SOAP 1.2 operation as a client proxy. The caller's XmlNode is sent as the bare
' body element, and the response body element comes back as an XmlNode. The call can block through
' nfeInutilizacaoNF or run in the background through nfeInutilizacaoNFAsync, whose completion
' becomes the nfeInutilizacaoNFCompleted event carrying a nfeInutilizacaoNFCompletedEventArgs. The
' endpoint is read from application settings. The shadowed Url and UseDefaultCredentials
' properties share one flag, so default credentials are switched on only for a localhost endpoint
' and dropped again on leaving it, unless a caller chose them.
Namespace GONF4Inutilizacao
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeInutilizacao4ServiceBinding", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")>  _
    Public Class NFeInutilizacao4
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback handed to InvokeAsync; it is built on the first async call and
        ''' reused after that.
        ''' </summary>
        Private nfeInutilizacaoNFOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller has assigned UseDefaultCredentials, or when the endpoint was not
        ''' local at construction; only while it is False may the Url setter switch default
        ''' credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            Me.Url = Global.CentralNFe.Net.My.MySettings.Default.CentralNFe_Net_GONF4Inutilizacao_NFeInutilizacao4
            ' For a local endpoint, default credentials are turned on. The shadowed setter marks
            ' that as explicit, so the flag is reset right after to record it as automatic. Any
            ' other endpoint sets the flag True, so later Url changes never alter the credentials.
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
                ' MyBase.Url is read before the new value is stored, so old and new endpoints are
                ' compared. Moving from localhost port 8080 to a remote host, with credentials
                ' never set by a caller, clears them; leaving localhost on port 80 changes
                ' nothing, since that never counted as local.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays False.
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
                ' Any outside assignment, even of the current value, stops the Url setter from
                ' changing credentials afterwards.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event nfeInutilizacaoNFCompleted As nfeInutilizacaoNFCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4/nfeInutilizacaoNF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeInutilizacaoNF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")> System.Xml.XmlNode
            ' The node is the only argument. Invoke returns the deserialized response parts, and
            ' the first one is the result node. SOAP faults and transport errors surface as
            ' exceptions here.
            Dim results() As Object = Me.Invoke("nfeInutilizacaoNF", New Object() {nfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeInutilizacaoNFAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            Me.nfeInutilizacaoNFAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeInutilizacaoNFAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' Created lazily so every async call shares one delegate.
            If (Me.nfeInutilizacaoNFOperationCompleted Is Nothing) Then
                Me.nfeInutilizacaoNFOperationCompleted = AddressOf Me.OnnfeInutilizacaoNFOperationCompleted
            End If
            ' Returns at once; userState tags this call for CancelAsync and comes back in the
            ' completed event args.
            Me.InvokeAsync("nfeInutilizacaoNF", New Object() {nfeDadosMsg}, Me.nfeInutilizacaoNFOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeInutilizacaoNFOperationCompleted(ByVal arg As Object)
            ' Tests the event's implicit backing field, so with no subscribers the outcome,
            ' including any error, is dropped unseen.
            If (Not (Me.nfeInutilizacaoNFCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeInutilizacaoNFCompleted(Me, New nfeInutilizacaoNFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending async call that was started with the same userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Null or empty counts as not local and avoids constructing a Uri.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed address makes the Uri constructor throw, so the constructor
            ' and Url setter can fail with UriFormatException.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Only the host name localhost, in any letter case, with port 1024 or above qualifies:
            ' LOCALHOST on port 8080 is local, while localhost on port 80 or a numeric loopback
            ' address is not.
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
    Public Class nfeInutilizacaoNFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw results of the completed invocation; only the first element is read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws instead of returning when the call failed or was cancelled, with the
                ' failure as inner exception, so handlers should test Error and Cancelled before
                ' reading Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace
