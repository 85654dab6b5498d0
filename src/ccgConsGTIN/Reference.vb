' Sends an XML message to a remote SOAP endpoint wrapped in a named request element and returns
' the XML node from the wrapped reply, synchronously or through a completion event. The address
' comes from application settings at construction and may be changed through Url. A private flag
' links Url and UseDefaultCredentials: credentials enabled automatically for a localhost address
' are dropped when the address becomes non-local, but never after the caller set them.
' Asynchronous calls share one lazily created callback that turns the raw results into the typed
' event arguments below.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ccgConsGTIN
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ccgConsGTINSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/ccgConsGtin")>  _
    Public Class ccgConsGTIN
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private CallccgConsGTINOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Tells the Url setter whether the credentials setting came from the caller (true) or from
        ''' the constructor's localhost check (false).
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.CentralNFe_Net_ccgConsGTIN_ccgConsGTIN
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Goes through the shadowed setter, which also sets the flag to true, hence the
                ' reset on the next line.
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
                ' All three tests must hold: the current address is local, credentials were
                ' automatic, and the new address is not local.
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
        
        Public Event CallccgConsGTINCompleted As CallccgConsGTINCompletedEventHandler
        
        ''' <summary>
        ''' Wrapped style puts nfeDadosMsg inside the named request element and reads nfeResultMsg
        ''' from inside the response element, instead of using the body element directly.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/ccgConsGtin/ccgConsGTIN", RequestElementName:="ccgConsGTIN", RequestNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/ccgConsGtin", ResponseElementName:="ccgConsGTINResponse", ResponseNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/ccgConsGtin", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CallccgConsGTIN(ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg")> System.Xml.XmlNode
            ' The string must match this method's own name, because Invoke uses it to find the
            ' attributes above; renaming the method without changing it breaks the call.
            Dim results() As Object = Me.Invoke("CallccgConsGTIN", New Object() {nfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub CallccgConsGTINAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            Me.CallccgConsGTINAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub CallccgConsGTINAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' The delegate is created once and cached in the field, so repeated calls do not build
            ' a new one.
            If (Me.CallccgConsGTINOperationCompleted Is Nothing) Then
                Me.CallccgConsGTINOperationCompleted = AddressOf Me.OnCallccgConsGTINOperationCompleted
            End If
            Me.InvokeAsync("CallccgConsGTIN", New Object() {nfeDadosMsg}, Me.CallccgConsGTINOperationCompleted, userState)
        End Sub
        
        Private Sub OnCallccgConsGTINOperationCompleted(ByVal arg As Object)
            ' Raises the event only when at least one handler is attached; otherwise the reply is
            ' discarded.
            If (Not (Me.CallccgConsGTINCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CallccgConsGTINCompleted(Me, New CallccgConsGTINCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels only the pending call that was started with this same userState object.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal serviceUrl As String) As Boolean
            If ((serviceUrl Is Nothing)  _
                        OrElse (serviceUrl Is String.Empty)) Then
                Return false
            End If
            ' Throws for a string that is not an absolute URI, so a bad settings value fails
            ' inside the constructor.
            Dim wsUri As System.Uri = New System.Uri(serviceUrl)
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
    Public Class CallccgConsGTINCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws instead of returning when Error is set or the call was cancelled.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
