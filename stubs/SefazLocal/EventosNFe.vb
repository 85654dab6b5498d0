' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' NF-e/NFC-e 4.00 voiding (inutilização) and events (cancellation, CC-e, recipient manifestation),
' computed from the request as the public manuals describe.

Partial Public Class ServicosNFe

    ''' <summary>inutNFe: 102 for a range no authorised or voided note touches; 563, 256 or 241 otherwise.</summary>
    Private Shared Function Inutilizacao(byPedido As XmlElement) As XElement
        Dim lInf = Filho(byPedido, "infInut")
        Dim lDigest As String = ""
        Dim lStat = ConferirAssinatura(byPedido, If(lInf Is Nothing, "", lInf.GetAttribute("Id")), lDigest)
        Dim lEmitente = Documento(lInf), lModelo = Campo(lInf, "mod")
        Dim lSerie = CInt(Val(Campo(lInf, "serie"))), lInicio = CInt(Val(Campo(lInf, "nNFIni"))), lFim = CInt(Val(Campo(lInf, "nNFFin")))
        Dim lMesmas = Faixas.Where(Function(f) f.Emitente = lEmitente AndAlso f.Modelo = lModelo AndAlso f.Serie = lSerie).ToList()
        If lStat = 0 AndAlso lMesmas.Any(Function(f) f.Inicio = lInicio AndAlso f.Fim = lFim) Then lStat = 563
        If lStat = 0 AndAlso lMesmas.Any(Function(f) f.Inicio <= lFim AndAlso f.Fim >= lInicio) Then lStat = 256
        If lStat = 0 AndAlso Notas.Values.Any(Function(n) n.Emitente = lEmitente AndAlso n.Modelo = lModelo AndAlso Val(n.Serie) = lSerie AndAlso Val(n.Numero) >= lInicio AndAlso Val(n.Numero) <= lFim) Then lStat = 241
        Dim lProtocolo As String = Nothing
        If lStat = 0 Then
            lStat = 102
            lProtocolo = NovoProtocolo(Campo(lInf, "cUF"))
            Faixas.Add(New FaixaInutilizada With {.Emitente = lEmitente, .Modelo = lModelo, .Serie = lSerie, .Inicio = lInicio, .Fim = lFim, .NProt = lProtocolo})
        End If
        Return <retInutNFe versao="4.00">
                   <infInut>
                       <tpAmb><%= Campo(lInf, "tpAmb") %></tpAmb>
                       <verAplic><%= VerAplic %></verAplic>
                       <cStat><%= lStat %></cStat>
                       <xMotivo><%= Motivo(lStat) %></xMotivo>
                       <cUF><%= Campo(lInf, "cUF") %></cUF>
                       <ano><%= Campo(lInf, "ano") %></ano>
                       <%= If(Campo(lInf, "CNPJ") <> "", <CNPJ><%= Campo(lInf, "CNPJ") %></CNPJ>, <CPF><%= Campo(lInf, "CPF") %></CPF>) %>
                       <mod><%= lModelo %></mod>
                       <serie><%= Campo(lInf, "serie") %></serie>
                       <nNFIni><%= Campo(lInf, "nNFIni") %></nNFIni>
                       <nNFFin><%= Campo(lInf, "nNFFin") %></nNFFin>
                       <dhRecbto><%= Agora() %></dhRecbto>
                       <%= If(lProtocolo Is Nothing, Nothing, <nProt><%= lProtocolo %></nProt>) %>
                   </infInut>
               </retInutNFe>
    End Function

    ''' <summary>envEvento: 128 for the lot, one retEvento per evento in the order sent.</summary>
    Private Shared Function RecepcaoEvento(byLote As XmlElement) As XElement
        ' Takes every evento element of the lot, whatever their number; the published envEvento
        ' schema allows at most 20 events in a lot, and this stub does not check that limit.
        Dim lEventos = byLote.ChildNodes.OfType(Of XmlElement).Where(Function(e) e.LocalName = "evento" AndAlso e.NamespaceURI = NsNFe).ToList()
        Dim lPrimeiro = Filho(lEventos.FirstOrDefault(), "infEvento")
        Dim lStat = If(lEventos.Count = 0 OrElse Campo(byLote, "idLote") = "", 225, 128)
        Return <retEnvEvento versao="1.00">
                   <idLote><%= Campo(byLote, "idLote") %></idLote>
                   <tpAmb><%= Campo(lPrimeiro, "tpAmb") %></tpAmb>
                   <verAplic><%= VerAplic %></verAplic>
                   <cOrgao><%= Campo(lPrimeiro, "cOrgao") %></cOrgao>
                   <cStat><%= lStat %></cStat>
                   <xMotivo><%= Motivo(lStat) %></xMotivo>
                   <%= If(lStat = 128, lEventos.Select(AddressOf RegistrarEvento).ToList(), Nothing) %>
               </retEnvEvento>
    End Function

    ''' <summary>Checks one evento and, when accepted (135/155), keeps its procEventoNFe with the note.</summary>
    Private Shared Function RegistrarEvento(byEvento As XmlElement) As XElement
        Dim lInf = Filho(byEvento, "infEvento")
        Dim lId = If(lInf Is Nothing, "", lInf.GetAttribute("Id"))
        Dim lChave = Campo(lInf, "chNFe"), lTipo = Campo(lInf, "tpEvento"), lOrgao = Campo(lInf, "cOrgao")
        Dim lSeq = CInt(Val(Campo(lInf, "nSeqEvento")))
        ' The author's CNPJ/CPF comes before detEvento, so it is the first one in infEvento.
        Dim lAutor = Documento(lInf)
        Dim lDet = Filho(lInf, "detEvento")
        Dim lRegistro = lTipo & "|" & lChave & "|" & lSeq
        Dim lNota As NotaRegistrada = Nothing
        Dim lDigest As String = ""

        Dim lStat = ConferirAssinatura(byEvento, lId, lDigest)
        If lStat = 0 AndAlso lId <> "ID" & lTipo & lChave & lSeq.ToString("00") Then lStat = 572
        If lStat = 0 AndAlso Not ChaveValida(lChave) Then lStat = 236
        If lStat = 0 AndAlso Not {"110110", "110111", "210200", "210210", "210220", "210240"}.Contains(lTipo) Then lStat = 491
        If lStat = 0 AndAlso Not Notas.TryGetValue(lChave, lNota) Then lStat = If(lTipo.StartsWith("2102"), 217, 494)
        If lStat = 0 AndAlso EventosRegistrados.Contains(lRegistro) Then lStat = 573
        If lStat = 0 Then
            Select Case lTipo
                Case "110111"
                    If lNota.Cancelamento <> 0 Then
                        lStat = 218
                    ElseIf lAutor <> lNota.Emitente Then
                        lStat = 574
                    ElseIf Campo(lDet, "nProt") <> lNota.NProt Then
                        lStat = 222
                    Else
                        ' Past the deadline (24 h for NF-e, 30 min for NFC-e) it is still accepted, as late.
                        lStat = If((Now - lNota.Autorizacao).TotalMinutes > If(lNota.Modelo = "65", 30, 24 * 60), 155, 135)
                    End If
                Case "110110"
                    If lNota.Cancelamento <> 0 Then
                        lStat = 218
                    ElseIf lAutor <> lNota.Emitente Then
                        lStat = 574
                    ElseIf lSeq > 20 OrElse lSeq <> lNota.UltimaCCe + 1 Then
                        lStat = 594
                    Else
                        lStat = 135
                    End If
                Case Else
                    ' Recipient manifestation: only the note's recipient may register it, and not against its earlier one.
                    lStat = If(lAutor <> lNota.Destinatario.PadLeft(14, "0"c), 575, If(ManifestacaoConflitante(lNota, lTipo), 650, 135))
            End Select
        End If

        Dim lRegistrado = lStat = 135 OrElse lStat = 155
        Dim lProtocolo = If(lRegistrado, NovoProtocolo(lOrgao), Nothing)
        Dim lComDestino = lRegistrado AndAlso lTipo.StartsWith("1101") AndAlso lNota.Destinatario <> ""
        Dim lRetorno = <retEvento versao="1.00">
                           <infEvento>
                               <tpAmb><%= Campo(lInf, "tpAmb") %></tpAmb>
                               <verAplic><%= VerAplic %></verAplic>
                               <cOrgao><%= lOrgao %></cOrgao>
                               <cStat><%= lStat %></cStat>
                               <xMotivo><%= Motivo(lStat) %></xMotivo>
                               <chNFe><%= lChave %></chNFe>
                               <tpEvento><%= lTipo %></tpEvento>
                               <xEvento><%= Campo(lDet, "descEvento") %></xEvento>
                               <nSeqEvento><%= lSeq %></nSeqEvento>
                               <%= If(Not lComDestino, Nothing, If(lNota.Destinatario.Length = 11, <CPFDest><%= lNota.Destinatario %></CPFDest>, <CNPJDest><%= lNota.Destinatario %></CNPJDest>)) %>
                               <%= If(Not lComDestino OrElse lNota.EmailDestinatario = "", Nothing, <emailDest><%= lNota.EmailDestinatario %></emailDest>) %>
                               <dhRegEvento><%= Agora() %></dhRegEvento>
                               <%= If(lProtocolo Is Nothing, Nothing, <nProt><%= lProtocolo %></nProt>) %>
                           </infEvento>
                       </retEvento>
        If lRegistrado Then
            EventosRegistrados.Add(lRegistro)
            lNota.Eventos.Add(<procEventoNFe versao="1.00"><%= XElement.Parse(byEvento.OuterXml, LoadOptions.PreserveWhitespace) %><%= lRetorno %></procEventoNFe>)
            If lTipo = "110111" Then lNota.Cancelamento = lStat
            If lTipo = "110110" Then lNota.UltimaCCe = lSeq
        End If
        Return lRetorno
    End Function

End Class
