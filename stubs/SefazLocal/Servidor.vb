' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' the HTTP side, answering SOAP 1.1 and 1.2 on 127.0.0.1 only.

''' <summary>
''' Listens on http://127.0.0.1:port/. The first path segment is the authority's host name (see
''' Redirecionamento). Finds the fiscal message inside the SOAP body, lets ServicosNFe answer it
''' and wraps the answer the way the caller's proxy reads it back. GETs of the ClassTrib host go to
''' ConsultaClassTrib.
''' </summary>
Public Class Servidor

    Private Const Soap11 As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const Soap12 As String = "http://www.w3.org/2003/05/soap-envelope"

    Private ReadOnly fOuvinte As New HttpListener
    Private fBase As String

    ''' <summary>Starts serving on 127.0.0.1:byPorta until Parar.</summary>
    Public Shared Function Iniciar(byPorta As Integer) As Servidor
        Dim lServidor As New Servidor With {.fBase = "http://127.0.0.1:" & byPorta & "/"}
        lServidor.fOuvinte.Prefixes.Add(lServidor.fBase)
        lServidor.fOuvinte.Start()
        Dim lLinha As New Thread(AddressOf lServidor.Ouvir) With {.IsBackground = True, .Name = "SefazLocal"}
        lLinha.Start()
        Return lServidor
    End Function

    ''' <summary>The address to pass to Redirecionamento.Ativar, e.g. "http://127.0.0.1:18080/".</summary>
    Public ReadOnly Property Base As String
        Get
            Return fBase
        End Get
    End Property

    Public Sub Parar()
        If fOuvinte.IsListening Then fOuvinte.Stop()
        fOuvinte.Close()
    End Sub

    Private Sub Ouvir()
        Do While fOuvinte.IsListening
            Dim lContexto As HttpListenerContext
            Try
                lContexto = fOuvinte.GetContext()
            Catch ex As Exception
                ' Parar closes the listener under GetContext.
                Exit Do
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Atender(lContexto))
        Loop
    End Sub

    Private Sub Atender(byContexto As HttpListenerContext)
        Dim lPedido = byContexto.Request
        Dim lCaminho = lPedido.Url.AbsolutePath.TrimStart("/"c)
        Dim lSoap12 = If(lPedido.ContentType, "").StartsWith("application/soap+xml", StringComparison.OrdinalIgnoreCase)
        Try
            If lPedido.HttpMethod = "GET" AndAlso lCaminho.StartsWith(ConsultaClassTrib.Host & "/") Then
                Dim lJson = ConsultaClassTrib.Consultar(lCaminho)
                Responder(byContexto, If(lJson Is Nothing, 404, 200), "application/json; charset=utf-8", If(lJson, "{}"))
                Return
            End If
            If ServicosNFSe.Atender(byContexto, lCaminho) Then Return
            If lPedido.HttpMethod <> "POST" Then
                Responder(byContexto, 404, "text/plain; charset=utf-8", "SefazLocal: caminho nao atendido: " & lCaminho)
                Return
            End If
            Dim lDoc As New XmlDocument With {.PreserveWhitespace = True}
            lDoc.Load(lPedido.InputStream)
            Dim lEnvelope = lDoc.DocumentElement
            lSoap12 = lEnvelope.NamespaceURI = Soap12
            If lEnvelope.LocalName <> "Envelope" OrElse (Not lSoap12 AndAlso lEnvelope.NamespaceURI <> Soap11) Then
                Throw New ArgumentException("O pedido nao e um envelope SOAP.")
            End If
            Dim lCorpo = lEnvelope.ChildNodes.OfType(Of XmlElement).FirstOrDefault(Function(e) e.LocalName = "Body")
            ' Bare: Body > parameter > message. Wrapped: Body > operation > parameter > message.
            Dim lOperacao As XmlElement = Nothing
            Dim lParametro = PrimeiroElemento(lCorpo)
            Dim lMensagem = PrimeiroElemento(lParametro)
            If lMensagem IsNot Nothing AndAlso Not Fiscal(lMensagem) Then
                lOperacao = lParametro
                lParametro = lMensagem
                lMensagem = PrimeiroElemento(lParametro)
            End If
            If lParametro Is Nothing Then Throw New ArgumentException("Corpo SOAP vazio.")

            Dim lResposta = ServicosNFe.Processar(lMensagem)
            If lResposta Is Nothing Then lResposta = ServicosNFCom.Processar(lParametro, lMensagem)
            If lResposta Is Nothing Then
                Dim lNome = If(lMensagem Is Nothing, lParametro.LocalName, lMensagem.LocalName)
                Console.WriteLine("SefazLocal: {0} {1}: mensagem nao reconhecida", lCaminho, lNome)
                Falhar(byContexto, lSoap12, True, "Mensagem nao reconhecida por este servico: " & lNome)
                Return
            End If
            Console.WriteLine("SefazLocal: {0} {1} -> {2}", lCaminho, lMensagem.LocalName, lResposta.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "cStat")?.Value)

            Dim lResultado As New XElement(XName.Get(NomeResultado(lParametro.LocalName, lOperacao), lParametro.NamespaceURI), lResposta)
            If lOperacao IsNot Nothing Then
                ' MT's wrapped registry client names its response element nfeResultMsg.
                lResultado = New XElement(XName.Get(If(lOperacao.LocalName = "consultaCadastro", "nfeResultMsg", lOperacao.LocalName & "Response"), lOperacao.NamespaceURI), lResultado)
            End If
            Responder(byContexto, 200, TipoConteudo(lSoap12), Envelope(lSoap12, lResultado.ToString(SaveOptions.DisableFormatting)))
        Catch ex As Exception
            Console.WriteLine("SefazLocal: {0}: {1}", lCaminho, ex.Message)
            Try
                Falhar(byContexto, lSoap12, TypeOf ex Is XmlException OrElse TypeOf ex Is ArgumentException, ex.Message)
            Catch
                ' The caller went away; nothing left to answer.
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Element the proxy reads the return value from. The NF-e 4.00 proxies name it nfeResultMsg
    ''' (nfcomResultMsg for NFCom); a few wrapped proxies keep the generated "{operation}Result".
    ''' </summary>
    Private Shared Function NomeResultado(byParametro As String, byOperacao As XmlElement) As String
        If byOperacao IsNot Nothing Then
            Select Case byOperacao.LocalName
                Case "consultaCadastro", "nfeDistDFeInteresse", "nfeIntegracaoContab", "nfeIntegracaoSEAPA", "nfeIntegracaoOrgao", "cteIntegracaoContab"
                    Return byOperacao.LocalName & "Result"
            End Select
        End If
        Dim lPos = byParametro.IndexOf("DadosMsg", StringComparison.Ordinal)
        Return If(lPos > 0, byParametro.Substring(0, lPos), "nfe") & "ResultMsg"
    End Function

    ' A fiscal message lives in a portalfiscal schema namespace, not in a WSDL one.
    Private Shared Function Fiscal(byElemento As XmlElement) As Boolean
        Return byElemento.NamespaceURI.StartsWith("http://www.portalfiscal.inf.br/") AndAlso Not byElemento.NamespaceURI.Contains("/wsdl/")
    End Function

    Private Shared Function PrimeiroElemento(byPai As XmlNode) As XmlElement
        If byPai Is Nothing Then Return Nothing
        Return byPai.ChildNodes.OfType(Of XmlElement).FirstOrDefault()
    End Function

    Private Shared Function TipoConteudo(bySoap12 As Boolean) As String
        Return If(bySoap12, "application/soap+xml; charset=utf-8", "text/xml; charset=utf-8")
    End Function

    Private Shared Function Envelope(bySoap12 As Boolean, byCorpo As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & If(bySoap12, Soap12, Soap11) & """><soap:Body>" & byCorpo & "</soap:Body></soap:Envelope>"
    End Function

    ''' <summary>SOAP fault with HTTP 500, in the caller's SOAP version.</summary>
    Private Shared Sub Falhar(byContexto As HttpListenerContext, bySoap12 As Boolean, byDoCliente As Boolean, byMensagem As String)
        Dim lTexto = New XText(byMensagem).ToString()
        Dim lFalha As String
        If bySoap12 Then
            lFalha = "<soap:Fault><soap:Code><soap:Value>soap:" & If(byDoCliente, "Sender", "Receiver") & "</soap:Value></soap:Code>" &
                     "<soap:Reason><soap:Text xml:lang=""pt-BR"">" & lTexto & "</soap:Text></soap:Reason></soap:Fault>"
        Else
            lFalha = "<soap:Fault><faultcode>soap:" & If(byDoCliente, "Client", "Server") & "</faultcode><faultstring>" & lTexto & "</faultstring></soap:Fault>"
        End If
        Responder(byContexto, 500, TipoConteudo(bySoap12), Envelope(bySoap12, lFalha))
    End Sub

    Friend Shared Sub Responder(byContexto As HttpListenerContext, byStatus As Integer, byTipo As String, byTexto As String)
        Dim lBytes = New UTF8Encoding(False).GetBytes(byTexto)
        With byContexto.Response
            .StatusCode = byStatus
            .ContentType = byTipo
            .ContentLength64 = lBytes.Length
            .OutputStream.Write(lBytes, 0, lBytes.Length)
            .OutputStream.Close()
        End With
    End Sub

End Class
