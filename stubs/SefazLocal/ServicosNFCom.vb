' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' NFCom 1.00 reception, situation query, events (cancellation) and status, computed from the
' request as the public NFCom manual (MOC NFCom) describes.
Imports <xmlns="http://www.portalfiscal.inf.br/nfcom">

''' <summary>
''' Answers the NFCom services, kept apart from the NF-e notes: the reception parameter carries the
''' signed NFCom as Base64 of its gzip, the others carry the message itself.
''' </summary>
Public Class ServicosNFCom

    Public Const NsNFCom As String = "http://www.portalfiscal.inf.br/nfcom"
    Private Shared ReadOnly Notas As New Dictionary(Of String, NotaRegistrada)

    ''' <summary>
    ''' The reply to the NFCom message in byParametro (nfcomDadosMsg), or Nothing when it is none of
    ''' these services. A compressed NFCom is unpacked into byMensagem, so the caller can log it.
    ''' </summary>
    Public Shared Function Processar(byParametro As XmlElement, ByRef byMensagem As XmlElement) As XElement
        ' Only nfcomDadosMsg is handled here. A message that reaches this point with no element
        ' inside (byMensagem Nothing) is read as Base64 of a gzipped NFCom and unpacked, so any
        ' other such parameter must already carry its message element.
        If byParametro Is Nothing OrElse byParametro.LocalName <> "nfcomDadosMsg" Then Return Nothing
        If byMensagem Is Nothing Then byMensagem = Descompactar(byParametro.InnerText).DocumentElement
        If byMensagem.NamespaceURI <> NsNFCom Then Return Nothing
        SyncLock Trava
            Select Case byMensagem.LocalName
                Case "NFCom" : Return Recepcao(byMensagem)
                Case "consSitNFCom" : Return Consulta(byMensagem)
                Case "eventoNFCom" : Return Evento(byMensagem)
                Case "consStatServNFCom" : Return StatusServico(byMensagem)
            End Select
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>NFCom: checked in the manual's order; 100 with protNFCom, or the rejection in retNFCom.</summary>
    Private Shared Function Recepcao(byNFCom As XmlElement) As XElement
        ' Unlike the real authority, which also validates the message against the NFCom schema and
        ' rejects with 225, this stub checks only the signature, the access key and duplicates, so
        ' a note with schema errors can still get 100 here.
        Dim lInf = Filho(byNFCom, "infNFCom", NsNFCom)
        Dim lId = If(lInf Is Nothing, "", lInf.GetAttribute("Id"))
        Dim lChave = If(lId.StartsWith("NFCom"), lId.Substring(5), lId)
        Dim lIde = Filho(lInf, "ide", NsNFCom), lEmit = Filho(lInf, "emit", NsNFCom)
        Dim lTpAmb = Campo(lIde, "tpAmb", NsNFCom), lCUF = Campo(lIde, "cUF", NsNFCom)
        Dim lDigest As String = ""
        Dim lStat = ConferirAssinatura(byNFCom, lId, lDigest)
        If lStat = 0 AndAlso (Not ChaveValida(lChave) OrElse Campo(lIde, "cDV", NsNFCom) <> lChave.Substring(43)) Then lStat = 253
        If lStat = 0 Then
            ' The key is cUF, AAMM of dhEmi, CNPJ, mod, serie, nNF, tpEmis, nSiteAutoriz and cNF.
            Dim lEmissao = Campo(lIde, "dhEmi", NsNFCom)
            Dim lMontada = lCUF.PadLeft(2, "0"c) & If(lEmissao.Length >= 7, lEmissao.Substring(2, 2) & lEmissao.Substring(5, 2), "") &
                           Emitente(lEmit) & Campo(lIde, "mod", NsNFCom) & Campo(lIde, "serie", NsNFCom).PadLeft(3, "0"c) & Campo(lIde, "nNF", NsNFCom).PadLeft(9, "0"c) &
                           Campo(lIde, "tpEmis", NsNFCom) & Campo(lIde, "nSiteAutoriz", NsNFCom) & Campo(lIde, "cNF", NsNFCom).PadLeft(7, "0"c)
            If lMontada <> lChave.Substring(0, 43) Then lStat = 502
        End If
        Dim lNota As NotaRegistrada = Nothing
        If lStat = 0 AndAlso Notas.TryGetValue(lChave, lNota) Then lStat = 204
        If lStat = 0 Then
            lNota = New NotaRegistrada With {.Chave = lChave, .TpAmb = lTpAmb, .Emitente = Emitente(lEmit), .Modelo = Campo(lIde, "mod", NsNFCom),
                .Serie = Campo(lIde, "serie", NsNFCom), .Numero = Campo(lIde, "nNF", NsNFCom), .NProt = NovoProtocolo(lCUF), .DhRecbto = Agora(), .DigVal = lDigest,
                .Autorizacao = Now, .XmlNFe = byNFCom.OuterXml}
            lNota.ProtNFe = <protNFCom versao="1.00">
                                <infProt>
                                    <tpAmb><%= lTpAmb %></tpAmb>
                                    <verAplic><%= VerAplic %></verAplic>
                                    <chNFCom><%= lChave %></chNFCom>
                                    <dhRecbto><%= lNota.DhRecbto %></dhRecbto>
                                    <nProt><%= lNota.NProt %></nProt>
                                    <digVal><%= lDigest %></digVal>
                                    <cStat>100</cStat>
                                    <xMotivo><%= MotivoNFCom(100) %></xMotivo>
                                </infProt>
                            </protNFCom>
            ' Authorised notes live only in this shared dictionary for the life of the process.
            ' After a restart the same key can be authorised again, where the real authority
            ' answers 204.
            Notas(lChave) = lNota
            lStat = 100
        End If
        Return <retNFCom versao="1.00">
                   <tpAmb><%= lTpAmb %></tpAmb>
                   <cUF><%= lCUF %></cUF>
                   <verAplic><%= VerAplic %></verAplic>
                   <cStat><%= lStat %></cStat>
                   <xMotivo><%= If(lStat = 204, MotivoNFCom(204) & " [nProt:" & lNota.NProt & "]", MotivoNFCom(lStat)) %></xMotivo>
                   <%= If(lStat = 100, lNota.ProtNFe, Nothing) %>
               </retNFCom>
    End Function

    ''' <summary>consSitNFCom: 100 with protNFCom, 101 when cancelled (with every procEventoNFCom), 217 when unknown.</summary>
    Private Shared Function Consulta(byPedido As XmlElement) As XElement
        Dim lChave = Campo(byPedido, "chNFCom", NsNFCom)
        Dim lNota As NotaRegistrada = Nothing
        Dim lStat = If(Not ChaveValida(lChave), 236, If(Not Notas.TryGetValue(lChave, lNota), 217, If(lNota.Cancelamento = 0, 100, 101)))
        Return <retConsSitNFCom versao="1.00">
                   <tpAmb><%= Campo(byPedido, "tpAmb", NsNFCom) %></tpAmb>
                   <verAplic><%= VerAplic %></verAplic>
                   <cStat><%= lStat %></cStat>
                   <xMotivo><%= MotivoNFCom(lStat) %></xMotivo>
                   <cUF><%= Left(lChave, 2) %></cUF>
                   <%= If(lNota Is Nothing, Nothing, lNota.ProtNFe) %>
                   <%= If(lNota Is Nothing, Nothing, lNota.Eventos) %>
               </retConsSitNFCom>
    End Function

    ''' <summary>eventoNFCom: the cancellation (110111) of an authorised note by its issuer, with its protocol.</summary>
    Private Shared Function Evento(byEvento As XmlElement) As XElement
        Dim lInf = Filho(byEvento, "infEvento", NsNFCom)
        Dim lId = If(lInf Is Nothing, "", lInf.GetAttribute("Id"))
        Dim lChave = Campo(lInf, "chNFCom", NsNFCom), lTipo = Campo(lInf, "tpEvento", NsNFCom), lSeq = Campo(lInf, "nSeqEvento", NsNFCom)
        Dim lNota As NotaRegistrada = Nothing
        Dim lDigest As String = ""

        Dim lStat = ConferirAssinatura(byEvento, lId, lDigest)
        If lStat = 0 AndAlso lId <> "ID" & lTipo & lChave & lSeq.PadLeft(3, "0"c) Then lStat = 572
        If lStat = 0 AndAlso Not ChaveValida(lChave) Then lStat = 236
        If lStat = 0 AndAlso lTipo <> "110111" Then lStat = 491
        If lStat = 0 AndAlso Not Notas.TryGetValue(lChave, lNota) Then lStat = 494
        If lStat = 0 AndAlso lNota.Cancelamento <> 0 Then lStat = 573
        If lStat = 0 AndAlso Emitente(lInf) <> lNota.Emitente Then lStat = 574
        If lStat = 0 AndAlso Campo(lInf, "nProt", NsNFCom) <> lNota.NProt Then lStat = 222
        If lStat = 0 Then lStat = 135

        Dim lRetorno = <retEventoNFCom versao="1.00">
                           <infEvento>
                               <tpAmb><%= Campo(lInf, "tpAmb", NsNFCom) %></tpAmb>
                               <verAplic><%= VerAplic %></verAplic>
                               <cOrgao><%= Campo(lInf, "cOrgao", NsNFCom) %></cOrgao>
                               <cStat><%= lStat %></cStat>
                               <xMotivo><%= MotivoNFCom(lStat) %></xMotivo>
                               <chNFCom><%= lChave %></chNFCom>
                               <tpEvento><%= lTipo %></tpEvento>
                               <xEvento><%= Campo(lInf, "descEvento", NsNFCom) %></xEvento>
                               <nSeqEvento><%= lSeq %></nSeqEvento>
                               <dhRegEvento><%= Agora() %></dhRegEvento>
                               <%= If(lStat = 135, <nProt><%= NovoProtocolo(Campo(lInf, "cOrgao", NsNFCom)) %></nProt>, Nothing) %>
                           </infEvento>
                       </retEventoNFCom>
        If lStat = 135 Then
            lNota.Cancelamento = lStat
            lNota.Eventos.Add(<procEventoNFCom versao="1.00"><%= XElement.Parse(byEvento.OuterXml, LoadOptions.PreserveWhitespace) %><%= lRetorno %></procEventoNFCom>)
        End If
        Return lRetorno
    End Function

    Private Shared Function StatusServico(byPedido As XmlElement) As XElement
        ' Always answers 107 with tMed 1, whatever the request; the real service reports its
        ' actual state and average time.
        Return <retConsStatServNFCom versao="1.00">
                   <tpAmb><%= Campo(byPedido, "tpAmb", NsNFCom) %></tpAmb>
                   <verAplic><%= VerAplic %></verAplic>
                   <cStat>107</cStat>
                   <xMotivo><%= MotivoNFCom(107) %></xMotivo>
                   <dhRecbto><%= Agora() %></dhRecbto>
                   <tMed>1</tMed>
               </retConsStatServNFCom>
    End Function

    ' The NF-e texts of the same codes, naming the NFCom.
    Private Shared Function MotivoNFCom(byCStat As Integer) As String
        Select Case byCStat
            Case 101 : Return "Cancelamento de NFCom homologado"
            Case 204 : Return "Rejeicao: Duplicidade de NFCom"
            Case 135 : Return "Evento registrado e vinculado a NFCom"
        End Select
        Return Motivo(byCStat).Replace("NF-e", "NFCom").Replace("chNFe", "chNFCom")
    End Function

    ' CNPJ (or CPF) of the first party under byPai, padded to 14 as in the key.
    Private Shared Function Emitente(byPai As XmlElement) As String
        Dim lDoc = Campo(byPai, "CNPJ", NsNFCom)
        If lDoc = "" Then lDoc = Campo(byPai, "CPF", NsNFCom)
        Return lDoc.PadLeft(14, "0"c)
    End Function

End Class
