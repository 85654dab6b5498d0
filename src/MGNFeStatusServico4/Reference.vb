' Calls the nfeStatusServicoNF operation on a SOAP 1.2 endpoint, synchronously or asynchronously,
' passing raw XML in both directions. The request nodes in nfeDadosMsg become the bare SOAP body,
' and the reply body is returned as nodes in nfeResultMsg. Asynchronous calls run through one
' cached callback, which raises nfeStatusServicoNFCompleted only when handlers are attached. At
' construction the endpoint comes from application settings. For a localhost URL on a high port,
' default credentials are switched on, and a shared flag lets the Url setter switch them off again
' unless the caller has set them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace MGNFeStatusServico4
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeStatusServico4SoapBinding", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4")>  _
    Public Class NFeStatusServico4
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback reused by every asynchronous call. It is filled in on first use.
        ''' </summary>
        Private nfeStatusServicoNFOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False means default credentials were enabled automatically and a move to a non-local URL
        ''' may disable them.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The binding is SOAP 1.2, so the envelope version is fixed before any request.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' The shadowed setter runs here. Its credential reset cannot fire, because it requires
            ' a previous localhost URL.
            Me.Url = My.MySettings.Default.CentralNFe_Net_MGNFeStatusServico4_NFeStatusServico4
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment goes through the shadowed setter, which marks it as explicit.
                ' Clearing the flag on the next line keeps it automatic.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Remote endpoints start with the flag True, so credentials are left to the
                ' caller.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows Url so automatically enabled default credentials do not follow the client to a
        ''' non-local endpoint.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: a client built for localhost:9000 is moved to a remote host without the
                ' caller ever setting UseDefaultCredentials. All three checks hold, so default
                ' credentials are turned off. Moving from one localhost port to another leaves
                ' them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Written to the base property so the flag is not flipped to explicit by this
                    ' reset.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Records the caller's decision so the Url setter stops managing credentials from then on.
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
        
        ''' <summary>
        ''' Delivers the outcome of each asynchronous nfeStatusServicoNF call, including errors and
        ''' cancellations.
        ''' </summary>
        Public Event nfeStatusServicoNFCompleted As nfeStatusServicoNFCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4/nfeStatusServicoNF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeStatusServicoNF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4")> ByVal nfeDadosMsg As nfeDadosMsg) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4")> nfeResultMsg
            ' Blocks for the reply. Faults and transport errors are thrown rather than returned.
            ' The single returned object is the deserialised reply.
            Dim results() As Object = Me.Invoke("nfeStatusServicoNF", New Object() {nfeDadosMsg})
            Return CType(results(0),nfeResultMsg)
        End Function
        
        ''' <summary>
        ''' Starts the call with a Nothing user state. Its result is reported only through the
        ''' event.
        ''' </summary>
        Public Overloads Sub nfeStatusServicoNFAsync(ByVal nfeDadosMsg As nfeDadosMsg)
            Me.nfeStatusServicoNFAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeStatusServicoNFAsync(ByVal nfeDadosMsg As nfeDadosMsg, ByVal userState As Object)
            ' Lazily created and kept for the lifetime of the client, so no new delegate is made
            ' per call.
            If (Me.nfeStatusServicoNFOperationCompleted Is Nothing) Then
                Me.nfeStatusServicoNFOperationCompleted = AddressOf Me.OnnfeStatusServicoNFOperationCompleted
            End If
            ' Returns immediately. The userState identifies this call in the completion event and
            ' to CancelAsync.
            Me.InvokeAsync("nfeStatusServicoNF", New Object() {nfeDadosMsg}, Me.nfeStatusServicoNFOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Posted by the library when the call finishes. With no handlers attached, the outcome is
        ''' discarded.
        ''' </summary>
        Private Sub OnnfeStatusServicoNFOperationCompleted(ByVal arg As Object)
            ' nfeStatusServicoNFCompletedEvent is the event's hidden backing field in Visual
            ' Basic. A Nothing value means no subscribers.
            If (Not (Me.nfeStatusServicoNFCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeStatusServicoNFCompleted(Me, New nfeStatusServicoNFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending call that was started with this userState. Its completion arguments
        ''' then show Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only when the URL is absolute, its host is localhost in any case, and its
        ''' port is 1024 or higher. Nothing or an empty string gives False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL throws here, so the check does not simply return False
            ' for it.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4")>  _
    Public Class nfeDadosMsg
        
        ''' <summary>
        ''' Request XML that the caller supplies. It is written as the content of the nfeDadosMsg
        ''' element.
        ''' </summary>
        Private anyField() As System.Xml.XmlNode
        
        ''' <summary>
        ''' The serializer emits these nodes as they are, whether elements or text.
        ''' </summary>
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
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeStatusServico4")>  _
    Public Class nfeResultMsg
        
        ''' <summary>
        ''' Reply content as unparsed nodes. Callers extract the fields they need.
        ''' </summary>
        Private anyField() As System.Xml.XmlNode
        
        ''' <summary>
        ''' XmlAnyElement and XmlText together keep every element and text node found under
        ''' nfeResultMsg.
        ''' </summary>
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
    
    ''' <summary>
    ''' Handler signature for nfeStatusServicoNFCompleted. The sender is the issuing client.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeStatusServicoNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeStatusServicoNFCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeStatusServicoNFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The library's result array. Element 0 is the reply after a successful call.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so the client's completion callback creates these from the library's outcome.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As nfeResultMsg
            Get
                ' Throws InvalidOperationException for a cancelled call, or
                ' TargetInvocationException wrapping Error for a failed one, so read Result only
                ' after checking both.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),nfeResultMsg)
            End Get
        End Property
    End Class
End Namespace
