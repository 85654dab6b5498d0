' Sends one signed NF-e or NFC-e document to the authorization web service in synchronous mode and
' records the reply in the database. The endpoint is chosen first, then the branch certificate is
' loaded and attached to the shared o_NFeRecepcao client. The document is sent, wrapped in a
' message object for MG, and the raw reply is stored. The reply is then parsed into a DataSet
' whose batch cStat picks the branch that updates MovimentoNFE. Option Compare Text makes every
' string comparison here case-insensitive, so a UF of "mg" also takes the MG path.
Option Compare Text

Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data
Imports CentralDranolix.Net
Imports CentralDranolix.Net.Recordset

Partial Public Class NFE

#Region "Variaveis Locais"
#End Region

    ''' <summary>
    ''' Each stage reports failure through Imprime with the note's Controle and ends the sub, so
    ''' callers see no exception from the steps inside a Try. bytblNfe must expose Controle,
    ''' NotaNFe, Versao, ModeloNfe, Ambiente and TpEmis, and bytblFilial must expose UF and the
    ''' certificate fields.
    ''' </summary>
    Sub NFeAutorizacaoSincrono4(ByVal bytblFilial As Recordset, ByVal docXML As XmlDocument, ByVal bytblNfe As Recordset)

        Dim cert As New X509Certificate2
        Dim childXMLElement_retEnviNFe As System.Xml.XmlElement
        Dim ds As New DataSet
        Dim bytblMovNfe As New Recordset
        Dim tblNFePendencia As New Recordset
        Dim sSQL As String

        DebugLog("Início: Web Service Envio - 1")
        Try
            ' BuscarURL4 is called directly, whatever the Versao field holds, with byNacional
            ' False and the note's TpEmis. If it throws, nothing is sent and no certificate is
            ' read.
            BuscarURL4(bytblFilial.Fields("UF"), "NfeAutorizacao", bytblNfe.Fields("Versao"), bytblNfe.Fields("Modelonfe"), bytblNfe.Fields("Ambiente"), False, bytblNfe.Fields("TpEmis"))
        Catch ex As Exception
            Dim Msg As String = "Erro carregando URL UF: " & bytblFilial.Fields("UF") & ". Nota: [" & bytblNfe.Fields("Notanfe") & "]. Erro: " & ex.Message
            Imprime(Msg, bytblNfe.Fields("Controle"), 0, True, True)
            Exit Sub
        End Try

        DebugLog("Início: Web Service Envio - 2")
        Try
            cert = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))
            ' The check compares against local time, so a certificate expiring later today still
            ' passes.
            If (cert.NotAfter < Now) Then
                Dim Msg As String = "CERTIFICADO VENCEU EM [" & cert.NotAfter.ToString & "]."
                Imprime(Msg, bytblNfe.Fields("Controle"), 0, True, True)
                Exit Sub
            End If
        Catch ex As Exception
            Dim Msg As String = "Erro ao ler Certificado. Nota: [" & bytblNfe.Fields("NotaNFe") & "]"
            Imprime(Msg, bytblNfe.Fields("Controle"), 0, True, True)
            Exit Sub
        End Try

        ' The certificate goes on the shared o_NFeRecepcao client, which both send calls below
        ' use.
        o_NFeRecepcao.ClientCertificates.Add(cert)
        fCommander.GravarLog("Fim: Obter Certificado - " & Now, True)

        Try

            DebugLog("Início: Web Service Envio - 3")

            ' Only MG notes that are not TpEmis 6 are wrapped. Model 55 picks the NF-e message
            ' type and any other model picks the NFC-e one. xNota is late-bound, so Any is
            ' resolved at run time.
            If (bytblFilial.Fields("UF") = "MG") And (bytblNfe.Fields("TpEmis") <> 6) Then

                Dim xNota As Object
                If bytblNfe.Fields("ModeloNfe") = 55 Then
                    xNota = New MGNFeAutorizacao4.nfeDadosMsg
                Else
                    xNota = New MGNFCeAutorizacao4.nfeDadosMsg
                End If

                ' The declaration is removed, whichever quotes it uses. The document is then
                ' wrapped as a node inside nfeDadosMsg, and a declaration cannot appear there.
                docXML.LoadXml(docXML.OuterXml.Replace("<?xml version='1.0' encoding='UTF-8'?>", ""))
                If TypeOf docXML.FirstChild Is XmlDeclaration Then docXML.RemoveChild(docXML.FirstChild)
                xNota.Any = New XmlNode() {docXML}
                ' The MG service returns a message object, and its first Any node is taken as the
                ' reply element. The other path returns the element directly.
                childXMLElement_retEnviNFe = o_NFeRecepcao.nfeAutorizacaoLote(xNota).Any(0)
            Else
                childXMLElement_retEnviNFe = o_NFeRecepcao.nfeAutorizacaoLote(docXML)
            End If

            DebugLog("Início: Web Service Envio - 4")
            ' The raw reply is written to nfe.retConsReciNFe before any parsing, so it is kept
            ' even if the steps below throw.
            tblNFePendencia.Clear()
            tblNFePendencia.Add("retConsReciNFe", childXMLElement_retEnviNFe.OuterXml, TP.cmpto)
            fCommander.AtribuirDataOperador(tblNFePendencia)
            sSQL = "update nfe " & tblNFePendencia.Update & " from " & fBaseNFE & ".nfe as nfe " & _
            "inner join " & fBaseCupom & ".MovimentoNFE as MovimentoNFE on nfe.controle = movimentonfe.controle " & _
            "where movimentonfe.controle = " & bytblNfe.Fields("Controle")
            dbNFE.Execute(sSQL)
            ' ReadXml infers one table per element, such as retEnviNFe, infProt and infRec. Row 0
            ' of retEnviNFe holds the root's cStat, xMotivo and dhRecbto.
            ds.ReadXml(XmlReader.Create(New StringReader(childXMLElement_retEnviNFe.OuterXml)))
            If ds.Tables("retEnviNFe").Rows(0).Item("cStat") = 104 Then ' O lote foi processado
                ' Every infProt row is handled. If the reply has no infProt element, the table
                ' lookup returns Nothing and the outer Catch reports the error.
                For intCount As Integer = 0 To ds.Tables("infProt").Rows.Count - 1
                    If ds.Tables("infProt").Rows(intCount)("cStat") = 100 Or _
                       ds.Tables("infProt").Rows(intCount)("cStat") = 150 Or _
                       ds.Tables("infProt").Rows(intCount)("cStat") = 110 Or _
                       ds.Tables("infProt").Rows(intCount)("cStat") = 301 Or _
                       ds.Tables("infProt").Rows(intCount)("cStat") = 302 Or _
                       ds.Tables("infProt").Rows(intCount)("cStat") = 303 Then

                        ' The row is found by the protocol's chNFe, with quotes doubled by
                        ' LiteralSQL. If no MovimentoNFE row has that key, this protocol causes no
                        ' update at all.
                        bytblMovNfe.Open("select controle, TpEmis, FilialNFe, Mensagemerro, NotaNFE, SerieNFE from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where chave = '" & LiteralSQL(ds.Tables("infProt").Rows(intCount)("chNFe")) & "'", dbNFE, True, 0, 10)
                        If Not bytblMovNfe.EOF Then

                            Dim enviarEmail As Boolean = False

                            tblNFePendencia.Clear()
                            ' The new result goes in front of the old message, with a blank line
                            ' between them. For example, "100 - text" plus old "x" gives "100 -
                            ' text", CRLF, CRLF, "x".
                            tblNFePendencia.Add("Mensagemerro", ds.Tables("infProt").Rows(intCount)("cStat") & " - " & ds.Tables("infProt").Rows(intCount)("xMotivo") & vbCrLf & vbCrLf & bytblMovNfe.Fields("mensagemerro"), TP.cmpto)

                            ' Codes 100 and 150 set STATUS 3 and start the follow-up steps. Codes
                            ' 110, 301, 302 and 303 only set STATUS 6.
                            If ds.Tables("infProt").Rows(intCount)("cStat") = 100 Or ds.Tables("infProt").Rows(intCount)("cStat") = 150 Then

                                tblNFePendencia.Add("STATUS", 3, TP.Inteiro)
                                tblNFePendencia.Add("EmailEnviado", 5, TP.Logico)

                                enviarEmail = True

                            Else
                                tblNFePendencia.Add("STATUS", 6, TP.Inteiro)
                            End If

                            ' If nProt is missing or unusable, Protocolo is simply left out. A
                            ' missing dhRecbto on the next line makes CDate throw, which goes to
                            ' the outer Catch.
                            Try
                                tblNFePendencia.Add("Protocolo", ds.Tables("infProt").Rows(intCount)("nProt"), TP.Inteiro)
                            Catch ex As Exception
                            End Try
                            tblNFePendencia.Add("DataProtocolo", CDate(ds.Tables("infProt").Rows(intCount)("dhRecbto")), TP.DataHora)

                            fCommander.AtribuirDataOperador(tblNFePendencia)
                            ' This update is keyed by CHAVE, while the 218/204/205 branch updates
                            ' by the batch's Controle.
                            dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblNFePendencia.Update & " where CHAVE = '" & LiteralSQL(ds.Tables("infProt").Rows(intCount)("chNFe")) & "'")

                            ' The order is: restore the previous order status, assign the entry
                            ' key, then record GNRE. All three use the MovimentoNFE row's
                            ' Controle.
                            If enviarEmail = True Then
                                SetaStatusPedidoAnteriorAoErro(bytblMovNfe.Fields("controle"))
                                AtribuirChaveNotaEntrada(bytblMovNfe.Fields("Controle"), bytblMovNfe.Fields("NotaNFE"), bytblMovNfe.Fields("SerieNFE"), ds.Tables("infProt").Rows(intCount)("chNFe"))
                                GravarGNRE(bytblMovNfe.Fields("Controle"))
                            End If

                            fCommander.GravarLog("Início: Grava Repositorio - " & Now.ToString, True)
                            ' The repository write and the OK message run for STATUS 3 and STATUS
                            ' 6 alike.
                            GravaNFERepositorioChave(ds.Tables("infProt").Rows(intCount)("chNFe"), bytblFilial)
                            fCommander.GravarLog("Fim: Grava Repositorio - " & Now.ToString, True)

                            fCommander.GravarLog("Início: Imprime NF Ref. - " & Now.ToString, True)
                            Dim Msg As String = " Nota ref. Chave : [" & ds.Tables("infProt").Rows(intCount)("chNFe") & "] OK. " & ds.Tables("infProt").Rows(intCount)("cStat") & " - " & ds.Tables("infProt").Rows(intCount)("xMotivo")
                            Imprime(Msg, 0, 0, False, False)
                            fCommander.GravarLog("Fim: Imprime NF Ref. - " & Now.ToString, True)

                            ' For any model other than 55, Movimento gets ECFStatus 12, matched on
                            ' the Controle passed in.
                            If bytblNfe.Fields("ModeloNFe") <> 55 Then
                                tblNFePendencia.Clear()
                                tblNFePendencia.Add("ECFStatus", 12, TP.Inteiro)
                                fCommander.AtribuirDataOperador(tblNFePendencia)
                                dbNFE.Execute("update " & fBaseCupom & ".Movimento " & tblNFePendencia.Update & " where Controle = " & bytblNfe.Fields("Controle"))

                                ' A null tpemis becomes "**", which never equals 9. Only tpemis 9
                                ' resets the contingency fields. They are reset first on every
                                ' PDVTerminal row whose NFCeContingenciaDataSaida has passed or is
                                ' null, then on that branch's PDVTerminalFilial rows under the
                                ' same date condition.
                                If fCommander.ValNull(bytblMovNfe.Fields("tpemis"), "**") = 9 Then
                                    tblNFePendencia.Add("", Nothing, TP.Inteiro)
                                    tblNFePendencia.Add("NFCeTipoEmissao", 1, TP.Logico)
                                    tblNFePendencia.Add("NFCeContingenciaData", "", TP.DataHora)
                                    tblNFePendencia.Add("NFCeContingenciaJustificativa", "", TP.cmpto)
                                    fCommander.AtribuirDataOperador(tblNFePendencia)
                                    dbNFE.Execute("UPDATE PDVTerminal " & tblNFePendencia.Update & " WHERE (NFCeContingenciaDataSaida < GETDATE() OR NFCeContingenciaDataSaida IS NULL)")

                                    tblNFePendencia.Add("", Nothing, TP.Inteiro)
                                    tblNFePendencia.Add("NFCeTipoEmissao", 1, TP.Logico)
                                    tblNFePendencia.Add("NFCeContingenciaData", "", TP.DataHora)
                                    tblNFePendencia.Add("NFCeContingenciaJustificativa", "", TP.cmpto)
                                    fCommander.AtribuirDataOperador(tblNFePendencia)
                                    dbNFE.Execute("UPDATE PDVTerminalFilial " & tblNFePendencia.Update & " WHERE Filial = " & bytblMovNfe.Fields("FilialNFE") & " AND (NFCeContingenciaDataSaida < GETDATE() OR NFCeContingenciaDataSaida IS NULL)")
                                End If
                            End If
                        End If

                    ElseIf ds.Tables("infProt").Rows(intCount)("cStat") = 218 Or ds.Tables("infProt").Rows(intCount)("cStat") = 204 Or ds.Tables("infProt").Rows(intCount)("cStat") = 205 Then 'Duplicidade de NF-e

                        ' Codes 218, 204 and 205 set STATUS 5 without adding a message, keyed by
                        ' the batch's Controle rather than the protocol key.
                        tblNFePendencia.Clear()
                        tblNFePendencia.Add("STATUS", 5, TP.Inteiro)
                        fCommander.AtribuirDataOperador(tblNFePendencia)
                        dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFe " & tblNFePendencia.Update & " where Controle = " & bytblNfe.Fields("Controle"))

                    Else
                        ' Any other protocol code is only reported through Imprime, and
                        ' MovimentoNFE is left unchanged.
                        Dim Msg As String = "Erro. " & ds.Tables("infProt").Rows(intCount)("cStat") & " - " & ds.Tables("infProt").Rows(intCount)("xMotivo")
                        Imprime(Msg, bytblNfe.Fields("Controle"), 0, True, True)
                    End If
                Next

            ElseIf ds.Tables("retEnviNFe").Rows(0).Item("cStat") = 103 Then 'Nota aceita e aguardando processamento

                ' The previous message is read so it can be kept under the new text, as in the 104
                ' branch.
                bytblMovNfe.Open("select controle,Mensagemerro from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where Controle = " & bytblNfe.Fields("Controle"), dbNFE, True, 0, 10)

                tblNFePendencia.Clear()

                tblNFePendencia.Add("Mensagemerro", FormatDateTime(ds.Tables("retEnviNFe").Rows(0)("dhRecbto")) & "    " & ds.Tables("retEnviNFe").Rows(0)("cStat") & " - " & ds.Tables("retEnviNFe").Rows(0)("xMotivo") & vbCrLf & vbCrLf & bytblMovNfe.Fields("mensagemerro"), TP.cmpto)

                ' The receipt number comes from infRec. If that element is missing, the outer
                ' Catch reports the error.
                tblNFePendencia.Add("recibo", ds.Tables("infRec").Rows(0)("nRec"), TP.Inteiro)
                tblNFePendencia.Add("datarecibo", CDate(ds.Tables("retEnviNFe").Rows(0)("dhRecbto")), TP.DataHora)
                tblNFePendencia.Add("STATUS", 1, TP.Inteiro)

                fCommander.AtribuirDataOperador(tblNFePendencia)
                ' The Status <> 3 and <> 4 filter stops this step from moving a row that is
                ' already at status 3 or 4 back to status 1.
                dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblNFePendencia.Update & " where controle = " & bytblNfe.Fields("Controle") & " and Status <> 3 and Status <> 4 ")

                Dim Msg As String = " Nota: [" & bytblNfe.Fields("NotaNFe") & "] OK. " & FormatDateTime(ds.Tables("retEnviNFe").Rows(0)("dhRecbto")) & " - " & ds.Tables("retEnviNFe").Rows(0)("cStat") & " - " & ds.Tables("retEnviNFe").Rows(0)("xMotivo")
                Imprime(Msg, bytblNfe.Fields("Controle"), 0, False)

            ElseIf ds.Tables("retEnviNFe").Rows(0).Item("cStat") = 402 Then
                ' Code 402 gets its own message asking for accents to be removed. Every other
                ' batch code falls to the generic error below.
                Dim Msg As String = "Erro Nota: [" & bytblNfe.Fields("Notanfe") & "]. NECESSÁRIO REMOVER ACENTUAÇÃO - " & ds.Tables("retEnviNFe").Rows(0).Item("cStat") & " - " & ds.Tables("retEnviNFe").Rows(0).Item("xMotivo")
                Imprime(Msg, bytblNfe.Fields("Controle"), 0, True, True)
            Else
                Dim Msg As String = "Erro Nota: [" & bytblNfe.Fields("Notanfe") & "]. Erro: " & ds.Tables("retEnviNFe").Rows(0).Item("cStat") & " - " & ds.Tables("retEnviNFe").Rows(0).Item("xMotivo")
                Imprime(Msg, bytblNfe.Fields("Controle"), 0, True, True)
            End If

        Catch ex As Exception
            Dim Msg As String = "Erro ao tentar receber retorno do envio do lote. Nota: [" & bytblNfe.Fields("Notanfe") & "]. Erro: " & ex.Message
            Imprime(Msg, bytblNfe.Fields("Controle"), 0, True, True, False, 5)
        End Try

        DebugLog("Fim: Web Service Envio")

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a SQL string literal. For example,
    ''' ab'c becomes ab''c. Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function LiteralSQL(ByVal valor As Object) As String
        Return Convert.ToString(valor).Replace("'", "''")
    End Function

    ''' <summary>
    ''' byNacional defaults to False and tpEmis to 1, so callers that leave them out send those
    ''' values on.
    ''' </summary>
    Sub BuscarURL(ByVal byUF As String, ByVal byClasse As String, ByVal byVersao As String, ByVal byModelo As String, ByVal byAmbiente As String, Optional ByVal byNacional As Boolean = False, Optional ByVal tpEmis As Integer = 1)

        ' Only the exact text "4.00" uses BuscarURL4, which receives the given tpEmis. Other
        ' versions go to BuscarURL3, which receives no tpEmis.
        If byVersao = "4.00" Then
            BuscarURL4(byUF, byClasse, byVersao, byModelo, byAmbiente, byNacional, tpEmis)
        Else
            BuscarURL3(byUF, byClasse, byVersao, byModelo, byAmbiente, byNacional)
        End If

    End Sub

End Class
