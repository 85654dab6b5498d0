' Stand-in for the tax authorities' web services (written for tests and runs on this machine): the
' national NFS-e REST API. SEFIN: a DPS becomes an NFS-e (signature and Id checked, number and
' 50-digit key assigned), the NFS-e by key, events registered and read back; ADN: the DF-e feed by
' NSU of the NFS-e and events where a CNPJ/CPF takes part. Computed from the requests as the
' public NFS-e Nacional manuals describe; kept in memory while the process runs.

Imports <xmlns="http://www.sped.fazenda.gov.br/nfse">
Imports Newtonsoft.Json.Linq

''' <summary>An NFS-e the stand-in issued, with its parties and the events registered for it.</summary>
Friend Class NFSeEmitida
    Public Chave, TpAmb, Emitente, Tomador, Intermediario As String
    Public Xml As String
    ' tpEvento -> the authority's event XML, in the order registered.
    Public Eventos As New List(Of KeyValuePair(Of String, String))
End Class

''' <summary>One document of the ADN feed and the CNPJ/CPFs that see it.</summary>
Friend Class DocumentoADN
    Public NSU As Long
    Public Chave, Tipo, TipoEvento, Xml, DataHora As String
    Public Interessados As String()
End Class

Public Class ServicosNFSe

    Private Const NsNFSe As String = "http://www.sped.fazenda.gov.br/nfse"

    Private Shared ReadOnly fNotas As New Dictionary(Of String, NFSeEmitida)
    ' Id of every DPS turned into an NFS-e, to refuse it a second time.
    Private Shared ReadOnly fDPS As New HashSet(Of String)
    ' Last nNFSe per issuer document.
    Private Shared ReadOnly fNumeros As New Dictionary(Of String, Long)
    Private Shared ReadOnly fFeed As New List(Of DocumentoADN)
    Private Shared fNSU, fNDFSe As Long
    Private Shared ReadOnly fAleatorio As New Random

    ''' <summary>
    ''' Answers a request whose host (first path segment) is one of the national NFS-e hosts, and
    ''' returns True; any other host is left to the SOAP services.
    ''' </summary>
    Public Shared Function Atender(byContexto As HttpListenerContext, byCaminho As String) As Boolean
        Dim lSegmentos = byCaminho.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
        If lSegmentos.Length = 0 OrElse Not lSegmentos(0).EndsWith("nfse.gov.br", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim lPedido = byContexto.Request
        Dim lCorpo As String = ""
        If lPedido.HasEntityBody Then
            Using lLeitor As New StreamReader(lPedido.InputStream, Encoding.UTF8)
                lCorpo = lLeitor.ReadToEnd()
            End Using
        End If
        Dim lStatus As Integer
        Dim lResposta As JObject
        Dim lResto = lSegmentos.Skip(1).Select(Function(s) s.ToLowerInvariant()).ToArray()
        SyncLock Trava
            Try
                If lResto.Length >= 2 AndAlso lResto(0) = "sefinnacional" AndAlso lResto(1) = "nfse" Then
                    Dim lChave = If(lResto.Length > 2, lSegmentos(3), "")
                    If lPedido.HttpMethod = "POST" AndAlso lChave = "" Then
                        lStatus = Emitir(lCorpo, lResposta)
                    ElseIf lPedido.HttpMethod = "GET" AndAlso lResto.Length = 3 Then
                        lStatus = ConsultarNFSe(lChave, lPedido.QueryString("cnpjConsulta"), lResposta)
                    ElseIf lPedido.HttpMethod = "POST" AndAlso lResto.Length = 4 AndAlso lResto(3) = "eventos" Then
                        lStatus = RegistrarEvento(lChave, lCorpo, lResposta)
                    ElseIf lPedido.HttpMethod = "GET" AndAlso lResto.Length = 6 AndAlso lResto(3) = "eventos" Then
                        lStatus = ConsultarEvento(lChave, lResto(4), CInt(lResto(5)), lResposta)
                    Else
                        lStatus = Falha(404, "E404", "Recurso nao encontrado: " & byCaminho, False, lResposta)
                    End If
                ElseIf lPedido.HttpMethod = "GET" AndAlso lResto.Length = 3 AndAlso lResto(0) = "contribuintes" AndAlso lResto(1) = "dfe" Then
                    lStatus = Distribuicao(CLng(lResto(2)), lPedido.QueryString("cnpjConsulta"), String.Equals(lPedido.QueryString("Lote"), "false", StringComparison.OrdinalIgnoreCase), lResposta)
                Else
                    lStatus = Falha(404, "E404", "Recurso nao encontrado: " & byCaminho, False, lResposta)
                End If
            Catch ex As Exception
                lStatus = Falha(400, "E999", "Requisicao invalida: " & ex.Message, True, lResposta)
            End Try
        End SyncLock
        Console.WriteLine("SefazLocal: {0} {1} -> {2}", lPedido.HttpMethod, byCaminho, lStatus)
        Servidor.Responder(byContexto, lStatus, "application/json; charset=utf-8", lResposta.ToString(Newtonsoft.Json.Formatting.None))
        Return True
    End Function

    ''' <summary>
    ''' POST /nfse: the DPS is checked (signature over infDPS, Id made of its fields, not already
    ''' used, a service value) and becomes the NFS-e (201), or is refused with its errors (400).
    ''' </summary>
    Private Shared Function Emitir(byCorpo As String, ByRef byResposta As JObject) As Integer
        Dim lDoc = Descompactar(JObject.Parse(byCorpo).Value(Of String)("dpsXmlGZipB64"))
        Dim lInf = Filho(lDoc.DocumentElement, "infDPS", NsNFSe)
        Dim lId = lInf.GetAttribute("Id")
        Dim lErros As New JArray
        Dim lDigest As String = ""
        Dim lAssinatura = ConferirAssinatura(lDoc.DocumentElement, lId, lDigest)
        If lAssinatura <> 0 Then lErros.Add(Erro("E" & lAssinatura, Motivo(lAssinatura), "Assinatura da DPS"))

        Dim lPrest = Filho(lInf, "prest", NsNFSe)
        Dim lCPF = Campo(lPrest, "CPF", NsNFSe) <> ""
        Dim lEmitente = If(lCPF, Campo(lPrest, "CPF", NsNFSe), Campo(lPrest, "CNPJ", NsNFSe))
        Dim lCLocEmi = Campo(lInf, "cLocEmi", NsNFSe)
        Dim lEsperado = "DPS" & lCLocEmi & If(lCPF, "1", "2") & lEmitente.PadLeft(14, "0"c) & Campo(lInf, "serie", NsNFSe).PadLeft(5, "0"c) & Campo(lInf, "nDPS", NsNFSe).PadLeft(15, "0"c)
        If lId <> lEsperado Then lErros.Add(Erro("E0004", "Identificador da DPS invalido", "Esperado " & lEsperado))
        If fDPS.Contains(lId) Then lErros.Add(Erro("E0014", "Conjunto de serie e numero da DPS ja utilizado em NFS-e gerada", lId))
        Dim lValores = Filho(lInf, "valores", NsNFSe)
        Dim lServico = Numero(lValores, "vServ")
        If lServico <= 0 Then lErros.Add(Erro("E0424", "Valor do servico deve ser maior que zero", ""))
        Dim lCadastro = Cadastro(lEmitente)
        If lCadastro Is Nothing Then lErros.Add(Erro("E0120", "Prestador nao encontrado no Cadastro Nacional de Contribuintes", lEmitente))
        Dim lTpAmb = Campo(lInf, "tpAmb", NsNFSe)
        If lErros.Count > 0 Then
            byResposta = New JObject From {{"tipoAmbiente", CInt(Val(lTpAmb))}, {"versaoAplicativo", VerAplic}, {"dataHoraProcessamento", Agora()}, {"idDps", lId}, {"erros", lErros}}
            Return 400
        End If

        ' Number per issuer and the key: cMun(7) ambGer(1) tpInsc(1) document(14) nNFSe(13)
        ' yyMM(4) random code(9) and the modulo 11 check digit.
        Dim lNumero As Long = If(fNumeros.ContainsKey(lEmitente), fNumeros(lEmitente), 0) + 1
        fNumeros(lEmitente) = lNumero
        fNDFSe += 1
        Dim lChave = lCLocEmi & "2" & If(lCPF, "1", "2") & lEmitente.PadLeft(14, "0"c) & lNumero.ToString("0000000000000") & Now.ToString("yyMM") & fAleatorio.Next(0, 999999999).ToString("000000000")
        lChave &= DigitoChave(lChave)

        ' ISSQN on the value less the unconditional discount; the net value less the retentions.
        Dim lTrib = Filho(lValores, "trib", NsNFSe)
        Dim lDesconto = Numero(lValores, "vDescIncond") + Numero(lValores, "vDescCond")
        Dim lBase = lServico - Numero(lValores, "vDescIncond") - Numero(lValores, "vDR")
        Dim lAliquota = Numero(lTrib, "pAliq")
        Dim lISSQN = Math.Round(lBase * lAliquota / 100, 2, MidpointRounding.AwayFromZero)
        Dim lRetPisCofins = Campo(lTrib, "tpRetPisCofins", NsNFSe)
        Dim lRetido = If(Campo(lTrib, "tpRetISSQN", NsNFSe) = "2" OrElse Campo(lTrib, "tpRetISSQN", NsNFSe) = "3", lISSQN, 0D) + Numero(lTrib, "vRetCP") + Numero(lTrib, "vRetIRRF") + Numero(lTrib, "vRetCSLL") +
                      If("13459".Contains(lRetPisCofins) AndAlso lRetPisCofins <> "", Numero(lTrib, "vPis"), 0D) + If("13467".Contains(lRetPisCofins) AndAlso lRetPisCofins <> "", Numero(lTrib, "vCofins"), 0D)
        Dim lPrestacao = Campo(Filho(lInf, "locPrest", NsNFSe), "cLocPrestacao", NsNFSe)
        Dim lNFSe = <NFSe versao=<%= lDoc.DocumentElement.GetAttribute("versao") %>>
                        <infNFSe Id=<%= "NFS" & lChave %>>
                            <xLocEmi><%= NomeMunicipio(lCLocEmi) %></xLocEmi>
                            <xLocPrestacao><%= NomeMunicipio(lPrestacao) %></xLocPrestacao>
                            <nNFSe><%= lNumero %></nNFSe>
                            <cLocIncid><%= lPrestacao %></cLocIncid>
                            <xLocIncid><%= NomeMunicipio(lPrestacao) %></xLocIncid>
                            <xTribNac><%= "Servico de codigo de tributacao nacional " & Campo(lInf, "cTribNac", NsNFSe) %></xTribNac>
                            <verAplic><%= VerAplic %></verAplic>
                            <ambGer>2</ambGer>
                            <tpEmis>1</tpEmis>
                            <procEmi>1</procEmi>
                            <cStat>100</cStat>
                            <dhProc><%= Agora() %></dhProc>
                            <nDFSe><%= fNDFSe %></nDFSe>
                            <emit>
                                <%= New XElement(XName.Get(If(lCPF, "CPF", "CNPJ"), NsNFSe), lEmitente) %>
                                <%= If(Campo(lPrest, "IM", NsNFSe) = "", Nothing, <IM><%= Campo(lPrest, "IM", NsNFSe) %></IM>) %>
                                <xNome><%= lCadastro(0) %></xNome>
                                <enderNac>
                                    <xLgr><%= lCadastro(1) %></xLgr>
                                    <nro><%= lCadastro(2) %></nro>
                                    <xBairro><%= lCadastro(3) %></xBairro>
                                    <cMun><%= lCadastro(4) %></cMun>
                                    <UF><%= lCadastro(5) %></UF>
                                    <CEP><%= lCadastro(6) %></CEP>
                                </enderNac>
                                <%= If(Campo(lPrest, "fone", NsNFSe) = "", Nothing, <fone><%= Campo(lPrest, "fone", NsNFSe) %></fone>) %>
                                <%= If(Campo(lPrest, "email", NsNFSe) = "", Nothing, <email><%= Campo(lPrest, "email", NsNFSe) %></email>) %>
                            </emit>
                            <valores>
                                <vBC><%= Decimal2(lBase) %></vBC>
                                <%= If(lAliquota > 0, <pAliqAplic><%= Decimal2(lAliquota) %></pAliqAplic>, Nothing) %>
                                <%= If(lAliquota > 0, <vISSQN><%= Decimal2(lISSQN) %></vISSQN>, Nothing) %>
                                <vTotalRet><%= Decimal2(lRetido) %></vTotalRet>
                                <vLiq><%= Decimal2(lServico - lDesconto - lRetido) %></vLiq>
                            </valores>
                        </infNFSe>
                    </NFSe>
        Dim lXml = lNFSe.ToString(SaveOptions.DisableFormatting)
        ' The DPS goes in verbatim, its signature with it.
        lXml = lXml.Replace("</infNFSe>", lDoc.DocumentElement.OuterXml & "</infNFSe>")
        Dim lNota As New NFSeEmitida With {.Chave = lChave, .TpAmb = lTpAmb, .Emitente = lEmitente, .Xml = lXml,
                                           .Tomador = Documento(Filho(lInf, "toma", NsNFSe)), .Intermediario = Documento(Filho(lInf, "interm", NsNFSe))}
        fNotas(lChave) = lNota
        fDPS.Add(lId)
        Publicar(lChave, "NFSE", Nothing, lXml, {lNota.Emitente, lNota.Tomador, lNota.Intermediario})
        byResposta = New JObject From {{"tipoAmbiente", CInt(Val(lTpAmb))}, {"versaoAplicativo", VerAplic}, {"dataHoraProcessamento", Agora()},
                                       {"idDps", lId}, {"chaveAcesso", lChave}, {"nfseXmlGZipB64", Compactar(lXml)}}
        Return 201
    End Function

    ''' <summary>GET /nfse/{chave}: the NFS-e (200), or 404; with cnpjConsulta only for its parties.</summary>
    Private Shared Function ConsultarNFSe(byChave As String, byConsulta As String, ByRef byResposta As JObject) As Integer
        Dim lNota As NFSeEmitida = Nothing
        If Not fNotas.TryGetValue(byChave, lNota) OrElse (Not String.IsNullOrEmpty(byConsulta) AndAlso Not {lNota.Emitente, lNota.Tomador, lNota.Intermediario}.Contains(byConsulta)) Then
            Return Falha(404, "E2001", "NFS-e nao encontrada", False, byResposta)
        End If
        byResposta = New JObject From {{"tipoAmbiente", CInt(Val(lNota.TpAmb))}, {"versaoAplicativo", VerAplic}, {"dataHoraProcessamento", Agora()},
                                       {"chaveAcesso", lNota.Chave}, {"nfseXmlGZipB64", Compactar(lNota.Xml)}}
        Return 200
    End Function

    ''' <summary>
    ''' POST /nfse/{chave}/eventos: the signed pedRegEvento of an NFS-e the stand-in issued, by the
    ''' party the event belongs to (issuer: cancellation and provider's events; taker; intermediary),
    ''' once per type. Registered: 201 with the event; otherwise 400 with the errors under "erro".
    ''' </summary>
    Private Shared Function RegistrarEvento(byChave As String, byCorpo As String, ByRef byResposta As JObject) As Integer
        Dim lDoc = Descompactar(JObject.Parse(byCorpo).Value(Of String)("pedidoRegistroEventoXmlGZipB64"))
        Dim lInf = Filho(lDoc.DocumentElement, "infPedReg", NsNFSe)
        Dim lId = lInf.GetAttribute("Id")
        Dim lDetalhe = lInf.ChildNodes.OfType(Of XmlElement).FirstOrDefault(Function(e) e.LocalName.Length = 7 AndAlso e.LocalName.StartsWith("e"))
        Dim lTipo = If(lDetalhe Is Nothing, "", lDetalhe.LocalName.Substring(1))
        Dim lAutor = Campo(lInf, "CNPJAutor", NsNFSe) & Campo(lInf, "CPFAutor", NsNFSe)
        Dim lNota As NFSeEmitida = Nothing
        Dim lErros As New JArray
        Dim lDigest As String = ""
        Dim lAssinatura = ConferirAssinatura(lDoc.DocumentElement, lId, lDigest)
        If lAssinatura <> 0 Then lErros.Add(Erro("E" & lAssinatura, Motivo(lAssinatura), "Assinatura do pedido de registro de evento"))
        If Campo(lInf, "chNFSe", NsNFSe) <> byChave OrElse Not fNotas.TryGetValue(byChave, lNota) Then
            lErros.Add(Erro("E1800", "Chave de acesso da NFS-e inexistente", byChave))
        ElseIf Not lId.StartsWith("PRE" & byChave & lTipo) Then
            lErros.Add(Erro("E1803", "Identificador do pedido de registro de evento invalido", lId))
        Else
            Dim lParte As String
            Select Case lTipo
                Case "101101", "105102", "202201", "202205" : lParte = lNota.Emitente
                Case "203202", "203206" : lParte = lNota.Tomador
                Case "204203", "204207" : lParte = lNota.Intermediario
                Case Else : lParte = Nothing
            End Select
            If lParte Is Nothing Then
                lErros.Add(Erro("E1801", "Tipo de evento invalido", lTipo))
            ElseIf lParte = "" OrElse lParte <> lAutor Then
                lErros.Add(Erro("E1840", "Autor do evento diverge da parte da NFS-e a que o evento cabe", lAutor))
            ElseIf lNota.Eventos.Any(Function(e) e.Key = lTipo OrElse e.Key = "101101" OrElse e.Key = "105102") Then
                lErros.Add(Erro("E1830", "Evento ja registrado ou NFS-e cancelada", lTipo))
            End If
        End If
        If lErros.Count > 0 Then
            byResposta = New JObject From {{"tipoAmbiente", CInt(Val(Campo(lInf, "tpAmb", NsNFSe)))}, {"versaoAplicativo", VerAplic}, {"dataHoraProcessamento", Agora()}, {"erro", lErros}}
            Return 400
        End If

        fNDFSe += 1
        Dim lEvento = "<evento xmlns=""" & NsNFSe & """ versao=""1.00""><infEvento Id=""EVT" & byChave & lTipo & "001""><verAplic>" & VerAplic & "</verAplic><ambGer>2</ambGer>" &
                      "<nSeqEvento>1</nSeqEvento><dhProc>" & Agora() & "</dhProc><nDFe>" & fNDFSe & "</nDFe>" & lDoc.DocumentElement.OuterXml & "</infEvento></evento>"
        lNota.Eventos.Add(New KeyValuePair(Of String, String)(lTipo, lEvento))
        Publicar(byChave, "EVENTO", TipoEventoADN(lTipo), lEvento, {lNota.Emitente, lNota.Tomador, lNota.Intermediario})
        byResposta = New JObject From {{"tipoAmbiente", CInt(Val(lNota.TpAmb))}, {"versaoAplicativo", VerAplic}, {"dataHoraProcessamento", Agora()}, {"eventoXmlGZipB64", Compactar(lEvento)}}
        Return 201
    End Function

    ''' <summary>
    ''' GET /nfse/{chave}/eventos/{tipo}/{seq}: the event as a list of one, its file as Base64 of the
    ''' Base64 text of the gzip (as the service sends it); 404 when there is none.
    ''' </summary>
    Private Shared Function ConsultarEvento(byChave As String, byTipo As String, bySequencia As Integer, ByRef byResposta As JObject) As Integer
        Dim lNota As NFSeEmitida = Nothing
        Dim lEventos = If(fNotas.TryGetValue(byChave, lNota), lNota.Eventos.Where(Function(e) e.Key = byTipo).ToList(), New List(Of KeyValuePair(Of String, String)))
        If bySequencia < 1 OrElse bySequencia > lEventos.Count Then Return Falha(404, "E2002", "Evento nao encontrado", False, byResposta)
        Dim lArquivo = Convert.ToBase64String(Encoding.ASCII.GetBytes(Compactar(lEventos(bySequencia - 1).Value)))
        byResposta = New JObject From {{"eventos", New JArray(New JObject From {{"chaveAcesso", byChave}, {"tipoEvento", CLng(byTipo)}, {"numeroPedidoRegistroEvento", bySequencia},
                                                                                   {"dataHoraRecebimento", Agora()}, {"arquivoXml", lArquivo}})}}
        Return 200
    End Function

    ''' <summary>
    ''' GET /contribuintes/DFe/{NSU}: up to 50 documents of the CNPJ/CPF after that NSU (or that NSU
    ''' alone with Lote=false), or NENHUM_DOCUMENTO_LOCALIZADO.
    ''' </summary>
    Private Shared Function Distribuicao(byNSU As Long, byConsulta As String, bySoEste As Boolean, ByRef byResposta As JObject) As Integer
        ' This stub reads no client certificate, so without cnpjConsulta the query string gives
        ' Nothing. No document's Interessados contains Nothing, so the answer is
        ' NENHUM_DOCUMENTO_LOCALIZADO. The national ADN instead answers for the CNPJ/CPF of the
        ' certificate the request was made with.
        Dim lDocumentos = fFeed.Where(Function(d) If(bySoEste, d.NSU = byNSU, d.NSU > byNSU) AndAlso d.Interessados.Contains(byConsulta)).Take(50).ToList()
        Dim lLote As New JArray
        For Each lDocumento In lDocumentos
            lLote.Add(New JObject From {{"NSU", lDocumento.NSU}, {"ChaveAcesso", lDocumento.Chave}, {"TipoDocumento", lDocumento.Tipo}, {"TipoEvento", lDocumento.TipoEvento},
                                        {"ArquivoXml", Compactar(lDocumento.Xml)}, {"DataHoraGeracao", lDocumento.DataHora}})
        Next
        ' TipoAmbiente is always "2" here, whatever tpAmb the listed documents were issued with.
        ' The SEFIN answers above echo the tpAmb of the DPS or NFS-e instead.
        byResposta = New JObject From {{"StatusProcessamento", If(lLote.Count > 0, "DOCUMENTOS_LOCALIZADOS", "NENHUM_DOCUMENTO_LOCALIZADO")},
                                       {"LoteDFe", If(lLote.Count > 0, lLote, Nothing)}, {"Alertas", New JArray}, {"Erros", New JArray},
                                       {"TipoAmbiente", "2"}, {"VersaoAplicativo", VerAplic}, {"DataHoraProcessamento", Agora()}}
        Return 200
    End Function

    Private Shared Sub Publicar(byChave As String, byTipo As String, byTipoEvento As String, byXml As String, byInteressados As String())
        fNSU += 1
        fFeed.Add(New DocumentoADN With {.NSU = fNSU, .Chave = byChave, .Tipo = byTipo, .TipoEvento = byTipoEvento, .Xml = byXml,
                                         .DataHora = Now.ToString("yyyy-MM-ddTHH:mm:ss.fff"), .Interessados = byInteressados.Where(Function(d) d <> "").ToArray()})
    End Sub

    ''' <summary>The ADN name of an event type.</summary>
    Private Shared Function TipoEventoADN(byTipo As String) As String
        Select Case byTipo
            Case "101101" : Return "CANCELAMENTO"
            Case "105102" : Return "CANCELAMENTO_POR_SUBSTITUICAO"
            Case "202201" : Return "CONFIRMACAO_PRESTADOR"
            Case "202205" : Return "REJEICAO_PRESTADOR"
            Case "203202" : Return "CONFIRMACAO_TOMADOR"
            Case "203206" : Return "REJEICAO_TOMADOR"
            Case "204203" : Return "CONFIRMACAO_INTERMEDIARIO"
        End Select
        Return "REJEICAO_INTERMEDIARIO"
    End Function

    ''' <summary>Error answer; the NFS-e services give a list ("erros"/"erro"), the look-ups one object.</summary>
    Private Shared Function Falha(byStatus As Integer, byCodigo As String, byDescricao As String, byLista As Boolean, ByRef byResposta As JObject) As Integer
        Dim lErro = Erro(byCodigo, byDescricao, "")
        byResposta = New JObject From {{"dataHoraProcessamento", Agora()}, {"erro", If(byLista, CType(New JArray(lErro), JToken), lErro)}}
        Return byStatus
    End Function

    Private Shared Function Erro(byCodigo As String, byDescricao As String, byComplemento As String) As JObject
        Return New JObject From {{"Codigo", byCodigo}, {"Descricao", byDescricao}, {"Complemento", byComplemento}}
    End Function

    ''' <summary>
    ''' The issuer's registry entry (Dados/CNC.txt beside the program): name, street, number,
    ''' district, municipality, UF, CEP; Nothing for a document not registered.
    ''' </summary>
    Private Shared Function Cadastro(byDocumento As String) As String()
        ' Dados/CNC.txt is read from disk again on every emission, so edits to it count without a
        ' restart. If the file is missing, the exception reaches the Catch in Atender and the DPS
        ' gets a 400 E999 answer instead of E0120. The national service checks the provider
        ' against its own registry instead.
        Dim lArquivo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dados", "CNC.txt")
        Return File.ReadAllLines(lArquivo, Encoding.UTF8).Where(Function(l) Not l.StartsWith("#")).Select(Function(l) l.Split(";"c)).
            FirstOrDefault(Function(c) c.Length = 8 AndAlso c(0) = byDocumento)?.Skip(1).ToArray()
    End Function

    ''' <summary>Name of the municipalities the stand-in knows; any other shows its IBGE code.</summary>
    Private Shared Function NomeMunicipio(byMunicipio As String) As String
        ' Only these two IBGE codes get a name in this stub. For any other municipality, xLocEmi,
        ' xLocPrestacao and xLocIncid carry the bare seven-digit code, while the national service
        ' writes the municipality's name in those fields.
        Select Case byMunicipio
            Case "3550308" : Return "Sao Paulo"
            Case "3304557" : Return "Rio de Janeiro"
        End Select
        Return byMunicipio
    End Function

    Private Shared Function Numero(byPai As XmlElement, byNome As String) As Decimal
        Dim lTexto = Campo(byPai, byNome, NsNFSe)
        Return If(lTexto = "", 0D, Decimal.Parse(lTexto, CultureInfo.InvariantCulture))
    End Function

    Private Shared Function Decimal2(byValor As Decimal) As String
        Return byValor.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>CNPJ or CPF of a party element, or "".</summary>
    Private Shared Function Documento(byParte As XmlElement) As String
        Return Campo(byParte, "CNPJ", NsNFSe) & Campo(byParte, "CPF", NsNFSe)
    End Function

End Class
