' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' NF-e/NFC-e 4.00 status, authorisation, receipt and situation services, computed from the request
' as the public manual (MOC 7.0) describes.

''' <summary>
''' Answers one fiscal message (the element inside nfeDadosMsg) with the authority's reply
''' element, or Nothing when the message is not one of these services.
''' </summary>
Partial Public Class ServicosNFe

    Public Shared Function Processar(byMensagem As XmlElement) As XElement
        If byMensagem IsNot Nothing AndAlso byMensagem.LocalName = "consSitCTe" Then Return ConsultaSituacaoCTe(byMensagem)
        If byMensagem Is Nothing OrElse byMensagem.NamespaceURI <> NsNFe Then Return Nothing
        SyncLock Trava
            Select Case byMensagem.LocalName
                Case "consStatServ" : Return StatusServico(byMensagem)
                Case "enviNFe" : Return Autorizacao(byMensagem)
                Case "consReciNFe" : Return RetornoAutorizacao(byMensagem)
                Case "consSitNFe" : Return ConsultaSituacao(byMensagem)
                Case "inutNFe" : Return Inutilizacao(byMensagem)
                Case "envEvento" : Return RecepcaoEvento(byMensagem)
                Case "ConsCad" : Return ConsultaCadastro(byMensagem)
                Case "distDFeInt" : Return DistribuicaoDFe(byMensagem)
                Case "consGTIN" : Return ConsultaGTIN(byMensagem)
            End Select
        End SyncLock
        Return Nothing
    End Function

    Private Shared Function StatusServico(byPedido As XmlElement) As XElement
        ' A fixed reply, 107 with tMed 1; the real service can report a stopped service and gives
        ' its measured average time.
        Return <retConsStatServ versao="4.00">
                   <tpAmb><%= Campo(byPedido, "tpAmb") %></tpAmb>
                   <verAplic><%= VerAplic %></verAplic>
                   <cStat>107</cStat>
                   <xMotivo><%= Motivo(107) %></xMotivo>
                   <cUF><%= Campo(byPedido, "cUF") %></cUF>
                   <dhRecbto><%= Agora() %></dhRecbto>
                   <tMed>1</tMed>
               </retConsStatServ>
    End Function

    ''' <summary>enviNFe: each NFe is checked and authorised; indSinc=1 answers at once (104), 0 gives a receipt (103).</summary>
    Private Shared Function Autorizacao(byLote As XmlElement) As XElement
        Dim lNotas = byLote.ChildNodes.OfType(Of XmlElement).Where(Function(e) e.LocalName = "NFe" AndAlso e.NamespaceURI = NsNFe).ToList()
        Dim lSincrono = Campo(byLote, "indSinc") = "1"
        Dim lInfNFe = Filho(If(lNotas.FirstOrDefault(), byLote), "infNFe")
        Dim lCUF = Campo(lInfNFe, "cUF"), lTpAmb = Campo(lInfNFe, "tpAmb")
        Dim lStat = If(lNotas.Count = 0 OrElse Campo(byLote, "idLote") = "", 225, If(lSincrono AndAlso lNotas.Count > 1, 452, If(lSincrono, 104, 103)))
        Dim lRecibo As String = Nothing
        ' The stub checks and registers every note of an indSinc=0 lot at reception, so
        ' consReciNFe only replays the stored protocols. The real service processes the lot
        ' afterwards and can answer 105 (lot in processing), a code this stub never returns.
        If lStat = 103 Then
            lRecibo = NovoRecibo(lCUF)
            Dim lLote As New LoteRecebido With {.CUF = lCUF}
            For Each lNota In lNotas
                lLote.Protocolos.Add(AutorizarNota(lNota))
            Next
            Lotes(lRecibo) = lLote
        End If
        Return <retEnviNFe versao="4.00">
                   <tpAmb><%= lTpAmb %></tpAmb>
                   <verAplic><%= VerAplic %></verAplic>
                   <cStat><%= lStat %></cStat>
                   <xMotivo><%= Motivo(lStat) %></xMotivo>
                   <cUF><%= lCUF %></cUF>
                   <dhRecbto><%= Agora() %></dhRecbto>
                   <%= If(lStat = 103, <infRec><nRec><%= lRecibo %></nRec><tMed>1</tMed></infRec>, Nothing) %>
                   <%= If(lStat = 104, AutorizarNota(lNotas(0)), Nothing) %>
               </retEnviNFe>
    End Function

    ''' <summary>Checks one NFe in the manual's order and returns its protNFe (cStat 100 or the rejection).</summary>
    Private Shared Function AutorizarNota(byNFe As XmlElement) As XElement
        ' Unlike the real authority, which first validates the message against the NF-e schema and
        ' rejects with 225, this stub checks only the signature, the key, voided ranges and
        ' duplicates.
        Dim lInf = Filho(byNFe, "infNFe")
        Dim lId = If(lInf Is Nothing, "", lInf.GetAttribute("Id"))
        Dim lChave = If(lId.StartsWith("NFe"), lId.Substring(3), lId)
        Dim lTpAmb = Campo(lInf, "tpAmb")
        Dim lDigest As String = ""
        Dim lStat = ConferirAssinatura(byNFe, lId, lDigest)
        Dim lMotivo As String = Nothing
        Dim lEmitente = Documento(Filho(lInf, "emit"))
        Dim lModelo = Campo(lInf, "mod"), lSerie = Campo(lInf, "serie"), lNumero = Campo(lInf, "nNF")

        If lStat = 0 AndAlso (Not ChaveValida(lChave) OrElse Campo(lInf, "cDV") <> lChave.Substring(43)) Then lStat = 253
        If lStat = 0 Then
            ' The key must be the concatenation of the fields it summarises.
            Dim lEmissao = Campo(lInf, "dhEmi")
            Dim lMontada = Campo(lInf, "cUF").PadLeft(2, "0"c) & If(lEmissao.Length >= 7, lEmissao.Substring(2, 2) & lEmissao.Substring(5, 2), "") &
                           lEmitente & lModelo & lSerie.PadLeft(3, "0"c) & lNumero.PadLeft(9, "0"c) & Campo(lInf, "tpEmis") & Campo(lInf, "cNF").PadLeft(8, "0"c)
            If lMontada <> lChave.Substring(0, 43) Then lStat = 502
        End If
        Dim lNumeroInt = Val(lNumero)
        If lStat = 0 AndAlso Faixas.Any(Function(f) f.Emitente = lEmitente AndAlso f.Modelo = lModelo AndAlso f.Serie = Val(lSerie) AndAlso lNumeroInt >= f.Inicio AndAlso lNumeroInt <= f.Fim) Then lStat = 206
        If lStat = 0 Then
            Dim lExistente As NotaRegistrada = Nothing
            If Notas.TryGetValue(lChave, lExistente) Then
                lStat = 204
                lMotivo = "Rejeicao: Duplicidade de NF-e [nProt:" & lExistente.NProt & "][dhAut:" & lExistente.DhRecbto & "]"
            Else
                lExistente = Notas.Values.FirstOrDefault(Function(n) n.Emitente = lEmitente AndAlso n.Modelo = lModelo AndAlso Val(n.Serie) = Val(lSerie) AndAlso Val(n.Numero) = lNumeroInt)
                If lExistente IsNot Nothing Then
                    lStat = 539
                    lMotivo = "Rejeicao: Duplicidade de NF-e, com diferenca na Chave de Acesso [chNFe:" & lExistente.Chave & "][nProt:" & lExistente.NProt & "][dhAut:" & lExistente.DhRecbto & "]"
                End If
            End If
        End If
        If lStat <> 0 Then Return ProtNFe(lTpAmb, lChave, Agora(), Nothing, lDigest, lStat, If(lMotivo, Motivo(lStat)))

        Dim lDest = Filho(lInf, "dest")
        Dim lNota As New NotaRegistrada With {
            .Chave = lChave, .TpAmb = lTpAmb, .Emitente = lEmitente, .Modelo = lModelo, .Serie = lSerie, .Numero = lNumero,
            .NProt = NovoProtocolo(Campo(lInf, "cUF")), .DhRecbto = Agora(), .DigVal = lDigest, .Autorizacao = Now,
            .Destinatario = If(Campo(lDest, "CNPJ") <> "", Campo(lDest, "CNPJ"), Campo(lDest, "CPF")), .EmailDestinatario = Campo(lDest, "email"), .XmlNFe = byNFe.OuterXml}
        lNota.ProtNFe = ProtNFe(lTpAmb, lChave, lNota.DhRecbto, lNota.NProt, lDigest, 100, Motivo(100))
        ' The note is kept only in memory for the process, so a restart forgets every
        ' authorisation, cancellation and voided range. The real service still answers 204 or 539
        ' for those notes after any restart.
        Notas(lChave) = lNota
        Return lNota.ProtNFe
    End Function

    Private Shared Function ProtNFe(byTpAmb As String, byChave As String, byDhRecbto As String, byNProt As String, byDigVal As String, byStat As Integer, byMotivo As String) As XElement
        Return <protNFe versao="4.00">
                   <infProt>
                       <tpAmb><%= byTpAmb %></tpAmb>
                       <verAplic><%= VerAplic %></verAplic>
                       <chNFe><%= byChave %></chNFe>
                       <dhRecbto><%= byDhRecbto %></dhRecbto>
                       <%= If(String.IsNullOrEmpty(byNProt), Nothing, <nProt><%= byNProt %></nProt>) %>
                       <%= If(String.IsNullOrEmpty(byDigVal), Nothing, <digVal><%= byDigVal %></digVal>) %>
                       <cStat><%= byStat %></cStat>
                       <xMotivo><%= byMotivo %></xMotivo>
                   </infProt>
               </protNFe>
    End Function

    ''' <summary>consReciNFe: the protNFe of every note of the lot, or 106 for an unknown receipt.</summary>
    Private Shared Function RetornoAutorizacao(byPedido As XmlElement) As XElement
        Dim lRecibo = Campo(byPedido, "nRec")
        Dim lLote As LoteRecebido = Nothing
        ' Any receipt issued in this process answers 104 at once, since its lot was processed at
        ' reception; the real service may still be processing it.
        Dim lStat = If(Lotes.TryGetValue(lRecibo, lLote), 104, 106)
        Return <retConsReciNFe versao="4.00">
                   <tpAmb><%= Campo(byPedido, "tpAmb") %></tpAmb>
                   <verAplic><%= VerAplic %></verAplic>
                   <nRec><%= lRecibo %></nRec>
                   <cStat><%= lStat %></cStat>
                   <xMotivo><%= Motivo(lStat) %></xMotivo>
                   <cUF><%= If(lLote Is Nothing, Left(lRecibo, 2), lLote.CUF) %></cUF>
                   <dhRecbto><%= Agora() %></dhRecbto>
                   <%= If(lLote Is Nothing, Nothing, lLote.Protocolos) %>
               </retConsReciNFe>
    End Function

    ''' <summary>consSitNFe: 100 with protNFe, 101/151 when cancelled, plus every procEventoNFe; 217 when unknown.</summary>
    Private Shared Function ConsultaSituacao(byPedido As XmlElement) As XElement
        Dim lChave = Campo(byPedido, "chNFe")
        Dim lNota As NotaRegistrada = Nothing
        Dim lStat As Integer
        If Not ChaveValida(lChave) Then
            lStat = 236
        ElseIf Not Notas.TryGetValue(lChave, lNota) Then
            lStat = 217
        Else
            lStat = If(lNota.Cancelamento = 0, 100, If(lNota.Cancelamento = 155, 151, 101))
        End If
        Return <retConsSitNFe versao="4.00">
                   <tpAmb><%= Campo(byPedido, "tpAmb") %></tpAmb>
                   <verAplic><%= VerAplic %></verAplic>
                   <cStat><%= lStat %></cStat>
                   <xMotivo><%= Motivo(lStat) %></xMotivo>
                   <cUF><%= Left(lChave, 2) %></cUF>
                   <dhRecbto><%= Agora() %></dhRecbto>
                   <chNFe><%= lChave %></chNFe>
                   <%= If(lNota Is Nothing, Nothing, lNota.ProtNFe) %>
                   <%= If(lNota Is Nothing, Nothing, lNota.Eventos) %>
               </retConsSitNFe>
    End Function

End Class
