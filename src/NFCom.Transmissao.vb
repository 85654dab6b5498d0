' Sends an NFCom document to the reception web service and later polls documents still awaiting a
' result, recording each outcome in the MovimentoNFE and NFE tables. TransmiteNFCom finds the
' endpoint, attaches the branch certificate to the o_NFeRecepcao client, gzips and Base64-encodes
' the XML, then branches on the returned cStat. A pending answer sets Status 5, which is the
' filter RetornoNFCom uses when it hands rows to ConsultaNFCom. SQL is built by concatenating the
' database names in fBaseCupom and fBaseNFE, so they and dbNFCom must be set before either method
' runs. Option Compare Text makes string comparisons, such as the Versao check, case-insensitive.
Option Compare Text

Imports CentralDranolix.Net
Imports System.Security.Cryptography.X509Certificates
Imports System
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Linq

Imports System.Drawing.Drawing2D
Imports System.Drawing

Partial Public Class NFCom

    ''' <summary>
    ''' Connection on which every SQL statement in this class is executed.
    ''' </summary>
    Dim dbNFCom As Connection
    ''' <summary>
    ''' When above zero, RetornoNFCom polls only rows belonging to this terminal.
    ''' </summary>
    Dim fTerminal As Long
    ''' <summary>
    ''' Database name placed before the MovimentoNFE and Movimento tables in the SQL.
    ''' </summary>
    Dim fBaseCupom As String
    ''' <summary>
    ''' Database name placed before the NFE table that receives the raw response.
    ''' </summary>
    Dim fBaseNFE As String
    Dim fCommander As Commander
    ''' <summary>
    ''' Late-bound client: TransmiteNFCom adds the certificate to its ClientCertificates and calls
    ''' nfcomRecepcao on it.
    ''' </summary>
    Dim o_NFeRecepcao As Object


#Region "TRANSMISSÃO"

    ''' <summary>
    ''' The return value doubles as a progress label: each step assigns its name so the Catch
    ''' message shows where it failed, and a normal finish resets it to empty; an expired
    ''' certificate exits early and returns "Buscando certificado".
    ''' </summary>
    Public Function TransmiteNFCom(bytblFilial As Recordset, docXML As XmlDocument, byTblNFe As Recordset) As Object

        Dim oCertificadoNFE As New X509Certificate2
        Dim oRetNFe As XmlElement
        Dim dsRetorno As New DataSet
        Dim tblMovimentoNFe As New Recordset
        Dim tblRetorno As New Recordset
        TransmiteNFCom = ""

        Try

            TransmiteNFCom = "Buscando URL de envio"
            BuscarURL(bytblFilial("UF"), byTblNFe("Versao"), byTblNFe("Modelonfe"), byTblNFe("Ambiente"), "NFComRecepcao")

            TransmiteNFCom = "Buscando certificado"
            oCertificadoNFE = ObterCertificado(bytblFilial("CertificadoBase64"), bytblFilial("Certificado"), bytblFilial("CertificadoSenha"), bytblFilial("CertificadoA3"), bytblFilial("CertificadoA3Senha"))

            ' Expiry is checked before anything is sent, and the failure is printed against the
            ' document's Controle.
            If oCertificadoNFE.NotAfter < Now Then
                Imprime("CERTIFICADO VENCEU EM [" & oCertificadoNFE.NotAfter.ToString & "].", byTblNFe("Controle"), 0, True, True, False, 0)
                Exit Function
            End If

            With o_NFeRecepcao
                .ClientCertificates.Add(oCertificadoNFE)
            End With

            fCommander.GravarLog("Fim: Obter Certificado - " & Now, True, "", "")

            TransmiteNFCom = "Convertendo para base64 e zipando"
            Dim arrByteInfDocumento() As Byte = Encoding.UTF8.GetBytes(docXML.OuterXml)
            Dim infDocumentoBase64 As String
            Using msi = New System.IO.MemoryStream()
                ' The gzip stream is opened with leaveOpen True and disposed before msi.ToArray,
                ' because the gzip trailer is only written on dispose; reading msi inside this
                ' block would give a truncated archive.
                Using gs = New System.IO.Compression.GZipStream(msi, System.IO.Compression.CompressionMode.Compress, True)
                    gs.Write(arrByteInfDocumento, 0, arrByteInfDocumento.Length)
                End Using

                infDocumentoBase64 = Convert.ToBase64String(msi.ToArray())
            End Using

            TransmiteNFCom = "Envio/Retorno"
            oRetNFe = o_NFeRecepcao.nfcomRecepcao(infDocumentoBase64)


            tblRetorno.Clear()
            ' The raw response is saved on the NFE row joined by Controle before parsing, so it is
            ' kept even if a later step throws.
            tblRetorno.Add("retConsReciNFe", oRetNFe.OuterXml, Recordset.TP.Text)
            fCommander.AtribuirDataOperador(tblRetorno)
            Dim s_SQLMovimentoNFe = "UPDATE NFE " & tblRetorno.Update(False)
            s_SQLMovimentoNFe += " FROM " & fBaseNFE & ".NFE AS NFE"
            s_SQLMovimentoNFe += " INNER JOIN " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE ON NFE.Controle = MovimentoNFe.Controle"
            s_SQLMovimentoNFe += " WHERE MovimentoNFe.Controle = " & byTblNFe("Controle")
            dbNFCom.Execute(s_SQLMovimentoNFe)

            TransmiteNFCom = "Processando retorno"
            ' ReadXml turns each element into a table named after it: retNFCom carries the batch
            ' cStat and infProt the per-document protocol.
            dsRetorno.ReadXml(XmlTextReader.Create(New StringReader(oRetNFe.OuterXml)))

            ' These codes reach the protocol branch; infProt's own cStat then decides between
            ' Status 3 and Status 6.
            Select Case dsRetorno.Tables("retNFCom").Rows(0)("cStat")
                Case 100, 150, 110, 301, 302, 303

                    TransmiteNFCom = "Retorno aprovado"


                    Dim s_SQLSelectMovimentoNFe As String = "SELECT controle, TpEmis, FilialNFe, MensagemErro, NotaNFE, SerieNFE"
                    s_SQLSelectMovimentoNFe += " FROM " & fBaseCupom & ".MovimentoNFE as MovimentoNFE"
                    ' The row is located by the access key from the protocol, not by byTblNFe's
                    ' Controle; if no row matches, nothing is updated.
                    s_SQLSelectMovimentoNFe += " WHERE Chave = '" & TextoSQL(dsRetorno.Tables("infProt").Rows(0)("chNFCom")) & "'"
                    tblMovimentoNFe.Open(s_SQLSelectMovimentoNFe, dbNFCom, True, 0, 10, 0, "")

                    If Not tblMovimentoNFe.EOF Then
                        Dim alterou_status_pedidos_gerados_por_substituicao_de_pedidos_nao_aprovados As Boolean = False

                        tblRetorno.Clear()
                        ' The new message is "cStat - xMotivo", a blank line, then the previous
                        ' MensagemErro, so history builds newest first.
                        tblRetorno.Add("Mensagemerro", dsRetorno.Tables("infProt").Rows(0)("cStat") & " - " & dsRetorno.Tables("infProt").Rows(0)("xMotivo") & vbCrLf & vbCrLf & tblMovimentoNFe("MensagemErro"), Recordset.TP.Text)
                        ' For example, cStat 100 or 150 gives Status 3 and EmailEnviado 5 and
                        ' triggers SetaStatusPedidoAnteriorAoErro; cStat 110 gives Status 6 only.
                        If dsRetorno.Tables("infProt").Rows(0)("cStat") = 100 Or dsRetorno.Tables("infProt").Rows(0)("cStat") = 150 Then
                            tblRetorno.Add("Status", 3, Recordset.TP.Number)
                            tblRetorno.Add("EmailEnviado", 5, Recordset.TP.String)
                            alterou_status_pedidos_gerados_por_substituicao_de_pedidos_nao_aprovados = True
                        Else
                            tblRetorno.Add("Status", 6, Recordset.TP.Number)
                        End If
                        tblRetorno.Add("Protocolo", dsRetorno.Tables("infProt").Rows(0)("nProt"), Recordset.TP.String)
                        ' CDate parses the dhRecbto text; a value it cannot read throws into the
                        ' Catch before MovimentoNFE is updated.
                        tblRetorno.Add("DataProtocolo", CDate(dsRetorno.Tables("infProt").Rows(0)("dhRecbto")), Recordset.TP.Date)
                        fCommander.AtribuirDataOperador(tblRetorno)
                        dbNFCom.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblRetorno.Update(False) & " where CHAVE = '" & TextoSQL(dsRetorno.Tables("infProt").Rows(0)("chNFCom")) & "'")

                        If alterou_status_pedidos_gerados_por_substituicao_de_pedidos_nao_aprovados Then
                            SetaStatusPedidoAnteriorAoErro(tblMovimentoNFe("controle"))
                        End If

                        fCommander.GravarLog("Início: Grava Repositorio - " & Now, True, "", "")
                        Me.GravaNFERepositorioChave(dsRetorno.Tables("infProt").Rows(0)("chNFCom"), bytblFilial)
                        fCommander.GravarLog("Fim: Grava Repositorio - " & Now, True, "", "")

                        fCommander.GravarLog("Início: Imprime NF Ref. - " & Now, True, "", "")
                        Imprime(" Nota ref. Chave : [" & dsRetorno.Tables("infProt").Rows(0)("chNFCom") & "] OK. " & dsRetorno.Tables("infProt").Rows(0)("cStat") & " - " & dsRetorno.Tables("infProt").Rows(0)("xMotivo"), 0, 0, False, False, False, 0)
                        fCommander.GravarLog("Fim: Imprime NF Ref. - " & Now, True, "", "")

                        ' Runs for every code in this branch whenever the row was found, including
                        ' those that set Status 6.
                        CancelaNFComSubstituida(bytblFilial, byTblNFe)

                        ' tpEmis 2 marks a contingency emission; once answered, the branch's
                        ' contingency settings are put back to emission type 1 with empty date and
                        ' justification.
                        If fCommander.ValNull(tblMovimentoNFe("tpemis"), "**") = 2 Then
                            tblRetorno.Add("", Nothing, Recordset.TP.Number)
                            tblRetorno.Add("TpEmissaoNFCom", 1, Recordset.TP.String)
                            tblRetorno.Add("ContingenciaDataNFCom", "", Recordset.TP.Date)
                            tblRetorno.Add("ContingenciaJustificativaNFCom", "", Recordset.TP.Text)
                            fCommander.AtribuirDataOperador(tblRetorno)
                            'EXECUTA SE TIVER ENTRADA EM CONTINGENCIA
                            dbNFCom.Execute("UPDATE CRP0001..Filial " & tblRetorno.Update(False) & " WHERE Codigo = " & bytblFilial("Codigo"))

                        End If
                    End If
                ' Pending codes set Status 5 by Controle, leaving the row for RetornoNFCom to
                ' consult later.
                Case 204, 205, 218

                    TransmiteNFCom = "Retorno Pendente"
                    tblRetorno.Clear()
                    tblRetorno.Add("STATUS", 5, Recordset.TP.Number)
                    fCommander.AtribuirDataOperador(tblRetorno)
                    dbNFCom.Execute("update " & fBaseCupom & ".MovimentoNFe " & tblRetorno.Update(False) & " where Controle = " & byTblNFe("Controle"))

                Case Else

                    TransmiteNFCom = "Retorno reprovado"

                    ' Other codes are only printed; MovimentoNFE status is not changed here.
                    Imprime("Erro NFCom: [" & byTblNFe("Notanfe") & "]. Erro: " & dsRetorno.Tables("retNFCom").Rows(0)("cStat") & " - " & dsRetorno.Tables("retNFCom").Rows(0)("xMotivo"), byTblNFe("Controle"), 0, True, True, False, 0)

            End Select
        Catch ex As Exception
            ' The message carries the progress label, so the failing step is visible.
            Imprime("Erro transmitindo NFCom: " & TransmiteNFCom & " - " & ex.Message, byTblNFe("Controle"), 0, True, True, False, 0)
        End Try

        TransmiteNFCom = ""

    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal, e.g. a'b becomes
    ''' a''b; Nothing becomes an empty string through Convert.ToString.
    ''' </summary>
    Private Shared Function TextoSQL(valor As Object) As String
        Return Convert.ToString(valor).Replace("'", "''")
    End Function

    Sub RetornoNFCom(byTblFilial As Recordset)

        ' Static local in an instance method, so each object keeps its own call counter per branch
        ' code; codes above 10000 fall outside the array and throw.
        Static lFilial(10000) As Long

        Dim s_SQL As String
        Dim alterou_status_pedidos_gerados_por_substituicao_de_pedidos_nao_aprovados_cancelar As Boolean
        Dim tblMovimentoNFe As New Recordset

        alterou_status_pedidos_gerados_por_substituicao_de_pedidos_nao_aprovados_cancelar = False

        lFilial(byTblFilial("Codigo")) += 1

        ' Polling happens on every 15th call for a branch: calls 1 to 14 only increment, the 15th
        ' resets the counter to 0 and runs the query.
        If lFilial(byTblFilial("Codigo")) = 15 Then

            lFilial(byTblFilial("Codigo")) = 0

            s_SQL = "SELECT MovimentoNFE.Chave, MovimentoNFE.Controle, MovimentoNFE.Status, MovimentoNFE.StatusCancelar, MovimentoNFE.Versao, MovimentoNFE.Ambiente,"
            s_SQL += " MovimentoNFE.ModeloNFe, MovimentoNFE.DataNFE, MovimentoNFE.tpEmis"
            s_SQL += " FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE"
            s_SQL += " LEFT JOIN " & fBaseCupom & ".Movimento AS Movimento ON Movimento.Controle = MovimentoNFE.Controle"
            s_SQL += " WHERE MovimentoNFE.Servico = 2" 'CONSULTA NFCom
            s_SQL += " AND (MovimentoNFE.Status = 5 OR MovimentoNFE.StatusCancelar = 5)"
            ' Rows with more than 100 attempts are left out of polling.
            s_SQL += " AND MovimentoNFE.Tentativa <= 100"
            s_SQL += " AND MovimentoNFE.FilialNFE = " & byTblFilial("Codigo")
            If fTerminal > 0 Then
                s_SQL += " AND MovimentoNFE.Terminal = " & fTerminal
            End If

            tblMovimentoNFe.Open(s_SQL, dbNFCom, True, 0, 10, 0, "")

            If Not tblMovimentoNFe.EOF Then

                While Not tblMovimentoNFe.EOF

                    alterou_status_pedidos_gerados_por_substituicao_de_pedidos_nao_aprovados_cancelar = False
                    ' The flag is reset for each row and tells ConsultaNFCom that the row awaits a
                    ' cancellation result.
                    If tblMovimentoNFe("StatusCancelar") = 5 Then
                        alterou_status_pedidos_gerados_por_substituicao_de_pedidos_nao_aprovados_cancelar = True
                    End If

                    ' Only version 1.00 rows are consulted; others still match the query on every
                    ' poll.
                    If tblMovimentoNFe("Versao") = "1.00" Then
                        ConsultaNFCom(byTblFilial, tblMovimentoNFe, alterou_status_pedidos_gerados_por_substituicao_de_pedidos_nao_aprovados_cancelar)

                    End If

                    tblMovimentoNFe.MoveNext()

                End While

            End If

        End If

    End Sub

#End Region

End Class
