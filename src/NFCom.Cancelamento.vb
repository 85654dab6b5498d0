' Cancels NFCom notes for one branch in two passes over MovimentoNFE. Pass 1 takes rows with
' StatusCancelar = 1, then builds, signs and sends a cancellation event through o_NFeRecepcao, and
' stores the reply. Pass 2 cancels notes in the system through CancelarNota. The table is the only
' hand-off between the passes: an accepted reply sets StatusCancelar = 3, and the second query of
' CancelarNFCom picks that up in the same run. Errors inside the per-note routines are caught and
' reported through Imprime with the note's Controle. Two related routines are also here: one
' passes replaced notes to ConsultaNFCom, and one saves PDFs into a folder tree under
' fRepositorio.
Option Compare Text
Imports CentralDranolix.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography
Partial Public Class NFCom



    ''' <summary>
    ''' Root folder prefix for the paths built in SalvarPDF. It is joined by plain concatenation, so
    ''' it must already end with a path separator.
    ''' </summary>
    Private fRepositorio As String


    ''' <summary>
    ''' Cancela NFCom, passo 1, envia a solicitação de cancelamento das notas marcadas para cancelar e
    ''' passo 2, cancela no sistema as notas com cancelamento autorizado ou pendente.
    ''' </summary>
    Public Sub CancelarNFCom(ByVal bytblFilial As Recordset)

        ' Reused for both passes. It is reopened with the second query once the first loop has
        ' reached EOF.
        Dim byTblCancelar As New Recordset



        ' Varre Movimento cujo o status foi alterado para cancelar.
        Dim bySQL As String
        ' Pass 1 selects notes of Servico 2 with StatusCancelar 1 for this branch's FilialNFE. The
        ' columns are the ones SolicitarCancelamentoNFCom reads to build the event.
        bySQL = "SELECT MovimentoNFe.Controle, MovimentoNFe.Chave, MovimentoNFe.Protocolo, MovimentoNFe.MotivoCancelar, MovimentoNFe.StatusCancelar, MovimentoNFe.DataHoraCancelar,"
        bySQL = bySQL + " MovimentoNFe.Versao, MovimentoNFe.Ambiente, MovimentoNFe.ModeloNFE, MovimentoNFe.DataNFE"
        bySQL = bySQL + " FROM " + fBaseCupom + ".MovimentoNFE"
        bySQL = bySQL + " WHERE MovimentoNFe.Servico = 2"
        bySQL = bySQL + " AND StatusCancelar = 1"
        bySQL += " AND MovimentoNFE.filialNFE = " & bytblFilial.Fields("Codigo")

        ' A positive fTerminal limits both passes to that terminal. Zero or a negative value
        ' processes every terminal of the branch.
        If fTerminal > 0 Then
            bySQL = bySQL & " AND movimentonfe.terminal = " & fTerminal
        End If

        byTblCancelar.Open(bySQL, dbNFCom)
        If Not byTblCancelar.EOF Then
            While Not byTblCancelar.EOF
                ' Option Compare Text makes this comparison case-insensitive. Rows of any other
                ' version are skipped and keep StatusCancelar = 1, so they are selected again on
                ' every run.
                If byTblCancelar.Fields("versao") = "1.00" Then
                    SolicitarCancelamentoNFCom(bytblFilial, byTblCancelar)
                End If
                byTblCancelar.MoveNext()
            End While
        End If

        'Verifica se a DANF foi nega (3) ou preciso enviar um cancelamento (6), caso positivo ele cancela
        bySQL = "SELECT MovimentoNFe.controle, MovimentoNFe.chave, MovimentoNFe.protocolo, MovimentoNFe.MotivoCancelar, MovimentoNFe.StatusCancelar, MovimentoNFe.Status, MovimentoNFe.ModeloNFe"
        bySQL = bySQL + " FROM " + fBaseCupom + ".MovimentoNFE as MovimentoNFE"
        bySQL = bySQL + " WHERE Movimentonfe.Servico = 2"
        ' Selects rows whose cancellation was accepted (StatusCancelar = 3, which pass 1 writes)
        ' and rows with Status 6 whose StatusCancelar is not 6 or 2. Because this pass runs after
        ' pass 1, a note accepted moments ago is cancelled in the system in the same call.
        bySQL = bySQL + " AND (StatusCancelar = 3 OR (Status = 6 AND StatusCancelar <> 6 AND StatusCancelar <> 2))"
        bySQL += " AND MovimentoNFE.FilialNFE = " & bytblFilial.Fields("codigo")
        If fTerminal > 0 Then
            bySQL = bySQL & " and movimentonfe.terminal = " & fTerminal
        End If

        byTblCancelar.Open(bySQL, dbNFCom)

        If Not byTblCancelar.EOF Then
            While Not byTblCancelar.EOF
                ' The row's Status decides which flags CancelarNota writes when no Movimento row
                ' matches. For example, Status 6 gives StatusCancelar 6, which this query then
                ' excludes on later runs.
                CancelarNota(byTblCancelar.Fields("Controle"), byTblCancelar.Fields("Status"))
                byTblCancelar.MoveNext()
            End While
        End If
    End Sub

    ''' <summary>
    ''' Builds, signs and sends one cancellation event for the current row of byTblNFE, then records
    ''' the reply. The return value is a step label updated before each stage, so the Catch message
    ''' names the stage that failed. On an early exit, the caller receives the last label set.
    ''' </summary>
    Public Function SolicitarCancelamentoNFCom(ByVal byTblFilial As Recordset, ByVal byTblNFE As Recordset)
        ' Inicializa variaveis de acesso a banco de dados...
        Dim bySQL As String
        Dim byXML As String
        Dim byRetornoAux As New Recordset
        Dim byRecordsetAux As New Recordset


        Dim byCertificado As X509Certificate2 = New X509Certificate2
        Dim byRetTAG As XmlElement
        Dim byRetWS As DataSet = New DataSet()
        Dim byXMLDocument As XmlDocument = New XmlDocument()
        Dim byMessage As String


        Const byNFCeCod As String = "110111"
        Const byEventNumber As String = "001"
        Dim byEventoNFCe As String

        ' The event Id body is the constant, then the note's Chave, then sequence 001; the XML
        ' prefixes it with "ID". For example, key K gives Id "ID110111K001".
        byEventoNFCe = byNFCeCod & byTblNFE.Fields("Chave") & byEventNumber

        SolicitarCancelamentoNFCom = ""

        Try
            ' Verifica se a DANFE tem a data do cancelamento informada, caso não tenha não envia nada.
            If Not IsDate(byTblNFE.Fields("DataHoraCancelar")) Then
                ' No row is updated here, so the note keeps StatusCancelar = 1 and is tried again
                ' on the next run.
                byMessage = "ERRO: DATA DO CANCELAMENTO NÃO INFORMADO! "
                Imprime(byMessage, byTblNFE.Fields("Controle"))

                Exit Function
            End If

            ' Monta XML que sera enviado para Sefaz
            SolicitarCancelamentoNFCom = "Montando xml de cancelamento"
            ' Both versao and the detEvento versaoEvento come from the row's Versao, which pass 1
            ' has already limited to "1.00".
            byXML = "<eventoNFCom versao=""" & byTblNFE.Fields("Versao") & """ xmlns=""http://www.portalfiscal.inf.br/nfcom"">"
            byXML = byXML & "<infEvento Id=""ID" & byEventoNFCe & """>"
            byXML = byXML & "<cOrgao>43</cOrgao>"


            byXML += "<tpAmb>" & byTblNFE.Fields("Ambiente") & "</tpAmb>"

            ' Keeps only the letters and digits of the branch's Documento. For example,
            ' "AB.12/3-4" becomes "AB1234".
            byXML = byXML & "<CNPJ>" & Regex.Replace(byTblFilial.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "") & "</CNPJ>"

            byXML += "<chNFCom>" & byTblNFE.Fields("Chave") & "</chNFCom>"


            ' Uses local clock time with a fixed -03:00 appended, giving
            ' yyyy-MM-ddTHH:mm:ss-03:00. The offset is not taken from the machine's time zone.
            byXML = byXML + "<dhEvento>" & Format(Date.Now, "yyyy-MM-dd") & "T" & Format(Date.Now, "HH:mm:ss") & "-03:00" & "</dhEvento>"


            ' This is the same literal as byNFCeCod, so the Id and tpEvento carry the same event
            ' code.
            byXML = byXML + "<tpEvento>" & "110111" & "</tpEvento>"

            ' The sequence is constant, so every request for a given note has the same Id and
            ' nSeqEvento.
            byXML = byXML + "<nSeqEvento>" & byEventNumber & "</nSeqEvento>"
            byXML += "<detEvento versaoEvento=""" & byTblNFE.Fields("Versao") & """>"
            byXML = byXML & "<evCancNFCom>"

            byXML = byXML & "<descEvento>Cancelamento</descEvento>"
            byXML += "<nProt>" & byTblNFE.Fields("Protocolo") & "</nProt>"
            ' Appending "" makes the reason a string before SecurityElement.Escape replaces <, >,
            ' &, quotes and apostrophes, so typed text cannot break the XML.
            byXML += "<xJust>" & System.Security.SecurityElement.Escape(byTblNFE.Fields("MotivoCancelar") & "") & "</xJust>"

            byXML = byXML & "</evCancNFCom>"
            byXML = byXML & "</detEvento>"
            byXML = byXML & "</infEvento>"
            byXML = byXML + "</eventoNFCom>"

            ' A malformed string throws here and is reported by the Catch with the label "Montando
            ' xml de cancelamento".
            byXMLDocument.LoadXml(byXML)

            SolicitarCancelamentoNFCom = "Assinando xml"
            ' Signing is done on the finished document. This signed document is what gets sent and
            ' later stored as cancNFe.
            Call geraAssinaturaDigitalXMLID(byTblFilial, byXMLDocument, byTblNFE.Fields("Chave"))

            SolicitarCancelamentoNFCom = "Buscando URL de envio"
            Call BuscarURL(byTblFilial.Fields("UF"), byTblNFE.Fields("Versao"), byTblNFE.Fields("Modelonfe"), byTblNFE.Fields("Ambiente"), "NFComRecepcaoEvento")

            SolicitarCancelamentoNFCom = "Buscando certificado"
            byCertificado = ObterCertificado(byTblFilial.Fields("CertificadoBase64"), byTblFilial.Fields("Certificado"), byTblFilial.Fields("CertificadoSenha"),
                                             byTblFilial.Fields("CertificadoA3"), byTblFilial.Fields("CertificadoA3Senha"))
            ' An expired certificate stops the request before it is attached or sent. The note
            ' keeps StatusCancelar = 1 and is retried on later runs.
            If (byCertificado.NotAfter < Now()) Then
                byMessage = "CERTIFICADO VENCEU EM [" & byCertificado.NotAfter.ToString() & "]."

                Call Imprime(byMessage, byTblNFE.Fields("Controle"))

                Exit Function
            End If

            o_NFeRecepcao.ClientCertificates.Add(byCertificado)


            SolicitarCancelamentoNFCom = "Envio/Retorno"
            byRetTAG = o_NFeRecepcao.nfcomRecepcaoEvento(byXMLDocument)

            SolicitarCancelamentoNFCom = "Processando retorno"
            ' The reply XML is loaded into a DataSet so its infEvento element can be read as a
            ' table row.
            byRetWS.ReadXml(XmlReader.Create(New StringReader(byRetTAG.OuterXml)))

            byRecordsetAux.Add("", Nothing)
            ' The reply and the signed request are written to the NFE row in fBaseNFE before cStat
            ' is examined, so both are kept even when the cancellation is refused.
            byRecordsetAux.Add("retCancNFe", byRetTAG.OuterXml, CentralDranolix.Net.Recordset.TP.tpCaracter)
            byRecordsetAux.Add("cancNFe", byXMLDocument.OuterXml, CentralDranolix.Net.Recordset.TP.tpCaracter)
            fCommander.AtribuirDataOperador(byRecordsetAux)
            dbNFCom.Execute("UPDATE " + fBaseNFE + ".NFE " + byRecordsetAux.Update() + " WHERE Controle = " & byTblNFE.Fields("Controle"))

            byRetWS.ReadXml(XmlReader.Create(New StringReader(byRetTAG.OuterXml)))

            ' Only the first infEvento row is read, and its cStat selects one of three outcomes.
            Select Case byRetWS.Tables("infEvento").Rows(0).Item("cStat")
                ' The note gets StatusCancelar 3, the returned protocol and the registration date.
                ' The reply is then stored as distribution XML and the note is logged as OK. Pass
                ' 2 of CancelarNFCom then cancels it in the system.
                Case 135
                    bySQL = "SELECT Controle, MensagemErro FROM " & fBaseCupom & ".MovimentoNFE as MovimentoNFE WHERE Controle = " & byTblNFE.Fields("Controle")
                    byRetornoAux.Open(bySQL, dbNFCom)

                    If (Not byRetornoAux.EOF) Then
                        byRecordsetAux.Add("", Nothing)
                        ' The new "cStat - xMotivo" text is placed before the existing
                        ' MensagemErro with a blank line between them, so earlier messages are
                        ' kept.
                        byRecordsetAux.Add("Mensagemerro", byRetWS.Tables("infEvento").Rows(0).Item("cStat") & " - " & byRetWS.Tables("infEvento").Rows(0).Item("xMotivo") & vbCrLf & vbCrLf & byRetornoAux.Fields("MensagemErro"),
                                            CentralDranolix.Net.Recordset.TP.tpCaracter)
                        byRecordsetAux.Add("StatusCancelar", 3)
                        byRecordsetAux.Add("EmailEnviado", 5, CentralDranolix.Net.Recordset.TP.tpNumero)
                        byRecordsetAux.Add("ProtocoloCancelar", byRetWS.Tables("infEvento").Rows(0).Item("nProt"))


                        byRecordsetAux.Add("datareciboCancelar", byRetWS.Tables("infEvento").Rows(0).Item("dhRegEvento"), CentralDranolix.Net.Recordset.TP.tpDate)

                        fCommander.AtribuirDataOperador(byRecordsetAux)
                        dbNFCom.Execute("update " & fBaseCupom & ".MovimentoNFE  " & byRecordsetAux.Update() & " where controle = " & byTblNFE.Fields("Controle"))

                        ' Salva arquivo XML retornado do cancelamento
                        byRecordsetAux.Add("", Nothing)
                        byRecordsetAux.Add("XMLDistribuicaoCancelamento", byRetTAG.OuterXml, CentralDranolix.Net.Recordset.TP.tpCaracter)
                        fCommander.AtribuirDataOperador(byRecordsetAux)
                        dbNFCom.Execute("UPDATE " + fBaseNFE + ".NFE " + byRecordsetAux.Update() + " WHERE Controle =" & byTblNFE.Fields("Controle"))

                        ' Runs only after the status and the distribution XML have been written
                        ' for this Controle.
                        GravaNFERepositorioControle(byTblNFE.Fields("Controle"), byTblFilial, byTblNFE)

                        byMessage = " Nota ref. Chave : [" & byRetWS.Tables("infEvento").Rows(0).Item("chNFCom") & "] OK. " _
                                    & byRetWS.Tables("infEvento").Rows(0).Item("cStat") & " - " _
                                    & byRetWS.Tables("infEvento").Rows(0).Item("xMotivo")
                        ' Logged with Controle 0, unlike the error messages of this method, which
                        ' are logged against the note.
                        Imprime(byMessage, 0, , False, False)
                    End If

                Case 631
                    ' Não autorizado o cancelamento pois a nota já está autorizada o cancelamento.
                    byRecordsetAux.Clear()
                    ' Status 5 with StatusCancelar 0 takes the note out of both pass queries. No
                    ' protocol or date is stored in this branch.
                    byRecordsetAux.Add("Status", 5)
                    byRecordsetAux.Add("StatusCancelar", 0)
                    fCommander.AtribuirDataOperador(byRecordsetAux)
                    dbNFCom.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & byRecordsetAux.Update() & " WHERE Controle = " & byTblNFE.Fields("Controle"))

                Case Else
                    ' Any other cStat leaves StatusCancelar at 1, so the note is sent again on the
                    ' next run; the rejection text is logged against its Controle.
                    byMessage = "Erro cancelando chave: [" & byTblNFE.Fields("Chave") & "]. " _
                                & "Erro: " & byRetWS.Tables("infEvento").Rows(0).Item("cStat") & " - " _
                                & byRetWS.Tables("infEvento").Rows(0).Item("xMotivo")
                    Call Imprime(byMessage, byTblNFE.Fields("Controle"))

                    Exit Function

            End Select

        Catch ex As Exception

            ' Exceptions from any stage, including the web call and the reply parsing, end here.
            ' The step label shows which stage was running.
            byMessage = "Erro cancelando NFCom: " & SolicitarCancelamentoNFCom & " - " + ex.Message

            Call Imprime(byMessage, byTblNFE.Fields("controle"))

        End Try
    End Function


    ''' <summary>
    ''' Cancels one note in the system, given its Controle and the Status read from MovimentoNFE.
    ''' The label set along the way only feeds the error message.
    ''' </summary>
    Public Function CancelarNota(ByVal byControle As Double, ByVal byStatus As Integer)
        ' Cria variável que executará o script
        Dim Movimento As New Recordset
        Dim bySQL As String
        Dim MovimentoNFE As New Recordset
        Dim Mensagem As String

        CancelarNota = ""

        Try
            CancelarNota = "Montando select"
            bySQL = "SELECT Movimento.Controle, MovimentoNFE.OperadorCancelar"
            bySQL = bySQL + " FROM " + fBaseCupom + ".Movimento AS Movimento"
            ' The LEFT JOIN from Movimento returns a row whenever a Movimento with this Controle
            ' exists. OperadorCancelar is null when no MovimentoNFE row matches.
            bySQL = bySQL + " LEFT JOIN " + fBaseCupom + ".MovimentoNFE AS MovimentoNFE ON Movimento.Controle = MovimentoNFE.Controle"
            bySQL = bySQL + " WHERE Movimento.Controle = " & byControle

            MovimentoNFE.Open(bySQL, dbNFCom)

            ' With no Movimento row, only MovimentoNFE flags change. Status 6 or 7 is copied into
            ' StatusCancelar and Status is left alone. Any other value sets both fields to 4; for
            ' example, StatusCancelar 3 with Status 5 ends as 4 and 4.
            If MovimentoNFE.EOF Then
                Movimento.Clear

                If byStatus = 6 Then
                    Movimento.Add("StatusCancelar", 6)
                ElseIf byStatus = 7 Then
                    Movimento.Add("StatusCancelar", 7)
                Else
                    Movimento.Add("Status", 4)
                    Movimento.Add("StatusCancelar", 4)
                End If


                fCommander.AtribuirDataOperador(Movimento)
                dbNFCom.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & Movimento.Update() & " WHERE Controle = " & byControle)
            Else
                ' Otherwise the CANCELARNOTA procedure runs in one batch. The operator goes
                ' through fCommander.ValNull with "**" as its second argument, and the final
                ' SELECT returns the procedure's output message.
                bySQL = "BEGIN"
                bySQL += "   DECLARE @MENSAGEM NVARCHAR(4000)"
                bySQL += "   EXEC CANCELARNOTA 'CRP0001', " & fCommander.ValNull(MovimentoNFE.Fields("OperadorCancelar"), "**") & ", " & fCommander.IDTerminal & ", " & byControle & ",1,@MENSAGEM OUTPUT"
                bySQL += "   SELECT @MENSAGEM "
                bySQL += "END"

                Movimento.Open(bySQL, dbNFCom)

                If Not Movimento.EOF Then
                    Mensagem = Movimento.Fields(0)

                    ' Only a non-empty message is reported, passing 2 as the extra Imprime
                    ' argument.
                    If Mensagem <> "" Then
                        Call Imprime(Mensagem, byControle, , , , , 2)
                    End If
                End If
            End If

        Catch ex As Exception

            Call Imprime("Erro processando cancelamento no sistema. " & CancelarNota & " - " & ex.Message, byControle)

        End Try

        ' Reset after the Try, so callers get an empty string even after an error.
        CancelarNota = ""
    End Function


    ''' <summary>
    ''' Finds the notes replaced by this one by matching their Nota and Serie to this movement's
    ''' NFSeSubstituida and Serie. Only model 62, Servico 2 and StatusCancelar outside 3, 4 and 7
    ''' qualify, newest DataNFE first, and the whole result goes to ConsultaNFCom with True.
    ''' </summary>
    Private Sub CancelaNFComSubstituida(ByVal byTblFilial As Recordset, ByVal byTblNFe As Recordset)

        Dim byProcesso As New Recordset
        Dim byAux As New Recordset


        Dim bySQL As String

        bySQL = String.Format("SELECT MovimentoSubstituido.Controle, MovimentoNFE.Chave, MovimentoNFE.Ambiente, MovimentoNFE.DataNFE, MovimentoNFE.Recibo, MovimentoNFE.SerieNFE AS Serie, MovimentoNFE.Versao, MovimentoNFE.ModeloNFE
                FROM Movimento
                INNER JOIN Movimento AS MovimentoSubstituido ON Movimento.NFSeSubstituida = MovimentoSubstituido.Nota AND Movimento.Serie = MovimentoSubstituido.Serie
                INNER JOIN MovimentoNFE ON MovimentoSubstituido.Controle = MovimentoNFE.Controle AND MovimentoNFE.Servico = 2 AND StatusCancelar NOT IN (3,4,7) AND MovimentoNFE.ModeloNFE = 62
                WHERE Movimento.Controle = {0}
                ORDER BY MovimentoNFE.DataNFE DESC", byTblNFe.Fields("Controle"))

        byProcesso.Open(bySQL, dbNFCom)

        ' When nothing matches, ConsultaNFCom is not called.
        If Not byProcesso.EOF Then ConsultaNFCom(byTblFilial, byProcesso, True)

    End Sub

    ''' <summary>
    ''' Saves the PDF for at most ten of the branch's notes flagged DANFE = 1 per call. Each file
    ''' goes to fRepositorio + document letters and digits + "\" + yyyy-MM of DataNFE + "\NFCom\",
    ''' for example prefix + "AB1234\" + yyyy-MM + "\NFCom\".
    ''' </summary>
    Public Sub SalvarPDF(ByVal byTblFilial As Recordset)
        Dim byTblNFe As New Recordset
        Dim bySQL As String
        Dim byRepositorioNFe As String


        bySQL = "SELECT TOP 10 Controle, DataNFE, ModeloNFE"
        bySQL = bySQL & " FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE"
        bySQL = bySQL & " WHERE Servico = 2"
        bySQL = bySQL & " AND DANFE = 1"
        bySQL = bySQL & " AND FilialNFE = " & byTblFilial.Fields("Codigo")

        byTblNFe.Open(bySQL, dbNFCom)

        While Not byTblNFe.EOF
            byRepositorioNFe = fRepositorio + Regex.Replace(byTblFilial.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "") + "\" + Format(byTblNFe.Fields("DataNFE"), "yyyy-MM") + _
                    "\NFCom\"
            ' Salva arquivo .pdf no repositório
            SalvarNFE(byRepositorioNFe, byTblNFe.Fields("Controle"), True)
            byTblNFe.MoveNext()
        End While
    End Sub

End Class
