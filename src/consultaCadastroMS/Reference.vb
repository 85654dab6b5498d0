' Calls the consultaCadastro2 SOAP 1.2 operation, sending the nfeDadosMsg body and an nfeCabecMsg
' header and receiving a consultaCadastro2Result1 whose Any property carries the reply body as raw
' XML nodes. Calls either block in consultaCadastro2 or go through consultaCadastro2Async. Its
' completion callback raises consultaCadastro2Completed with a consultaCadastro2CompletedEventArgs
' wrapping the results array. The header is instance state that the reply updates. The shadowed
' Url and UseDefaultCredentials properties share a flag that lets credentials turned on
' automatically for a localhost endpoint be turned off when the URL later points elsewhere.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace consultaCadastroMS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="cadConsultaCadastro2Soap12Binding", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro2")>  _
    Public Class CadConsultaCadastro2
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Header for each call; it is sent with the request and updated from the reply's header,
        ''' so read it after the call returns and set it again before the next one if needed.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg
        
        ''' <summary>
        ''' Created on the first asynchronous call and reused for all later ones.
        ''' </summary>
        Private consultaCadastro2OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while the constructor has enabled default credentials for a localhost
        ''' endpoint; any UseDefaultCredentials assignment makes it true.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            Me.Url = Global.CentralNFe.Net.My.MySettings.Default.CentralDranolix_Net_consultaCadastroMS_CadConsultaCadastro2
            ' Setting UseDefaultCredentials marks the flag true, so it is cleared afterwards;
            ' without this order, a later remote URL would keep the automatic credentials.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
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
                ' Example: built for a localhost URL on port 8080 and then pointed at a remote
                ' host, default credentials are switched off before the new URL is stored.
                ' Localhost-to-localhost changes, or a caller's explicit choice, leave them
                ' untouched.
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
        
        Public Event consultaCadastro2Completed As consultaCadastro2CompletedEventHandler
        
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro2/consultaCadastro2", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function consultaCadastro2(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro2")> ByVal nfeDadosMsg As consultaCadastro2Result) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro2")> consultaCadastro2Result1
            ' Invoke sends nfeDadosMsg as the bare body together with the header, blocks, and
            ' returns the deserialized reply in slot zero; a SOAP fault is thrown.
            Dim results() As Object = Me.Invoke("consultaCadastro2", New Object() {nfeDadosMsg})
            Return CType(results(0),consultaCadastro2Result1)
        End Function
        
        Public Overloads Sub consultaCadastro2Async(ByVal nfeDadosMsg As consultaCadastro2Result)
            Me.consultaCadastro2Async(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub consultaCadastro2Async(ByVal nfeDadosMsg As consultaCadastro2Result, ByVal userState As Object)
            If (Me.consultaCadastro2OperationCompleted Is Nothing) Then
                Me.consultaCadastro2OperationCompleted = AddressOf Me.OnconsultaCadastro2OperationCompleted
            End If
            ' userState travels into the completion arguments and is the key CancelAsync uses to
            ' stop this call.
            Me.InvokeAsync("consultaCadastro2", New Object() {nfeDadosMsg}, Me.consultaCadastro2OperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultaCadastro2OperationCompleted(ByVal arg As Object)
            ' With no subscriber, results and errors are dropped.
            If (Not (Me.consultaCadastro2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultaCadastro2Completed(Me, New consultaCadastro2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' True only for host localhost, in any letter case, with port 1024 or above: a localhost
        ''' URL on port 8080 is true, while one on the http default port 80 is false. A string that
        ''' is not an absolute URI throws from the Uri constructor.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9221.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro2")>  _
    Public Class consultaCadastro2Result1
        
        Private anyField() As System.Xml.XmlNode
        
        ''' <summary>
        ''' XmlAnyElement gathers every child element of the reply body and XmlText gathers its
        ''' text, so the caller parses the returned nodes itself.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class consultaCadastro2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Results array from the completed call; slot zero is the reply.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As consultaCadastro2Result1
            Get
                ' Throws when Error is set or the call was cancelled, so check those first;
                ' reading Result after a cancelled call raises an exception rather than returning
                ' Nothing.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),consultaCadastro2Result1)
            End Get
        End Property
    End Class
    
End Namespace
