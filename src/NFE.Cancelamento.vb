Option Compare Text

Imports System.Xml
Imports CentralDranolix.Net

Partial Public Class NFE

    ''' <summary>
    ''' Builds, signs and sends the cancellation event (110111) of an authorised note, as LerCCe and
    ''' TransmiteCCE4 do for the correction letter. An accepted event (135/155) sets StatusCancelar 3
    ''' with its protocol and keeps the procEventoNFe on NFE..NFE, so CancelarNFE cancels the sale
    ''' next; any other answer is recorded with StatusCancelar 2.
    ''' </summary>
    Private Sub CancelarWEBNFEEvento4(bytblFilial As Recordset, bytblNFE As Recordset)
        Dim lEvento As New XmlDocument
        Dim lEnvio As New XmlDocument
        Dim lRetorno As XmlElement
        Dim lDS As New DataSet
        Dim tblGrava As New Recordset
        ' The control number is sent as the lot's idLote and is also the key of both UPDATEs
        ' below, in MovimentoNFE and in NFE.
        Dim lControle As Long = CLng(bytblNFE.Fields("Controle"))
        Dim lChave As String = bytblNFE.Fields("Chave")
        ' The model is read from characters 21 and 22 of the key. It picks the service URL, and
        ' for MG it also picks the message type.
        Dim lModelo As String = Mid(lChave, 21, 2)
        ' The Id is the event type, the 44-digit key and sequence "01", which gives 52 characters
        ' before the "ID" prefix. It must match nSeqEvento 1 written in the event body.
        Dim lId As String = "110111" & lChave & "01"
        Dim lDocumento As String

        ' TipoDocumento 2 sends only the digits as CPF. Any other value strips dots, slashes and
        ' dashes and left-pads to 14, so "1.234/0001-5" becomes "00000123400015".
        If bytblFilial.Fields("TipoDocumento") = 2 Then
            lDocumento = "<CPF>" & fCommander.SoNumeros(bytblFilial.Fields("Documento"), "") & "</CPF>"
        Else
            lDocumento = "<CNPJ>" & bytblFilial.Fields("documento").ToString.Replace(".", "").Replace("/", "").Replace("-", "").Trim.PadLeft(14, "0"c) & "</CNPJ>"
        End If
        ' The justification goes as text content, so XML's special characters are escaped.
        lEvento.LoadXml("<evento versao=""1.00"" xmlns=""" & xmlNameSpace & """><infEvento Id=""ID" & lId & """>" &
                        "<cOrgao>" & bytblFilial.Fields("cUF") & "</cOrgao><tpAmb>" & bytblNFE.Fields("Ambiente") & "</tpAmb>" & lDocumento &
                        "<chNFe>" & lChave & "</chNFe>" &
                        "<dhEvento>" & Format(Now, "yyyy-MM-ddTHH:mm:ss") & FusoHorario(fCommander.ValNull(bytblFilial.Fields("HorarioVerao"), "**"), fCommander.ValNull(bytblFilial.Fields("FusoHorario"), "")) & "</dhEvento>" &
                        "<tpEvento>110111</tpEvento><nSeqEvento>1</nSeqEvento><verEvento>1.00</verEvento>" &
                        "<detEvento versao=""1.00""><descEvento>Cancelamento</descEvento><nProt>" & bytblNFE.Fields("Protocolo") & "</nProt>" &
                        "<xJust>" & System.Security.SecurityElement.Escape(Trim(fCommander.ValNull(bytblNFE.Fields("MotivoCancelar"), ""))) & "</xJust></detEvento>" &
                        "</infEvento></evento>")
        ' The signature covers the infEvento whose Id is lId. It is applied before the event is
        ' copied into the lot, so the copy already carries it.
        geraAssinaturaDigitalXMLID(bytblFilial, lEvento, lId)
        lEnvio.LoadXml("<envEvento versao=""1.00"" xmlns=""" & xmlNameSpace & """><idLote>" & lControle & "</idLote></envEvento>")
        ' ImportNode with deep True copies the signed event into lEnvio's document, because a node
        ' from another XmlDocument cannot be appended directly.
        lEnvio.DocumentElement.AppendChild(lEnvio.ImportNode(lEvento.DocumentElement, True))

        Try
            ' A failed URL lookup exits before anything is written. StatusCancelar stays 1, so
            ' CancelarNFE selects this row again on its next run.
            BuscarURL4(bytblFilial.Fields("UF"), "RecepcaoEvento", bytblNFE.Fields("Versao"), lModelo, bytblNFE.Fields("Ambiente"), False, 1)
        Catch ex As Exception
            Imprime("Erro carregando URL UF: " & bytblFilial.Fields("UF") & ". Cancelamento: [" & lChave & "]. Erro: " & ex.Message, lControle, 0, True, True, True)
            Exit Sub
        End Try
        Try
            Dim lCertificado As System.Security.Cryptography.X509Certificates.X509Certificate2 = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))
            ' An expired certificate is logged and the method exits without sending, so the row
            ' stays pending.
            If lCertificado.NotAfter < Now Then
                Imprime("CERTIFICADO VENCEU EM [" & lCertificado.NotAfter.ToString & "].", lControle, 0, True, True, True)
                Exit Sub
            End If
            o_NFeRecepcao.ClientCertificates.Add(lCertificado)
        Catch ex As Exception
            Imprime("Erro ao ler Certificado. Cancelamento: [" & lChave & "]", lControle, 0, True, True, True)
            Exit Sub
        End Try

        Try
            ' MG takes the lot in its own nfeDadosMsg types, as TransmiteCCE4 sends the CC-e.
            If bytblFilial.Fields("UF") = "MG" Then
                Dim lMensagem As Object
                If lModelo = "55" Then
                    lMensagem = New MGNFeRecepcaoEvento4.nfeDadosMsg
                Else
                    lMensagem = New MGNFCeRecepcaoEvento4.nfeDadosMsg
                End If
                ' The whole envEvento document goes as the single element of the message's Any
                ' array, and the reply is read from element 0.
                lMensagem.Any = New XmlNode() {lEnvio}
                lRetorno = o_NFeRecepcao.nfeRecepcaoEvento(lMensagem).Any(0)
            Else
                lRetorno = o_NFeRecepcao.nfeRecepcaoEvento(lEnvio)
            End If

            ' Each element of the reply becomes a DataSet table. retEnvEvento row 0 holds the lot
            ' result, and infEvento holds the event result.
            lDS.ReadXml(XmlReader.Create(New IO.StringReader(lRetorno.OuterXml)))
            ' Success needs lot cStat 128 and event cStat 135 or 155. Lot 128 with any other event
            ' code goes to the next branch.
            If lDS.Tables("retEnvEvento").Rows(0)("cStat") = 128 AndAlso (lDS.Tables("infEvento").Rows(0)("cStat") = 135 Or lDS.Tables("infEvento").Rows(0)("cStat") = 155) Then
                With lDS.Tables("infEvento").Rows(0)
                    Imprime(.Item("cStat") & " - " & .Item("xMotivo"), lControle, 0, False)
                    ' tblGrava is cleared before each use because the same object builds both
                    ' UPDATEs.
                    tblGrava.Clear()
                    tblGrava.Add("StatusCancelar", 3, Recordset.TP.Inteiro)
                    tblGrava.Add("ProtocoloCancelar", .Item("nProt"), Recordset.TP.Inteiro)
                    tblGrava.Add("DataReciboCancelar", .Item("dhRegEvento"), Recordset.TP.DataHora)
                    fCommander.AtribuirDataOperador(tblGrava)
                    ' StatusCancelar 3 is what CancelarNFE's second query looks for. That query
                    ' then calls CancelarNota or CancelarNFCe for this row.
                    dbNFE.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & tblGrava.Update(False) & " WHERE Controle = " & lControle)
                End With

                tblGrava.Clear()
                ' The distribution XML joins the signed event with the authority's reply, using
                ' event version 1.00.
                tblGrava.Add("XMLDistribuicaoCancelamento", GerarXMLDistribuicaoCCE(lEvento.OuterXml, lRetorno.OuterXml, "1.00"), Recordset.TP.Texto)
                fCommander.AtribuirDataOperador(tblGrava)
                dbNFE.Execute("UPDATE " & fBaseNFE & ".NFE " & tblGrava.Update(False) & " WHERE Controle = " & lControle)

                ' The repository gets the <key>-Canc.xml beside the note, as after a status query.
                GravaNFERepositorioControle(lControle, bytblFilial, bytblNFE)
            ElseIf lDS.Tables("retEnvEvento").Rows(0)("cStat") = 128 Then
                ' Here the lot was accepted but the event was refused, so the event's own code and
                ' reason are logged. This branch writes nothing to MovimentoNFE itself.
                Imprime("Erro cancelando NF-e. " & lDS.Tables("infEvento").Rows(0)("cStat") & " - " & lDS.Tables("infEvento").Rows(0)("xMotivo"), lControle, 0, True, True, True)
            Else
                ' When the lot itself is refused, there is no usable event row, so the lot-level
                ' cStat and xMotivo are logged instead.
                Imprime("Erro cancelando NF-e. " & lDS.Tables("retEnvEvento").Rows(0)("cStat") & " - " & lDS.Tables("retEnvEvento").Rows(0)("xMotivo"), lControle, 0, True, True, True)
            End If
        Catch ex As Exception
            ' Any failure while sending or reading the reply ends up here. That includes a reply
            ' without the retEnvEvento or infEvento tables.
            Imprime("Erro ao tentar receber retorno do cancelamento. Chave: [" & lChave & "]. Erro: " & ex.Message, lControle, 0, True, True, True)
        End Try
    End Sub

End Class
