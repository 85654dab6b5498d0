' Wraps one SOAP operation, nfeDistDFeInteresse, as a client that sends an XmlNode and returns the
' XmlNode from the reply, either by blocking or through an event. The endpoint is read from
' application settings when the object is built. The Url and UseDefaultCredentials properties
' shadow the base ones, so default credentials that were switched on for a localhost endpoint are
' switched off again when the URL moves to another host, unless the caller chose them. The async
' path creates one completion callback, hands it to InvokeAsync, and turns the base completion
' data into nfeDistDFeInteresseCompletedEventArgs, whose Result rethrows any failure.
Option Strict On
Option Explicit On


Namespace NFeDistribuicaoDFe
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeDistribuicaoDFeSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe")>  _
    Public Class NFeDistribuicaoDFe
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private nfeDistDFeInteresseOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the credential choice is fixed, either by the caller or by the constructor for
        ''' a non-local endpoint. While it is false, the Url setter may turn default credentials
        ''' back off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' This goes through the shadowed setter. The base URL is still unset here, so the
            ' local check on it returns false and credentials are left alone.
            Me.Url = My.MySettings.Default.CentralDranolix_Net_nfeDistDFeInteresse_NFeDistribuicaoDFe
            ' Order matters in both branches: assigning UseDefaultCredentials through the shadowed
            ' setter sets the flag to true, so it must be reset to false afterwards to mark the
            ' choice as automatic rather than the caller's.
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
                ' Default credentials are dropped only if all three tests pass. Example: old URL
                ' on localhost port 8080, flag false, new URL on a remote host, so credentials are
                ' turned off. If the caller had set UseDefaultCredentials, or the old URL was not
                ' local, the setting is kept.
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
                ' Marks the choice as the caller's, so later Url changes leave it untouched.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event nfeDistDFeInteresseCompleted As nfeDistDFeInteresseCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe/nfeDistDFeInteresse", RequestNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe", ResponseNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function nfeDistDFeInteresse(ByVal nfeDadosMsg As System.Xml.XmlNode) As System.Xml.XmlNode
            ' Invoke blocks, wraps the node in an element named after the operation, and returns
            ' the reply parts as an array whose element 0 is the response node. SOAP faults and
            ' transport errors come out of Invoke as exceptions.
            Dim results() As Object = Me.Invoke("nfeDistDFeInteresse", New Object() {nfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeDistDFeInteresseAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            Me.nfeDistDFeInteresseAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeDistDFeInteresseAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' The delegate is built on the first async call and reused by every later one on this
            ' instance.
            If (Me.nfeDistDFeInteresseOperationCompleted Is Nothing) Then
                Me.nfeDistDFeInteresseOperationCompleted = AddressOf Me.OnnfeDistDFeInteresseOperationCompleted
            End If
            ' Returns at once. userState is handed back on the event args, so overlapping calls
            ' can be told apart, and it is also the key CancelAsync uses.
            Me.InvokeAsync("nfeDistDFeInteresse", New Object() {nfeDadosMsg}, Me.nfeDistDFeInteresseOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeDistDFeInteresseOperationCompleted(ByVal arg As Object)
            ' nfeDistDFeInteresseCompletedEvent is the hidden delegate field behind the event.
            ' With no subscribers the results are discarded.
            If (Not (Me.nfeDistDFeInteresseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeDistDFeInteresseCompleted(Me, New nfeDistDFeInteresseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns true only when the host is localhost in any letter case and the port is 1024 or
        ''' higher. For example, localhost on port 8080 gives true, while localhost on default HTTP
        ''' port 80 gives false. A null or empty input gives false, and a string that is not an
        ''' absolute URI makes the Uri constructor throw.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeDistDFeInteresseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw result array copied from InvokeCompletedEventArgs; element 0 is the response
        ''' node.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed (with the error wrapped in a
                ' TargetInvocationException) or was cancelled, so results(0) is read only after
                ' success.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
