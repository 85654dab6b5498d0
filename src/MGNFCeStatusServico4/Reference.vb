' SOAP 1.2 client for a service-status query. nfeStatusServicoNF posts caller-built XML nodes in
' nfeDadosMsg and returns the reply's nodes in nfeResultMsg. The async pair starts the same call
' through InvokeAsync, and its callback raises nfeStatusServicoNFCompleted with
' nfeStatusServicoNFCompletedEventArgs, whose Result throws if the call failed or was cancelled.
' The endpoint comes from application settings, and the shadowed Url and UseDefaultCredentials
' share a flag that decides whether moving off localhost should clear default credentials.
Namespace MGNFCeStatusServico4
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeStatusServico4SoapBinding", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4")>  _
    Public Class NFeStatusServico4
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private nfeStatusServicoNFOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were turned on by the constructor for a local
        ''' endpoint; any caller assignment makes it True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Assigning Me.Url runs the shadowed setter below.
            Me.Url = Global.CentralNFe.Net.My.MySettings.Default.CentralNFe_Net_MGNFCeStatusServico4_NFeStatusServico4
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Has to follow the assignment above, whose setter just set the flag to True;
                ' clearing it marks the credentials as automatic.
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
                ' Setting the property by hand, even to the same value, turns off the automatic
                ' clearing in the Url setter.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event nfeStatusServicoNFCompleted As nfeStatusServicoNFCompletedEventHandler
        
        ''' <summary>
        ''' Bare document/literal style: the request element is the body, and the response element
        ''' is the return value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4/nfeStatusServicoNF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeStatusServicoNF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4")> ByVal nfeDadosMsg As nfeDadosMsg) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4")> nfeResultMsg
            ' Waits for the reply; element 0 is the deserialized nfeResultMsg, and faults or
            ' network errors are raised here.
            Dim results() As Object = Me.Invoke("nfeStatusServicoNF", New Object() {nfeDadosMsg})
            Return CType(results(0),nfeResultMsg)
        End Function
        
        Public Overloads Sub nfeStatusServicoNFAsync(ByVal nfeDadosMsg As nfeDadosMsg)
            Me.nfeStatusServicoNFAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeStatusServicoNFAsync(ByVal nfeDadosMsg As nfeDadosMsg, ByVal userState As Object)
            ' Lazily created once and reused for later async calls.
            If (Me.nfeStatusServicoNFOperationCompleted Is Nothing) Then
                Me.nfeStatusServicoNFOperationCompleted = AddressOf Me.OnnfeStatusServicoNFOperationCompleted
            End If
            ' Returns immediately; the result comes back through the callback along with
            ' userState.
            Me.InvokeAsync("nfeStatusServicoNF", New Object() {nfeDadosMsg}, Me.nfeStatusServicoNFOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeStatusServicoNFOperationCompleted(ByVal arg As Object)
            ' Reads the event's backing field; without subscribers, the completed call is ignored.
            If (Not (Me.nfeStatusServicoNFCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeStatusServicoNFCompleted(Me, New nfeStatusServicoNFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending call matching userState; handlers then see Cancelled set.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Relative or malformed URLs throw UriFormatException here.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4"),  _
     System.Serializable()>  _
    Public Class nfeDadosMsg
        
        ''' <summary>
        ''' Caller-supplied XML nodes, written as the request element's content without schema
        ''' mapping.
        ''' </summary>
        Private anyField() As System.Xml.XmlNode
        
        <System.Xml.Serialization.XmlTextAttribute(),  _
         System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlNode()
            Get
                Return Me.anyField
            End Get
            Set
                Me.anyField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4"),  _
     System.Serializable()>  _
    Public Class nfeResultMsg
        
        ''' <summary>
        ''' The response element's child nodes as received, to be parsed by the caller.
        ''' </summary>
        Private anyField() As System.Xml.XmlNode
        
        <System.Xml.Serialization.XmlTextAttribute(),  _
         System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlNode()
            Get
                Return Me.anyField
            End Get
            Set
                Me.anyField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeStatusServicoNFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As nfeResultMsg
            Get
                ' Throws for a failed or cancelled call, so element 0 is read only after success.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),nfeResultMsg)
            End Get
        End Property
    End Class
End Namespace
