' Client for the single SOAP operation nfeDownloadNF. It sends an XmlNode as the bare body element
' and carries an nfeCabecMsg header in both directions. The caller fills nfeCabecMsgValue before
' calling; the framework writes it out as a SOAP header and, because the header is declared
' in-and-out, replaces it with the header the service returns. Sync calls block in Invoke, while
' async calls use one reused callback that raises nfeDownloadNFCompleted. The shadowed Url and
' UseDefaultCredentials properties keep default credentials chosen for a localhost endpoint from
' carrying over to a remote one, unless the caller set them.
Option Strict On
Option Explicit On


Namespace NfeDownloadNF
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NfeDownloadNFSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeDownloadNF")>  _
    Public Class NfeDownloadNF
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Backing field for the header object. The SoapHeader attribute on nfeDownloadNF reaches
        ''' it through the property name given as a string, so renaming nfeCabecMsgValue breaks the
        ''' header binding.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg
        
        Private nfeDownloadNFOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' While false, the credential choice counts as automatic and the Url setter may undo it.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The base URL is still unset at this point, so the shadowed setter's local check on
            ' it is false and credentials are not touched.
            Me.Url = My.MySettings.Default.CentralDranolix_Net_nfeDownloadNF_NfeDownloadNF
            ' UseDefaultCredentials is assigned first because its setter sets the flag to true;
            ' resetting the flag afterwards records that this choice was made automatically.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Because the header is declared in-and-out, this property holds the outgoing header
        ''' before a call and the service's returned header after it.
        ''' </summary>
        Public Property nfeCabecMsgValue() As nfeCabecMsg
            Get
                Return Me.nfeCabecMsgValueField
            End Get
            Set
                Me.nfeCabecMsgValueField = value
            End Set
        End Property
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are turned off only when moving from a localhost URL on port 1024 or
                ' above to a non-local one while the flag is false. Example: old URL on localhost
                ' port 8080, new URL on a remote host, flag false, so default credentials become
                ' false.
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
                ' Any explicit assignment locks in the caller's choice against later Url changes.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event nfeDownloadNFCompleted As nfeDownloadNFCompletedEventHandler
        
        ''' <summary>
        ''' With the Bare style there is no wrapper element; the node itself is the body part, in
        ''' the namespace set by the XmlElement attributes on the parameter and the return value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NfeDownloadNF/nfeDownloadNF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeDownloadNF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeDownloadNF")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeDownloadNF")> System.Xml.XmlNode
            ' Element 0 of the reply array is the returned node. Faults and transport errors are
            ' thrown from Invoke.
            Dim results() As Object = Me.Invoke("nfeDownloadNF", New Object() {nfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeDownloadNFAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            Me.nfeDownloadNFAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeDownloadNFAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' The callback is created lazily once and shared by all later async calls on this
            ' instance.
            If (Me.nfeDownloadNFOperationCompleted Is Nothing) Then
                Me.nfeDownloadNFOperationCompleted = AddressOf Me.OnnfeDownloadNFOperationCompleted
            End If
            ' The header attribute applies to this operation, so async calls also send
            ' nfeCabecMsgValue as it stands when the call is made.
            Me.InvokeAsync("nfeDownloadNF", New Object() {nfeDadosMsg}, Me.nfeDownloadNFOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeDownloadNFOperationCompleted(ByVal arg As Object)
            ' Checks the event's hidden delegate field; with no handlers attached, the completion
            ' is ignored.
            If (Not (Me.nfeDownloadNFCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeDownloadNFCompleted(Me, New nfeDownloadNFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns true only for host localhost in any case with a port of at least 1024. For
        ''' example, localhost on port 8080 is true and localhost on port 80 is false. Null or empty
        ''' input is false, and a string that is not an absolute URI throws from the Uri
        ''' constructor.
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
    ''' The header payload. XmlSerializer writes it as its own element in the NfeDownloadNF
    ''' namespace, with cUF and versaoDados as string child elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeDownloadNF"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeDownloadNF", IsNullable:=false)>  _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        Private cUFField As String
        
        Private versaoDadosField As String
        
        Private anyAttrField() As System.Xml.XmlAttribute
        
        Public Property cUF() As String
            Get
                Return Me.cUFField
            End Get
            Set
                Me.cUFField = value
            End Set
        End Property
        
        Public Property versaoDados() As String
            Get
                Return Me.versaoDadosField
            End Get
            Set
                Me.versaoDadosField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Collects attributes on the header element that match no property, so they survive being
        ''' read and are written back. It is Nothing when there are none.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set
                Me.anyAttrField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeDownloadNFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The reply array taken from InvokeCompletedEventArgs; element 0 holds the returned node.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws when the call ended with an error (wrapped in a
                ' TargetInvocationException) or was cancelled, so a caller reading Result never
                ' sees results from a failed call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
