' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' the national NF-e DF-e distribution (distDFeInt 1.01) for an interested CNPJ/CPF, the
' manifestation rules of the recipient's events, and the accountants' CT-e situation query.
' The feed of a party holds the notes this stand-in authorised to it as recipient, with their
' events, and the documents of the data file Dados/distribuicao.xml, each with its NSU.

''' <summary>One document of a party's feed: its NSU, key, schema name and content.</summary>
Friend Class DocumentoDFe
    Public NSU As Long
    Public Chave, Schema As String
    Public Conteudo As XElement
End Class

Partial Public Class ServicosNFe

    ' Per party (14 digits): its documents in NSU order (NSU = position + 1).
    Private Shared ReadOnly Feeds As New Dictionary(Of String, List(Of DocumentoDFe))
    ' "party|what" of every document already in a feed, so a later pass adds only what is new.
    Private Shared ReadOnly Publicados As New HashSet(Of String)
    Private Shared fArquivoLido As Boolean
    Private Const MaximoPorLote As Integer = 50

    ''' <summary>distDFeInt: 138 with up to 50 docZip after ultNSU (or the key's document), 137 when none, 589 past the end.</summary>
    Private Shared Function DistribuicaoDFe(byPedido As XmlElement) As XElement
        AtualizarFeeds()
        Dim lFeed As List(Of DocumentoDFe) = Nothing
        If Not Feeds.TryGetValue(Documento(byPedido), lFeed) Then lFeed = New List(Of DocumentoDFe)
        Dim lMaximo As Long = lFeed.Count, lUltimo As Long = lMaximo
        Dim lDocumentos As New List(Of DocumentoDFe)
        Dim lStat As Integer

        If Filho(byPedido, "consChNFe") IsNot Nothing Then
            ' The fullest document of the key the party may see: the note before its summary.
            Dim lChave = Campo(byPedido, "chNFe")
            Dim lDoc = lFeed.LastOrDefault(Function(d) d.Chave = lChave AndAlso d.Schema.StartsWith("procNFe"))
            If lDoc Is Nothing Then lDoc = lFeed.LastOrDefault(Function(d) d.Chave = lChave AndAlso d.Schema.StartsWith("resNFe"))
            If lDoc IsNot Nothing Then lDocumentos.Add(lDoc)
        Else
            Dim lDe = CLng(Val(Campo(byPedido, "ultNSU")))
            If lDe > lMaximo Then
                lStat = 589
            Else
                lDocumentos = lFeed.Where(Function(d) d.NSU > lDe).Take(MaximoPorLote).ToList()
                If lDocumentos.Count > 0 Then lUltimo = lDocumentos.Last().NSU
            End If
        End If
        If lStat = 0 Then lStat = If(lDocumentos.Count > 0, 138, 137)

        Return <retDistDFeInt versao="1.01">
                   <tpAmb><%= Campo(byPedido, "tpAmb") %></tpAmb>
                   <verAplic><%= VerAplic %></verAplic>
                   <cStat><%= lStat %></cStat>
                   <xMotivo><%= If(lStat = 138, "Documento localizado", If(lStat = 137, "Nenhum documento localizado", "Rejeicao: O numero maximo de NSU informado e superior ao maior NSU da base de dados")) %></xMotivo>
                   <dhResp><%= Agora() %></dhResp>
                   <ultNSU><%= lUltimo.ToString("000000000000000") %></ultNSU>
                   <maxNSU><%= lMaximo.ToString("000000000000000") %></maxNSU>
                   <%= If(lDocumentos.Count = 0, Nothing,
                       <loteDistDFeInt>
                           <%= lDocumentos.Select(Function(d) <docZip NSU=<%= d.NSU.ToString("000000000000000") %> schema=<%= d.Schema %>><%= Compactar(d.Conteudo.ToString(SaveOptions.DisableFormatting)) %></docZip>) %>
                       </loteDistDFeInt>) %>
               </retDistDFeInt>
    End Function

    ''' <summary>
    ''' Adds to the feeds what happened since the last query: the data file once, then for each
    ''' note with a recipient its summary, its events and, once the recipient acknowledged it
    ''' (210200 or 210210), the full note. The issuer's events other than the cancellation reach
    ''' the recipient as a summary (resEvento) until then.
    ''' </summary>
    Private Shared Sub AtualizarFeeds()
        If Not fArquivoLido Then
            fArquivoLido = True
            Dim lArquivo = Path.Combine(Path.GetDirectoryName(GetType(ServicosNFe).Assembly.Location), "Dados", "distribuicao.xml")
            If File.Exists(lArquivo) Then
                Dim lPosicao = 0
                For Each lDoc In XElement.Load(lArquivo).Elements(XName.Get("documento", ""))
                    Dim lConteudo = lDoc.Elements().First()
                    Dim lChave = If(lConteudo.Descendants(XName.Get("chNFe", NsNFe)).FirstOrDefault()?.Value, Mid(lConteudo.Descendants(XName.Get("infNFe", NsNFe)).First().@Id, 4))
                    lPosicao += 1
                    Publicar(lDoc.@destinatario, "arquivo|" & lPosicao, lDoc.@schema, lChave, lConteudo)
                Next
            End If
        End If
        For Each lNota In Notas.Values.OrderBy(Function(n) n.Autorizacao)
            If String.IsNullOrEmpty(lNota.Destinatario) Then Continue For
            Dim lParte = lNota.Destinatario.PadLeft(14, "0"c)
            Dim lNFe = XElement.Parse(lNota.XmlNFe)
            Publicar(lParte, "res|" & lNota.Chave, "resNFe_v1.01.xsd", lNota.Chave, ResumoNFe(lNota, lNFe))
            Dim lCiencia = lNota.Eventos.Any(Function(e) {"210200", "210210"}.Contains(e.Descendants(XName.Get("tpEvento", NsNFe)).First().Value))
            For Each lEvento In lNota.Eventos
                Dim lInf = lEvento.Descendants(XName.Get("infEvento", NsNFe)).First()
                Dim lQual = lInf.@Id
                Dim lTipo = lInf.Element(XName.Get("tpEvento", NsNFe)).Value
                If lCiencia OrElse lTipo.StartsWith("2102") OrElse lTipo = "110111" Then
                    Publicar(lParte, "ev|" & lQual, "procEventoNFe_v1.00.xsd", lNota.Chave, lEvento)
                ElseIf Not Publicados.Contains(lParte & "|ev|" & lQual) Then
                    Publicar(lParte, "resev|" & lQual, "resEvento_v1.01.xsd", lNota.Chave, ResumoEvento(lEvento))
                End If
            Next
            If lCiencia Then
                Publicar(lParte, "proc|" & lNota.Chave, "procNFe_v4.00.xsd", lNota.Chave,
                         <nfeProc versao="4.00"><%= lNFe %><%= lNota.ProtNFe %></nfeProc>)
            End If
        Next
    End Sub

    Private Shared Sub Publicar(byParte As String, byQual As String, bySchema As String, byChave As String, byConteudo As XElement)
        If Not Publicados.Add(byParte & "|" & byQual) Then Return
        If Not Feeds.ContainsKey(byParte) Then Feeds(byParte) = New List(Of DocumentoDFe)
        Feeds(byParte).Add(New DocumentoDFe With {.NSU = Feeds(byParte).Count + 1, .Chave = byChave, .Schema = bySchema, .Conteudo = byConteudo})
    End Sub

    Private Shared Function ResumoNFe(byNota As NotaRegistrada, byNFe As XElement) As XElement
        Dim lValor = Function(byNome As String) byNFe.Descendants(XName.Get(byNome, NsNFe)).FirstOrDefault()?.Value
        Dim lEmitente = byNFe.Descendants(XName.Get("emit", NsNFe)).First()
        Return <resNFe versao="1.01">
                   <chNFe><%= byNota.Chave %></chNFe>
                   <%= lEmitente.Element(XName.Get(If(lEmitente.Element(XName.Get("CNPJ", NsNFe)) Is Nothing, "CPF", "CNPJ"), NsNFe)) %>
                   <xNome><%= lEmitente.Element(XName.Get("xNome", NsNFe)).Value %></xNome>
                   <IE><%= lEmitente.Element(XName.Get("IE", NsNFe))?.Value %></IE>
                   <dhEmi><%= lValor("dhEmi") %></dhEmi>
                   <tpNF><%= lValor("tpNF") %></tpNF>
                   <vNF><%= lValor("vNF") %></vNF>
                   <digVal><%= byNota.DigVal %></digVal>
                   <dhRecbto><%= byNota.DhRecbto %></dhRecbto>
                   <nProt><%= byNota.NProt %></nProt>
                   <cSitNFe><%= If(byNota.Cancelamento = 0, 1, 3) %></cSitNFe>
               </resNFe>
    End Function

    Private Shared Function ResumoEvento(byProcEvento As XElement) As XElement
        Dim lPedido = byProcEvento.Descendants(XName.Get("infEvento", NsNFe)).First()
        Dim lRetorno = byProcEvento.Descendants(XName.Get("infEvento", NsNFe)).Last()
        Dim lValor = Function(byNo As XElement, byNome As String) byNo.Element(XName.Get(byNome, NsNFe))?.Value
        Return <resEvento versao="1.01">
                   <cOrgao><%= lValor(lPedido, "cOrgao") %></cOrgao>
                   <%= lPedido.Element(XName.Get(If(lPedido.Element(XName.Get("CNPJ", NsNFe)) Is Nothing, "CPF", "CNPJ"), NsNFe)) %>
                   <chNFe><%= lValor(lPedido, "chNFe") %></chNFe>
                   <dhEvento><%= lValor(lPedido, "dhEvento") %></dhEvento>
                   <tpEvento><%= lValor(lPedido, "tpEvento") %></tpEvento>
                   <nSeqEvento><%= lValor(lPedido, "nSeqEvento") %></nSeqEvento>
                   <xEvento><%= lValor(lRetorno, "xEvento") %></xEvento>
                   <dhRecbto><%= lValor(lRetorno, "dhRegEvento") %></dhRecbto>
                   <nProt><%= lValor(lRetorno, "nProt") %></nProt>
               </resEvento>
    End Function

    ''' <summary>
    ''' 650 when a recipient's manifestation conflicts with one it registered before: a second
    ''' conclusive one (210200, 210220, 210240) of another kind, or a 210210 after one.
    ''' </summary>
    Private Shared Function ManifestacaoConflitante(byNota As NotaRegistrada, byTipo As String) As Boolean
        Dim lConclusivas = {"210200", "210220", "210240"}
        Dim lAnteriores = byNota.Eventos.Select(Function(e) e.Descendants(XName.Get("tpEvento", NsNFe)).First().Value).Where(Function(t) lConclusivas.Contains(t)).ToList()
        Return lAnteriores.Any(Function(t) t <> byTipo)
    End Function

    ''' <summary>consSitCTe (the accountants' CT-e query): 236 for a key with a wrong check digit, else 217, as this stand-in authorises no CT-e.</summary>
    Private Shared Function ConsultaSituacaoCTe(byPedido As XmlElement) As XElement
        Dim lChave = Campo(byPedido, "chCTe", byPedido.NamespaceURI)
        Dim lStat = If(ChaveValida(lChave), 217, 236)
        Return <retConsSitCTe xmlns="http://www.portalfiscal.inf.br/cte" versao="4.00">
                   <tpAmb><%= Campo(byPedido, "tpAmb", byPedido.NamespaceURI) %></tpAmb>
                   <verAplic><%= VerAplic %></verAplic>
                   <cStat><%= lStat %></cStat>
                   <xMotivo><%= Motivo(lStat).Replace("NF-e", "CT-e") %></xMotivo>
                   <cUF><%= Left(lChave, 2) %></cUF>
               </retConsSitCTe>
    End Function

End Class
