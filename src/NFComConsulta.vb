' Queries a tax authority service for the current status of one NFCom by its access key and writes
' the outcome back to the database. It builds the request XML and picks the endpoint and client
' certificate for the branch. It then records the raw exchange on the NFE row and branches on the
' returned cStat to update MovimentoNFE, NFE and sometimes the branch's Filial record. strMsgErro
' names the step in progress, so a caught exception can report where it failed.
Option Compare Text

Imports CentralDranolix.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.IO

Partial Public Class NFCom

    ''' <summary>
    ''' bytblFilial supplies UF, certificate fields and Codigo, and bytblNFE supplies Versao,
    ''' Ambiente, Chave, ModeloNfe, Controle and TpEmis. byCancelamento only changes the Imprime
    ''' call made when the certificate has expired. The result is "Buscando certificado" after an
    ''' expired-certificate exit and an empty string on every other path, including after a caught
    ''' exception.
    ''' </summary>
    Public Function ConsultaNFCom(ByVal bytblFilial As CentralDranolix.Net.Recordset, ByVal bytblNFE As CentralDranolix.Net.Recordset, ByVal byCancelamento As Boolean)

        ' Holds the name of the current step rather than an error, and is reassigned before each
        ' stage so the Catch message can name the stage that threw.
        Dim strMsgErro

        Dim bynfecertsel As New X509Certificate2
        Dim objxR As XmlElement

        Dim c As Integer
        Dim dsXMLNfe As New DataSet
        Dim xW As New XmlDocument

        Dim xML As String
        Dim sql As String
        Dim strMotivo As String

        Dim tblNFE As New Recordset
        Dim tblMovimento As New Recordset

        strMsgErro = ""

        Try

            strMsgErro = "Montando XML consulta"
            xML = "<?xml version=""1.0"" encoding=""UTF-8""?>"

            ' The request is assembled by concatenating bytblNFE fields into the markup, and
            ' LoadXml below parses it, so malformed content throws during the "Montando XML
            ' consulta" step.
            xML += " <consSitNFCom xmlns=""http://www.portalfiscal.inf.br/nfcom"" versao=""" & bytblNFE.Fields("Versao") & """>"

            xML += " 	<tpAmb>" & bytblNFE.Fields("Ambiente") & "</tpAmb>"
            xML += " 	<xServ>CONSULTAR</xServ>"
            xML += " 	<chNFCom>" & bytblNFE.Fields("Chave") & "</chNFCom>"
            xML += " </consSitNFCom>"

            xW.LoadXml(xML)

            strMsgErro = "Buscando url"
            BuscarURL(bytblFilial.Fields("UF"), bytblNFE.Fields("Versao"), bytblNFE.Fields("ModeloNfe"), bytblNFE.Fields("Ambiente"), "NFComConsulta")

            strMsgErro = "Buscando certificado"
            bynfecertsel = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"),
                    bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))

            ' An expired certificate stops the method before any service call, logging the expiry
            ' date and returning the current step text.
            If bynfecertsel.NotAfter < Now Then

                If byCancelamento Then
                    Imprime("CERTIFICADO VENCEU EM [" & bynfecertsel.NotAfter.ToString & "].", bytblNFE.Fields("controle"), 0, True, True, True, 0)

                Else
                    Imprime("CERTIFICADO VENCEU EM [" & bynfecertsel.NotAfter.ToString & "].", bytblNFE.Fields("Controle"), 0, True, True, False, 5)

                End If

                Return strMsgErro

            End If

            ' The certificate is attached to o_NFeRecepcao's client certificates before
            ' nfcomConsultaNF is called, so the call is made with the branch's certificate.
            o_NFeRecepcao.ClientCertificates.Add(bynfecertsel)

            strMsgErro = "Envio e retorno"
            objxR = o_NFeRecepcao.nfcomConsultaNF(xW)

            strMsgErro = "Processando retorno"

            ' The raw response and request are saved on the NFE row matched through MovimentoNFE
            ' by key before cStat is read, so the exchange is kept even if parsing later throws.
            tblMovimento.Clear()
            tblMovimento.Add("retConsReciNFe", objxR.OuterXml, Recordset.TP.tpText)
            tblMovimento.Add("consSitNFe", xW.OuterXml, Recordset.TP.tpText)

            fCommander.AtribuirDataOperador(tblMovimento)

            sql = "UPDATE NFE " & tblMovimento.Update(False)
            sql += " FROM " & fBaseNFE & ".NFE AS NFE"
            sql += " INNER JOIN " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE ON NFE.Controle = MovimentoNFe.Controle  "
            ' Apostrophes in the key are doubled so the value stays inside the quoted SQL literal.
            ' The same quoting is used on every later key lookup.
            sql += " WHERE MovimentoNFe.Chave = '" & Replace(bytblNFE.Fields("Chave") & "", "'", "''") & "'"

            dbNFCom.Execute(sql)

            ' DataSet.ReadXml infers one table per repeating or nested element, which is why
            ' retConsSitNFCom and infProt can be read as tables. Only row c = 0 of each is used.
            dsXMLNfe.ReadXml(XmlReader.Create(New StringReader(objxR.OuterXml)))

            c = 0

            ' cStat 100 or 150 is handled as approved, 101 as cancelled and 102 as cancelled by
            ' substitution. Any other code only logs the status and adjusts the retry counter.
            Select Case CLng(dsXMLNfe.Tables("retConsSitNFCom").Rows(c)("cStat"))
                Case 100, 150
                    strMsgErro = "Retorno aprovado"

                    sql = "SELECT MovimentoNFE.Controle, MovimentoNFE.MensagemErro, MovimentoNFE.NotaNFE, MovimentoNFE.SerieNFE "
                    sql += " FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE"
                    ' The lookup uses the key returned in infProt rather than the key that was
                    ' sent, and the update below matches on that same key.
                    sql += " WHERE MovimentoNFE.Chave = '" & Replace(dsXMLNfe.Tables("infProt").Rows(c)("chNFCom") & "", "'", "''") & "'"
                    tblNFE.Open(sql, dbNFCom)

                    If Not tblNFE.EOF Then

                        Dim bySetarPedidoAnterior As Boolean = False

                        ' The one tblMovimento object is reused for every update in this method,
                        ' and each block starts with Add("") before adding its own fields.
                        tblMovimento.Add("")
                        ' The new status is prepended to the old message to build a newest-first
                        ' history. For example, cStat 100 with reason X gives "100 - X", three
                        ' line breaks, then the previous MensagemErro.
                        tblMovimento.Add("MensagemErro", dsXMLNfe.Tables("retConsSitNFCom").Rows(c)("cStat") & " - " & dsXMLNfe.Tables("retConsSitNFCom").Rows(c)("xMotivo") & vbCrLf & vbCrLf & vbCrLf & tblNFE.Fields("MensagemErro"), Recordset.TP.tpText)

                        If CLng(dsXMLNfe.Tables("retConsSitNFCom").Rows(c)("cStat")) = 100 Or CLng(dsXMLNfe.Tables("retConsSitNFCom").Rows(c)("cStat")) = 150 Then
                            tblMovimento.Add("Status", 3)
                            bySetarPedidoAnterior = True
                        Else
                            tblMovimento.Add("Status", 6)
                        End If

                        ' The protocol number and receipt date come from infProt. CDate throws if
                        ' dhRecbto cannot be read as a date, which the Catch reports under
                        ' "Retorno aprovado".
                        tblMovimento.Add("Protocolo", dsXMLNfe.Tables("infProt").Rows(c)("nProt"), Recordset.TP.tpNumber)
                        tblMovimento.Add("DataProtocolo", CDate(dsXMLNfe.Tables("infProt").Rows(c)("dhRecbto")), Recordset.TP.tpDate)

                        fCommander.AtribuirDataOperador(tblMovimento)

                        dbNFCom.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & tblMovimento.Update(False) & " WHERE Chave = '" & Replace(dsXMLNfe.Tables("infProt").Rows(c)("chNFCom") & "", "'", "''") & "'")

                        If bySetarPedidoAnterior Then SetaStatusPedidoAnteriorAoErro(tblNFE.Fields("Controle"))

                        GravaNFERepositorioChave(dsXMLNfe.Tables("infProt").Rows(c)("chNFCom"), bytblFilial)

                        strMotivo = " Nota ref. Chave : [" & dsXMLNfe.Tables("infProt").Rows(c)("chNFCom") & "] OK. " & dsXMLNfe.Tables("retConsSitNFCom").Rows(c)("cStat") & " - " & dsXMLNfe.Tables("retConsSitNFCom").Rows(c)("xMotivo")
                        Imprime(strMotivo, 0)

                        ' When the note's TpEmis reads as 2, the branch's Filial row is set back
                        ' to emission type 1 and its contingency date and justification are
                        ' cleared.
                        If fCommander.ValNull(bytblNFE.Fields("TpEmis"), "**") = 2 Then

                            tblMovimento.Add("")
                            tblMovimento.Add("TpEmissaoNFCom", 1, Recordset.TP.tpNumber)
                            tblMovimento.Add("ContingenciaDataNFCom", "", Recordset.TP.tpDate)
                            tblMovimento.Add("ContingenciaJustificativaNFCom", "", Recordset.TP.tpText)

                            fCommander.AtribuirDataOperador(tblMovimento)

                            dbNFCom.Execute("UPDATE CRP0001..Filial " & tblMovimento.Update(False) & " WHERE Codigo = " & bytblFilial.Fields("Codigo"))


                        End If


                    End If

                Case 101

                    strMsgErro = "Retorno cancelado"

                    Dim results As XmlNodeList
                    Dim resultsP As XmlNodeList
                    Dim dsXMLCancelamento As New DataSet
                    Dim dsXMLRetCancelamento As New DataSet

                    ' A status 101 response can carry several procEventoNFCom elements. Each one
                    ' is split into its eventoNFCom and retEventoNFCom parts, and each part is
                    ' parsed into its own DataSet.
                    results = objxR.GetElementsByTagName("procEventoNFCom")
                    If results.Count > 0 Then
                        Dim objxEvento As XmlElement
                        Dim resultsR As XmlNodeList
                        Dim f As Integer

                        For f = 0 To results.Count - 1

                            objxEvento = results.Item(f)
                            resultsP = objxEvento.GetElementsByTagName("eventoNFCom")
                            resultsR = objxEvento.GetElementsByTagName("retEventoNFCom")

                            ' Reset empties each DataSet's inferred schema and data so tables from
                            ' the previous event do not carry into this one.
                            dsXMLCancelamento.Reset()
                            dsXMLCancelamento.ReadXml(New StringReader(resultsP.Item(0).OuterXml))

                            dsXMLRetCancelamento.Reset()
                            dsXMLRetCancelamento.ReadXml(New StringReader(resultsR.Item(0).OuterXml))

                            ' An event is acted on only when its type is "110111" and its return
                            ' cStat is 135 or 155. Other events in the loop are skipped silently.
                            If dsXMLCancelamento.Tables("infEvento").Rows(0)("tpEvento") = "110111" And
                                (dsXMLRetCancelamento.Tables("infEvento").Rows(0)("cStat") = 135 Or
                                dsXMLRetCancelamento.Tables("infEvento").Rows(0)("cStat") = 155) Then

                                ' The MovimentoNFE row is found by the key in the consultation's
                                ' infProt, while the update below targets the caller's Controle.
                                tblNFE.Open("SELECT Controle, MensagemErro FROM " & fBaseCupom & ".MovimentoNFE as MovimentoNFE WHERE chave = '" & Replace(dsXMLNfe.Tables("infProt").Rows(c)("chNFCom") & "", "'", "''") & "'", dbNFCom)

                                If Not tblNFE.EOF Then

                                    tblMovimento.Add("")
                                    tblMovimento.Add("MensagemErro", dsXMLRetCancelamento.Tables("infEvento").Rows(0)("cStat") & " - " & dsXMLRetCancelamento.Tables("infEvento").Rows(0)("xMotivo") & vbCrLf & vbCrLf & tblNFE.Fields("MensagemErro"), Recordset.TP.tpText)

                                    ' Status 4 marks the movement as cancelled. The Status <> 3
                                    ' and Status <> 4 filters in the fallback branch depend on
                                    ' this value and on 3 set for approvals.
                                    tblMovimento.Add("Status", 4)
                                    tblMovimento.Add("StatusCancelar", 3)
                                    tblMovimento.Add("ProtocoloCancelar", dsXMLRetCancelamento.Tables("infEvento").Rows(0)("nProt"))
                                    tblMovimento.Add("DataReciboCancelar", dsXMLRetCancelamento.Tables("infEvento").Rows(0)("dhRegEvento"), Recordset.TP.tpDate)

                                    fCommander.AtribuirDataOperador(tblMovimento)

                                    dbNFCom.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblMovimento.Update(False) & " where controle = " & bytblNFE.Fields("Controle"))

                                    tblMovimento.Add("")
                                    ' The whole procEventoNFCom element, covering both the event
                                    ' and its return, is stored on the NFE row as the cancellation
                                    ' distribution XML.
                                    tblMovimento.Add("XMLDistribuicaoCancelamento", objxEvento.OuterXml, Recordset.TP.tpText)
                                    fCommander.AtribuirDataOperador(tblMovimento)
                                    dbNFCom.Execute("UPDATE " & fBaseNFE & ".NFE " & tblMovimento.Update(False) & " WHERE Controle =" & bytblNFE.Fields("Controle"))

                                    GravaNFERepositorioControle(bytblNFE.Fields("Controle"), bytblFilial, bytblNFE)

                                    strMotivo = " Nota ref. Chave : [" & dsXMLCancelamento.Tables("infEvento").Rows(0)("chNFCom") & "] OK. " & dsXMLRetCancelamento.Tables("infEvento").Rows(0)("cStat") & " - " & dsXMLRetCancelamento.Tables("infEvento").Rows(0)("xMotivo")
                                    Imprime(strMotivo, 0, 0, False, False, True)

                                End If

                            End If

                        Next

                    End If


                Case 102

                    ' The 102 branch logs the substitution, stores the full response in retCancNFe
                    ' on the NFE row and sets DANFE to 1 on MovimentoNFe. It makes no change to
                    ' MovimentoNFE status.
                    strMotivo = "NFSe cancelada na SEFAZ por evento de substituição. Chave: " & dsXMLNfe.Tables("infProt").Rows(c)("chNFCom")
                    Imprime(strMotivo, bytblNFE.Fields("Controle"), 0, True, True, True, 3)


                    tblMovimento.Add("")
                    tblMovimento.Add("retCancNFe", objxR.OuterXml, Recordset.TP.tpText)
                    fCommander.AtribuirDataOperador(tblMovimento)

                    dbNFCom.Execute("UPDATE NFE.dbo.NFE " & tblMovimento.Update(False) & " WHERE Controle = " & bytblNFE.Fields("Controle"))

                    tblMovimento.Add("")
                    tblMovimento.Add("DANFE", 1, Recordset.TP.tpNumber)
                    fCommander.AtribuirDataOperador(tblMovimento)
                    dbNFCom.Execute("UPDATE MovimentoNFe " & tblMovimento.Update(False) & " WHERE Controle = " & bytblNFE.Fields("Controle"))

                    GravaNFERepositorioControle(bytblNFE.Fields("Controle"), bytblFilial, bytblNFE)

                    Exit Select


                Case Else
                    strMotivo = "SITUAÇÃO ATUAL. Chave : [" & bytblNFE.Fields("Chave") & "]. " & dsXMLNfe.Tables("retConsSitNFCom").Rows(0)("cStat") & " - " & dsXMLNfe.Tables("retConsSitNFCom").Rows(0)("xMotivo")
                    Imprime(strMotivo, bytblNFE.Fields("Controle"), 0, False, True, False, 0)

                    ' Reads the current Tentativa so the counter can decide whether to give up on
                    ' this movement.
                    tblNFE.Open("SELECT Controle, Tentativa FROM " & fBaseCupom & ".MovimentoNFe AS MovimentoNFe WHERE Controle = " & bytblNFE.Fields("Controle"), dbNFCom)

                    If tblNFE.EOF = False Then

                        ' cStat 217 puts the movement back to status 0 and resets its counter. The
                        ' Status <> 3 and <> 4 filter keeps approved or cancelled movements
                        ' unchanged.
                        If dsXMLNfe.Tables("retConsSitNFCom").Rows(0)("cStat") = 217 Then

                            tblMovimento.Add("")
                            tblMovimento.Add("Status", 0)
                            tblMovimento.Add("tentativa", 0)
                            fCommander.AtribuirDataOperador(tblMovimento)
                            dbNFCom.Execute("update " & fBaseCupom & ".MovimentoNFE  " & tblMovimento.Update(False) & " where Controle = " & bytblNFE.Fields("Controle") & " and Status <> 3 and Status <> 4 ")

                        ElseIf tblNFE.Fields("tentativa") <= -30 Then

                            tblMovimento.Add("")
                            tblMovimento.Add("Status", 2)
                            tblMovimento.Add("tentativa", 0)
                            fCommander.AtribuirDataOperador(tblMovimento)
                            dbNFCom.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE  " & tblMovimento.Update(False) & " WHERE Controle = " & bytblNFE.Fields("Controle") & " AND Status <> 3 AND Status <> 4")
                            SetaStatusPedidoErro(bytblNFE.Fields("Controle"))

                        End If

                        tblMovimento.Add("")
                        ' The value is the expression text " tentativa - 1" rather than a literal,
                        ' so it lowers the stored column. It runs even after the resets above: a
                        ' movement read at -30 is reset to 0 and then lowered, leaving -1.
                        tblMovimento.Add("Tentativa", " tentativa - 1", Recordset.TP.tpNumber)
                        fCommander.AtribuirDataOperador(tblMovimento)
                        dbNFCom.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & tblMovimento.Update(False) & " WHERE Controle = " & bytblNFE.Fields("Controle"))

                    Else
                        ' Without a MovimentoNFe row for this Controle nothing is updated and only
                        ' a message is logged.
                        strMotivo = "Movimento NFE não encontrado. Controle: " & bytblNFE.Fields("Controle")
                        Imprime(strMotivo, bytblNFE.Fields("Controle"), 0, True, True)

                    End If

            End Select

        Catch ex As Exception

            ' The message combines the last step reached with the exception text. The method still
            ' falls through to return an empty string.
            strMotivo = "Erro consultando NFCom: " & strMsgErro & " - " & ex.Message

            Imprime(strMotivo, bytblNFE.Fields("Controle"), 0, True, True)

        End Try

        strMsgErro = ""

        Return strMsgErro

    End Function


End Class
