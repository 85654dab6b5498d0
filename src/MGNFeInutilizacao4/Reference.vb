' Calls the nfeInutilizacaoNF operation of a SOAP 1.2 service, either blocking or asynchronously,
' and exchanges raw XML payloads with it. The client class reads its endpoint from application
' settings. It sends an nfeDadosMsg whose XML nodes form the request body and returns an
' nfeResultMsg built from the reply body. Asynchronous calls share one cached callback, which
' wraps the library's completion data in nfeInutilizacaoNFCompletedEventArgs and raises
' nfeInutilizacaoNFCompleted. Url and UseDefaultCredentials share a flag, so default credentials
' that were turned on automatically for a localhost endpoint are turned off when the endpoint
' moves elsewhere, unless the caller chose them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace MGNFeInutilizacao4
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeInutilizacao4Soap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")>  _
    Partial Public Class NFeInutilizacao4
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback passed to InvokeAsync. It is created on the first asynchronous call
        ''' and reused by every later call on this instance.
        ''' </summary>
        Private nfeInutilizacaoNFOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were switched on automatically for a localhost
        ''' endpoint. While it is False, the Url setter may switch them off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The binding is SOAP 1.2, and the envelope format follows this value, so it is set
            ' before any call can be made.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' This goes through the shadowed Url setter, which changes credentials only when the
            ' previous URL was a localhost one.
            Me.Url = My.MySettings.Default.CentralNFe_Net_MGNFeInutilizacao4_NFeInutilizacao4
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' The shadowed setter marks this choice as explicit, so the next line clears the
                ' flag again. That leaves default credentials on, but a later Url change can still
                ' turn them off.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag stays True, so later Url changes never touch
                ' credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that moving away from a localhost endpoint can undo the
        ''' automatic default-credentials setting.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: the client was built with a localhost URL on port 8080 and the flag is
                ' False. Setting a remote address makes all three checks pass, so default
                ' credentials are cleared. If the caller had assigned UseDefaultCredentials in
                ' between, the flag would be True and nothing would change.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, so the flag stays False instead of being
                    ' marked explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property only to record that the caller made the choice, which stops
        ''' the Url setter from overriding it.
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
        ''' Raised after an asynchronous call ends, whether it succeeded, failed or was cancelled.
        ''' Handlers check Error and Cancelled before reading Result.
        ''' </summary>
        Public Event nfeInutilizacaoNFCompleted As nfeInutilizacaoNFCompletedEventHandler
        
        ''' <summary>
        ''' Bare style means nfeDadosMsg is sent directly in the SOAP body, not inside an element
        ''' named after the operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4/nfeInutilizacaoNF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeInutilizacaoNF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")> ByVal nfeDadosMsg As nfeDadosMsg) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")> nfeResultMsg
            ' Invoke serialises nfeDadosMsg into the body, posts it to Url and blocks for the
            ' reply. A SOAP fault or transport error comes out as an exception, not as a return
            ' value. Element 0 of the result array is the deserialised reply.
            Dim results() As Object = Me.Invoke("nfeInutilizacaoNF", New Object() {nfeDadosMsg})
            Return CType(results(0),nfeResultMsg)
        End Function
        
        ''' <summary>
        ''' Starts the call with no user state, so the outcome can only be seen through
        ''' nfeInutilizacaoNFCompleted.
        ''' </summary>
        Public Overloads Sub nfeInutilizacaoNFAsync(ByVal nfeDadosMsg As nfeDadosMsg)
            Me.nfeInutilizacaoNFAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeInutilizacaoNFAsync(ByVal nfeDadosMsg As nfeDadosMsg, ByVal userState As Object)
            ' The delegate is created lazily, once, so calls do not each allocate their own.
            If (Me.nfeInutilizacaoNFOperationCompleted Is Nothing) Then
                Me.nfeInutilizacaoNFOperationCompleted = AddressOf Me.OnnfeInutilizacaoNFOperationCompleted
            End If
            ' Returns at once. The library sends the request and later posts the callback with the
            ' same userState, which is also the key that CancelAsync uses.
            Me.InvokeAsync("nfeInutilizacaoNF", New Object() {nfeDadosMsg}, Me.nfeInutilizacaoNFOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the library's InvokeCompletedEventArgs. When nothing is subscribed, the outcome
        ''' is dropped without building event arguments.
        ''' </summary>
        Private Sub OnnfeInutilizacaoNFOperationCompleted(ByVal arg As Object)
            ' nfeInutilizacaoNFCompletedEvent is the hidden backing field that Visual Basic
            ' creates for the event, so this tests whether any handler is attached.
            If (Not (Me.nfeInutilizacaoNFCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeInutilizacaoNFCompleted(Me, New nfeInutilizacaoNFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending asynchronous call started with the same userState. Its completion
        ''' event then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for a non-empty absolute URL whose host is localhost, in any letter
        ''' case, on port 1024 or above.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL throws UriFormatException here instead of returning
            ' False.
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
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")>  _
    Partial Public Class nfeResultMsg
        
        ''' <summary>
        ''' Holds the reply body's content as raw XML nodes. No part of the reply is mapped to typed
        ''' fields.
        ''' </summary>
        Private anyField() As System.Xml.XmlNode
        
        ''' <summary>
        ''' XmlAnyElement collects every child element and XmlText collects the text, so the caller
        ''' must read the returned nodes itself.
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
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")>  _
    Partial Public Class nfeDadosMsg
        
        ''' <summary>
        ''' Request content. The caller builds these XML nodes, and they are written inside the
        ''' nfeDadosMsg element.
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
    
    ''' <summary>
    ''' Handler signature for nfeInutilizacaoNFCompleted. The sender is the client instance that
    ''' made the call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeInutilizacaoNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeInutilizacaoNFCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeInutilizacaoNFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The library's result array. Element 0 is the deserialised nfeResultMsg when the call
        ''' succeeded.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so outside this assembly instances come only from the client's completion
        ''' callback.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As nfeResultMsg
            Get
                ' Throws a TargetInvocationException wrapping Error if the call failed, or
                ' InvalidOperationException if it was cancelled. Result is therefore only usable
                ' after a successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),nfeResultMsg)
            End Get
        End Property
    End Class
End Namespace
