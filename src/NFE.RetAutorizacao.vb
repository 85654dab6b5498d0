' Queries the tax authority web service for the outcome of a previously submitted NF-e batch
' receipt and applies each result to the local database. The request XML is built first. The
' service endpoint and the certificate are then resolved, and the method stops early, after
' logging through Imprime, if either fails or the certificate has expired. The raw request and
' response are stored on the matching nfe rows. The response is then parsed into a DataSet, and
' each note protocol updates MovimentoNFE, while batch-level status codes are only logged. Option
' Compare Text makes the string comparisons of cStat below case-insensitive.
Option Compare Text

Imports CentralDranolix.Net
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization


Partial Public Class NFE

    ''' <summary>
    ''' bytblNFE must supply Versao, Ambiente, Recibo, ModeloNFe, tpEmis, Lote and Controle.
    ''' bytblFilial supplies UF, the certificate fields and Codigo.
    ''' </summary>
    Public Sub NFeRetAutorizacao4(ByVal bytblFilial As Recordset, ByVal bytblNFE As Recordset)
        Dim myCert As X509Certificates.X509Certificate2 = New X509Certificates.X509Certificate2
        Dim retorno As XmlElement
        Dim retorno2 As DataSet = New DataSet
        Dim envioLoteRes2 As New XmlDocument
        Dim x As Integer
        Dim tblRetorno As New Recordset
        Dim tblNfe2 As New Recordset

        ' Record values are concatenated straight into the markup, so LoadXml throws if they make
        ' it malformed. This line sits outside every Try, so that exception reaches the caller.
        envioLoteRes2.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?><consReciNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & bytblNFE.Fields("Versao") & """><tpAmb>" & bytblNFE.Fields("Ambiente") & "</tpAmb><nRec>" & bytblNFE.Fields("Recibo") & "</nRec></consReciNFe>")

        Dim msg As String
        Try
            ' The endpoint is resolved for the "NfeRetAutorizacao" service from UF, version,
            ' model, environment and emission type. If it throws, the error is logged and the
            ' method returns before any certificate or network work.
            BuscarURL4(bytblFilial.Fields("UF"), "NfeRetAutorizacao", bytblNFE.Fields("Versao"), bytblNFE.Fields("ModeloNFe"), bytblNFE.Fields("Ambiente"), False, bytblNFE.Fields("tpEmis"))
        Catch ex As Exception
            msg = "Erro carregando URL UF: " & bytblFilial.Fields("UF") & " - " & ex.Message
            Call Imprime(msg, 0, bytblNFE.Fields("Lote"), True, True, False, 5)
            Exit Sub
        End Try
        Try
            myCert = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))
            ' The expiry check uses local time. An expired certificate aborts before the request
            ' is sent.
            If myCert.NotAfter < Now Then
                msg = "CERTIFICADO VENCEU EM [" & myCert.NotAfter.ToString & "]."
                Call Imprime(msg, 0, bytblNFE.Fields("Lote"), True, True, False, 0)
                Exit Sub
            End If
        Catch ex As Exception
            ' Any failure while loading the certificate is reported against the batch number and
            ' ends the method.
            msg = "Erro ao ler Certificado. Verificando Retorno do Lote: [" & bytblNFE.Fields("Lote") & "]"
            Call Imprime(msg, 0, bytblNFE.Fields("Lote"), True, True, False, 0)
            Exit Sub
        End Try
        ' The certificate is attached to the client before the call so the request can present it.
        o_NFeRecepcao.ClientCertificates.Add(myCert)
        Try
            retorno = o_NFeRecepcao.nfeRetAutorizacaoLote(envioLoteRes2)
            tblNfe2.Clear()
            ' Both the response and the request XML are kept, so the exchange can be inspected
            ' later.
            tblNfe2.Add("retConsReciNFe", retorno.OuterXml, Recordset.TP.tpString)
            tblNfe2.Add("consReciNFe", envioLoteRes2.OuterXml, Recordset.TP.tpString)
            fCommander.AtribuirDataOperador(tblNfe2)

            Dim comando As String
            ' A positive Lote updates every nfe row in that batch with servico 0, plus fRestricao.
            ' Lote 0 or below updates only the row whose Controle matches.
            If bytblNFE.Fields("Lote") > 0 Then
                comando = "update nfe " & tblNfe2.Update & " from " & fBaseNFE & ".nfe as nfe inner join " & fBaseCupom & ".MovimentoNFE as MovimentoNFE on nfe.controle = movimentonfe.controle where movimentonfe.servico = 0 and movimentonfe.lote = " & bytblNFE.Fields("Lote") & fRestricao
            Else
                comando = "update nfe " & tblNfe2.Update & " from " & fBaseNFE & ".nfe as nfe inner join " & fBaseCupom & ".MovimentoNFE as MovimentoNFE on nfe.controle = movimentonfe.controle where MovimentoNFe.Controle = " & bytblNFE.Fields("Controle")
            End If
            ' The terminal filter is appended to whichever WHERE clause was chosen.
            If fTerminal > 0 Then
                comando = comando & " and movimentoNFE.Terminal = " & fTerminal
            End If

            dbNFE.Execute(comando)
            ' ReadXml infers tables from element names. retConsReciNFe becomes a one-row table,
            ' and each infProt element becomes a row of the infProt table.
            retorno2.ReadXml(XmlReader.Create(New StringReader(retorno.OuterXml)))

            ' The batch-level cStat decides the path. Only 104 walks the individual note
            ' protocols; the other codes are logged.
            If retorno2.Tables("retConsReciNFe").Rows(0).Item("cStat") = 104 Then
                For x = 0 To retorno2.Tables("infProt").Rows.Count - 1
                    If retorno2.Tables("infProt").Rows(x).Item("cStat") = 100 Or retorno2.Tables("infProt").Rows(x).Item("cStat") = 150 Or retorno2.Tables("infProt").Rows(x).Item("cStat") = 110 Or retorno2.Tables("infProt").Rows(x).Item("cStat") = 301 Or retorno2.Tables("infProt").Rows(x).Item("cStat") = 302 Or retorno2.Tables("infProt").Rows(x).Item("cStat") = 303 Then
                        ' The note is found by access key alone, with quotes doubled. If no row
                        ' matches, the protocol is skipped without a message.
                        tblRetorno.Open("select controle, Mensagemerro, tpemis, FilialNFE, MovimentoNFE.NotaNFE, MovimentoNFE.SerieNFE from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where chave = '" & Replace(retorno2.Tables("infProt").Rows(x).Item("chNFe").ToString(), "'", "''") & "'", dbNFE)

                        If Not tblRetorno.EOF Then
                            Dim retAutorizada As Boolean = False
                            tblNfe2.Clear()
                            ' The new code and reason are placed above the stored Mensagemerro,
                            ' separated by a blank line. For example, cStat 150 with reason "X"
                            ' stores "150 - X", two line breaks, then the previous text.
                            tblNfe2.Add("Mensagemerro", retorno2.Tables("infProt").Rows(x).Item("cStat") & " - " & retorno2.Tables("infProt").Rows(x).Item("xMotivo") & vbCrLf & vbCrLf & tblRetorno.Fields("mensagemerro"), Recordset.TP.tpString)
                            If retorno2.Tables("infProt").Rows(x).Item("cStat") = 100 Or retorno2.Tables("infProt").Rows(x).Item("cStat") = 150 Then
                                tblNfe2.Add("STATUS", 3)
                                retAutorizada = True
                            Else
                                tblNfe2.Add("STATUS", 6)
                            End If
                            tblNfe2.Add("Protocolo", retorno2.Tables("infProt").Rows(x).Item("nProt"))
                            ' CDate on dhRecbto throws on an unparsable value. That jumps to the
                            ' outer Catch and leaves the remaining protocols unprocessed.
                            tblNfe2.Add("DataProtocolo", CDate(retorno2.Tables("infProt").Rows(x).Item("dhRecbto")), Recordset.TP.tpDateFH)
                            fCommander.AtribuirDataOperador(tblNfe2)
                            ' The row is updated by access key rather than by Controle.
                            Call dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblNfe2.Update & " where CHAVE = '" & Replace(retorno2.Tables("infProt").Rows(x).Item("chNFe").ToString(), "'", "''") & "'")
                            If retAutorizada Then
                                ' For authorized notes, three follow-up steps run in this order:
                                ' the pedido status is reset, the entry note receives the key, and
                                ' GNRE is recorded. CInt on NotaNFE or SerieNFE throws if they are
                                ' null.
                                SetaStatusPedidoAnteriorAoErro(tblRetorno.Fields("controle"))

                                'atualizar nota de entrada correspondente ao pedido
                                AtribuirChaveNotaEntrada(tblRetorno.Fields("Controle"),
                                                         CInt(tblRetorno.Fields("NotaNFE")),
                                                         CInt(tblRetorno.Fields("SerieNFE")),
                                                         retorno2.Tables("infProt").Rows(x).Item("chNFe"))

                                GravarGNRE(tblRetorno.Fields("Controle"))
                            End If

                            ' This runs for every note on this branch, authorized or not.
                            GravaNFERepositorioChave(retorno2.Tables("infProt").Rows(x).Item("chNFe"), bytblFilial)

                            msg = " Nota ref. Chave : [" & retorno2.Tables("infProt").Rows(x).Item("chNFe") & "] OK. " & retorno2.Tables("infProt").Rows(x).Item("cStat") & " - " & retorno2.Tables("infProt").Rows(x).Item("xMotivo")
                            Call Imprime(msg, 0, 0, False, False, False, 0)

                            ' For any model other than 55, the sale Movimento row is also marked
                            ' closed.
                            If bytblNFE.Fields("modelonfe") <> 55 Then
                                tblNfe2.Clear()
                                tblNfe2.Add("ECFStatus", CInt(ECFStatus.Fechada))
                                fCommander.AtribuirDataOperador(tblNfe2)
                                Call dbNFE.Execute("update " & fBaseCupom & ".Movimento " & tblNfe2.Update & " where Controle = " & tblRetorno.Fields("Controle"))

                                ' A null tpEmis becomes "**", which never equals 9. Only tpEmis 9
                                ' resets the terminal's contingency settings.
                                If fCommander.ValNull(tblRetorno.Fields("tpemis"), "**") = 9 Then
                                    tblNfe2.Add("")
                                    tblNfe2.Add("NFCeTipoEmissao", 1, Recordset.TP.tpNumeric)
                                    tblNfe2.Add("NFCeContingenciaData", "", Recordset.TP.tpDateFH)
                                    tblNfe2.Add("NFCeContingenciaJustificativa", "", Recordset.TP.tpString)
                                    fCommander.AtribuirDataOperador(tblNfe2)
                                    dbNFE.Execute("UPDATE PDVTerminal " & tblNfe2.Update & " WHERE Codigo = " & fTerminal)

                                    tblNfe2.Add("")
                                    tblNfe2.Add("NFCeTipoEmissao", 1, Recordset.TP.tpNumeric)
                                    tblNfe2.Add("NFCeContingenciaData", "", Recordset.TP.tpDateFH)
                                    tblNfe2.Add("NFCeContingenciaJustificativa", "", Recordset.TP.tpString)
                                    fCommander.AtribuirDataOperador(tblNfe2)
                                    ' The per-branch terminal row is reset only when its
                                    ' contingency exit date has passed or is null.
                                    dbNFE.Execute("UPDATE PDVTerminalFilial " & tblNfe2.Update & " WHERE Terminal = " & fTerminal & " AND Filial = " & tblRetorno.Fields("FilialNFE") & " AND (NFCeContingenciaDataSaida < GETDATE() OR NFCeContingenciaDataSaida IS NULL)")
                                End If
                            End If
                        End If
                    Else
                        tblRetorno.Open("select controle, ModeloNFe from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where chave = '" & Replace(retorno2.Tables("infProt").Rows(x).Item("chNFe").ToString(), "'", "''") & "' AND FilialNFE = " & bytblFilial.Fields("Codigo"), dbNFE)
                        If retorno2.Tables("infProt").Rows(x).Item("cStat") = "204" Or retorno2.Tables("infProt").Rows(x).Item("cStat") = "205" Then
                            tblNfe2.Clear()
                            tblNfe2.Add("STATUS", 5)
                            tblNfe2.Add("STATUSCancelar", 0)
                            fCommander.AtribuirDataOperador(tblNfe2)
                            ' Codes 204 and 205 set STATUS 5 and clear STATUSCancelar, but only on
                            ' the first matching row.
                            If Not tblRetorno.EOF Then Call dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblNfe2.Update & " where Controle = " & tblRetorno.Fields("Controle"))
                        Else
                            If Not tblRetorno.EOF Then
                                ' Every matching row is logged. Code 218 passes 5 as the last
                                ' Imprime argument instead of 0.
                                Do Until tblRetorno.EOF
                                    If retorno2.Tables("infProt").Rows(x).Item("cStat") = "218" Then
                                        msg = "Erro. " & retorno2.Tables("infProt").Rows(x).Item("cStat") & " - " & retorno2.Tables("infProt").Rows(x).Item("xMotivo")
                                        Call Imprime(msg, tblRetorno.Fields("controle"), 0, True, True, False, 5)
                                    Else
                                        msg = "Erro. " & retorno2.Tables("infProt").Rows(x).Item("cStat") & " - " & retorno2.Tables("infProt").Rows(x).Item("xMotivo")
                                        Call Imprime(msg, tblRetorno.Fields("controle"), 0, True, True, False, 0)
                                    End If
                                    tblRetorno.MoveNext()
                                Loop
                            Else
                                ' When no local row has the key, the error is logged against the
                                ' batch instead.
                                msg = "Erro. " & retorno2.Tables("infProt").Rows(x).Item("cStat") & " - " & retorno2.Tables("infProt").Rows(x).Item("xMotivo")
                                Call Imprime(msg, 0, bytblNFE.Fields("Lote"), True, True, False, 0)
                            End If
                        End If
                    End If
                Next
            ElseIf retorno2.Tables("retConsReciNFe").Rows(0).Item("cStat") = 105 Then
                ' Codes 105 and 225 produce the same message, logged against both Controle and
                ' Lote.
                msg = "Lote: [" & bytblNFE.Fields("Lote") & "]. " & retorno2.Tables("retConsReciNFe").Rows(0).Item("cStat") & " - " & retorno2.Tables("retConsReciNFe").Rows(0).Item("xMotivo")
                Call Imprime(msg, bytblNFE.Fields("Controle"), bytblNFE.Fields("Lote"), True, True, False, 0)
            ElseIf retorno2.Tables("retConsReciNFe").Rows(0).Item("cStat") = 225 Then
                msg = "Lote: [" & bytblNFE.Fields("Lote") & "]. " & retorno2.Tables("retConsReciNFe").Rows(0).Item("cStat") & " - " & retorno2.Tables("retConsReciNFe").Rows(0).Item("xMotivo")
                Call Imprime(msg, bytblNFE.Fields("Controle"), bytblNFE.Fields("Lote"), True, True, False, 0)
            ElseIf retorno2.Tables("retConsReciNFe").Rows(0).Item("cStat") = 402 Then
                ' Code 402 adds an instruction to remove accents and passes False as the first
                ' flag.
                msg = "Lote: [" & bytblNFE.Fields("Lote") & "]. NECESSÁRIO REMOVER ACENTUAÇÃO - " & retorno2.Tables("retConsReciNFe").Rows(0).Item("cStat") & " - " & retorno2.Tables("retConsReciNFe").Rows(0).Item("xMotivo")
                Call Imprime(msg, bytblNFE.Fields("Controle"), bytblNFE.Fields("Lote"), False, True, False, 0)
            Else
                msg = "Erro Lote: [" & bytblNFE.Fields("Lote") & "]. Erro: " & retorno2.Tables("retConsReciNFe").Rows(0).Item("cStat") & " - " & retorno2.Tables("retConsReciNFe").Rows(0).Item("xMotivo")
                Call Imprime(msg, 0, bytblNFE.Fields("Lote"), False, True, False, 0)
                ' Any other batch-level code is logged and then handed to RetornoPendente with the
                ' batch and Controle.
                Call RetornoPendente(bytblNFE.Fields("Lote"), bytblNFE.Fields("Controle"))
            End If
        Catch ex As Exception
            ' Network, SQL, parsing and conversion errors all end here. Updates already executed
            ' in this call stay applied.
            msg = "Erro ao tentar receber retorno do lote. Lote: [" & bytblNFE.Fields("Lote") & "]. Erro: " & ex.Message
            Call Imprime(msg, 0, bytblNFE.Fields("Lote"), False, True, False, 0)
        End Try
    End Sub
End Class
