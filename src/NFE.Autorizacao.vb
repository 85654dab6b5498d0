' Implements part of the electronic invoice flow. It builds a procCancNFe distribution file from a
' cancellation request and its response, and loads the NF-e XSD once per version. It takes one
' pending MovimentoNFE row and hands it to synchronous processing, sends a batch to the
' authorization web service and records the result in MovimentoNFE and nfe. Imprime is the shared
' failure path: it appends to a daily log, writes the message and status to the affected rows, and
' may call SetaStatusPedidoErro. The methods share fBaseCupom, fRestricao, fTerminal, dbNFE,
' o_NFeRecepcao, ds and fVersaoCarregada, and Option Compare Text makes every string =/<> here
' case-insensitive.
Option Compare Text

Imports System.Reflection.Emit
Imports System.Security.Authentication
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Security
Imports System.Web.Services.Protocols
Imports CentralDranolix.Net

Partial Public Class NFE
#Region "Propriedades Privadas"

#End Region

    ''' <summary>
    ''' Builds a procCancNFe root carrying byVersao in xmlNameSpace, copies the cancNFe element of
    ''' the request into it and, when a response is given, one retCancNFe, then writes the result to
    ''' byArquivo, replacing any existing file.
    ''' </summary>
    Sub SalvarXMLDistribuicaoCancelamento(byXMLcancNFe As String, byXMLretCancNFe As String, byChave As String, byArquivo As String, byVersao As String)
        Dim xmlDoc As New XmlDocument
        Dim xmlRegistros As XmlElement
        Dim xmlRegistro As XmlElement
        Dim xmlDados As XmlDocumentFragment
        Dim xmlDadosDOC As New XmlDocument

        ' The declaration is a processing instruction, so OuterXml begins with it; it names UTF-8
        ' to match the writer below.
        xmlDoc.AppendChild(xmlDoc.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'"))
        xmlRegistros = xmlDoc.CreateElement("procCancNFe", xmlNameSpace)
        xmlRegistros.SetAttribute("versao", byVersao)
        xmlDoc.AppendChild(xmlRegistros)

        xmlDadosDOC.LoadXml(byXMLcancNFe)
        xmlDados = xmlDoc.CreateDocumentFragment
        ' Only the first cancNFe of the request is taken; going through a fragment of xmlDoc
        ' reparses the markup into xmlDoc, which AppendChild needs because nodes of xmlDadosDOC
        ' belong to another document.
        xmlDados.InnerXml = xmlDadosDOC.GetElementsByTagName("cancNFe").Item(0).OuterXml
        xmlRegistros.AppendChild(xmlDados)

        xmlRegistro = Nothing
        ' A blank or whitespace-only response skips this block, so the file then holds cancNFe
        ' alone; otherwise LoadXml replaces the request previously loaded into xmlDadosDOC.
        If Trim(byXMLretCancNFe) <> "" Then
            xmlDadosDOC.LoadXml(byXMLretCancNFe)

            ' Stops at the first retCancNFe whose cStat is 101 or 151 and whose chNFe equals
            ' byChave; with three entries and the second matching, it exits at i = 1. If none
            ' matches, the loop ends holding the last entry, and that one is appended.
            For i As Long = 0 To CLng(xmlDadosDOC.GetElementsByTagName("retCancNFe").Count - 1)
                xmlRegistro = xmlDadosDOC.GetElementsByTagName("retCancNFe").Item(i)
                If (xmlRegistro.GetElementsByTagName("cStat").Item(0).InnerText = "101" Or xmlRegistro.GetElementsByTagName("cStat").Item(0).InnerText = "151") And xmlRegistro.GetElementsByTagName("chNFe").Item(0).InnerText = byChave Then
                    Exit For
                End If
            Next
            xmlDados = xmlDoc.CreateDocumentFragment
            xmlDados.InnerXml = xmlRegistro.OuterXml
            xmlRegistros.AppendChild(xmlDados)
        End If

        ' UTF8Encoding(False) writes no byte-order mark and append=False truncates the file; 512
        ' is the buffer size.
        Dim objWriter As New StreamWriter(byArquivo, False, New UTF8Encoding(False), 512)
        objWriter.Write(xmlDoc.OuterXml)
        objWriter.Close()
    End Sub

    ''' <summary>
    ''' Returns True if byVersaoNFE is already the cached version or is loaded now. Both
    ''' nfe\nfe_v&lt;versão&gt;.xsd and schema\nfe_v&lt;versão&gt;.xsd must exist under byCaminho,
    ''' or fCommander.Caminho when it is empty, but only the first is read into ds.
    ''' </summary>
    Function CarregaXSDeSchema(byVersaoNFE As String, Optional byCaminho As String = "") As Boolean
        Dim k As String
        k = fCommander.Caminho
        If byCaminho <> "" Then k = byCaminho

        'Se ja foi Carregado então sai fora...
        CarregaXSDeSchema = True
        ' fVersaoCarregada changes only after a successful read, so any failure leaves the cache
        ' as it was and the next call tries again.
        If fVersaoCarregada <> byVersaoNFE Then

            Dim aMSG As String
            CarregaXSDeSchema = False

            'VALIDAR arquivo XSD
            If UCase(Dir(k & "\nfe\nfe_v" & byVersaoNFE & ".xsd")) <> UCase("nfe_v" & byVersaoNFE & ".xsd") Then
                aMSG = "Arquivo [" & k & "\nfe\nfe_v" & byVersaoNFE & ".xsd] não encontrado..."
                Imprime(aMSG, 0, 0, True, False, False, 0)
            ElseIf UCase(Dir(k & "\schema\nfe_v" & byVersaoNFE & ".xsd")) <> UCase("nfe_v" & byVersaoNFE & ".xsd") Then
                aMSG = "Arquivo [" & k & "\schema\nfe_v" & byVersaoNFE & ".xsd] não encontrado. Schema completo é necessário para validar XML."
                Imprime(aMSG, 0, 0, True, False, False, 0)
            Else
                Try
                    ds = Nothing
                    ' A new DataSet per load keeps tables of a previous version from mixing with
                    ' the new schema.
                    ds = New DataSet()
                    ds.ReadXmlSchema(k & "\nfe\nfe_v" & byVersaoNFE & ".xsd")

                Catch ex As Exception
                    aMSG = "Erro ao carregar [" & k & "\nfe\nfe_v" & byVersaoNFE & ".xsd]: " & ex.Message
                    Imprime(aMSG, 0, 0, True, False, False, 0)
                    Return False
                End Try

                fVersaoCarregada = byVersaoNFE
                CarregaXSDeSchema = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Queries at most one MovimentoNFE row with servico 0 and status 0 for this branch code that
    ''' also has a Movimento row, and passes its Controle to ProcessarNFEModoSincrono.
    ''' </summary>
    Sub LerNFE(bytblFilial As Recordset)
        Dim tblMovimentoNFE As New Recordset
        Dim tblLote As New Recordset

        Dim xmlDoc As New XmlDocument
        Dim xmlRegistros As XmlElement = xmlDoc.CreateElement("enviNFe", xmlNameSpace)
        Dim xmlRegistro As XmlElement = xmlDoc.CreateElement("idLote", xmlNameSpace)
        Dim xmlsinc As XmlElement = xmlDoc.CreateElement("indSinc", xmlNameSpace)
        Dim xmlDados As XmlDocumentFragment = xmlDoc.CreateDocumentFragment
        Dim tblProduto As New Recordset
        Dim aSQL As String
        Dim bEncerraTransacao As Boolean = False

        DebugLog("Início: LerNFE")

        aSQL = "select top 1 movimentonfe.* "
        aSQL = aSQL & " from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE"
        aSQL = aSQL & " INNER JOIN " & fBaseCupom & ".Movimento AS Movimento ON Movimento.Controle = MovimentoNFE.COntrole"

        ' fRestricao is concatenated as raw SQL right after the branch code, so it must be empty
        ' or start with a space and a condition.
        aSQL = aSQL & " where Movimentonfe.servico = 0 And movimentonfe.status = 0 And movimentonfe.filialNFE = " & bytblFilial.Fields("codigo") & fRestricao   'V4.04 - Tivemos um erro que quando estava com muitas NFC-e.
        '16/07/2013
        If fTerminal > 0 Then
            aSQL = aSQL & " and movimentoNFE.terminal = " & fTerminal
        End If

        tblMovimentoNFE.Open(aSQL, dbNFE, True, 0, 10, 0, "")
        ' With "top 1" this loop runs at most once per call; further pending rows wait for later
        ' calls.
        Do While tblMovimentoNFE.EOF = False
            DebugLog("LerNFE - 1")
            ProcessarNFEModoSincrono(tblMovimentoNFE.Fields("Controle"))

            tblMovimentoNFE.MoveNext()
        Loop

        DebugLog("Fim: LerNFE")
    End Sub

    ''' <summary>
    ''' Envia o lote para autorização e grava o retorno
    ''' </summary>
    ''' <param name="bytblFilial">Tabela da filial</param>
    ''' <param name="docXML">Xml a ser enviado</param>
    ''' <param name="byLote">Lote</param>
    ''' <param name="byAmbiente">Ambiente de envio. (1=Produção 2=Homologação)</param>
    ''' <param name="byModelo">Modelo da Nota Fiscal (55=Eletrônica 65=ECF)</param>
    ''' <param name="tpEmis">tipo de emissão da NFE (Contingência)</param>
    ''' <param name="byControle">Número referente ao lançamento no Dranolix (Tabela de movimento, Controle)</param>
    Sub NFeAutorizacao4(bytblFilial As Recordset, docXML As XmlDocument, byLote As Long, byVersao As String, byAmbiente As Byte, byModelo As String, tpEmis As Integer, byControle As Double)
        ' Order matters: URL, certificate, status 5, web service call, storing the raw reply, then
        ' parsing. The first two failures log through Imprime and return before any row is
        ' touched.
        Dim k509Cert2 As New X509Certificate2
        Dim xmlResposta As XmlElement
        Dim dsSalvarOK As New DataSet
        Dim tblLeituraRetEnvioLote As New Recordset
        Dim tblLoteCab As New Recordset
        Dim aSQL As String
        Dim aMSG As String

        'V4.15 - 29/01/2020
        Try
            ' Any exception while resolving the URL for the branch's UF ends the call with status
            ' left unchanged.
            Call BuscarURL4(bytblFilial.Fields("UF"), "NfeAutorizacao", byVersao, byModelo, byAmbiente, False, tpEmis)
        Catch ex As Exception
            aMSG = "Erro carregando URL UF: " & bytblFilial.Fields("UF") & ". Lote: [" & byLote & "]"
            Call Imprime(aMSG, byControle, byLote)
            Exit Sub
        End Try

        '1 - Certificado Digital
        Try
            k509Cert2 = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))
            ' A certificate whose NotAfter is earlier than the local clock stops the send.
            If k509Cert2.NotAfter < Now() Then
                aMSG = "CERTIFICADO VENCEU EM [" & k509Cert2.NotAfter.ToString & "]."
                Call Imprime(aMSG, byControle, byLote)
                Exit Sub
            End If
        Catch ex As Exception
            aMSG = "Erro ao ler Certificado. Lote: [" & byLote & "]"
            Call Imprime(aMSG, byControle, byLote)
            Exit Sub
        End Try

        ' The certificate goes to o_NFeRecepcao's client certificates, which the HTTPS request
        ' presents for client authentication.
        o_NFeRecepcao.ClientCertificates.Add(k509Cert2)

        '5 - Enviar o Lote
        Try
            '24/11/2020 = O STATUS = 5 (Em processamento, pode ser chamado o Status) [Para todas as notas que serão transmitidas neste lote]
            tblLoteCab.Clear()
            ' Rows are chosen by lote when byLote > 0, else by the single Controle; the same
            ' choice and terminal filter repeat in each later query.
            tblLoteCab.Add("STATUS", 5, Recordset.TP.Normal)
            fCommander.AtribuirDataOperador(tblLoteCab)
            If byLote > 0 Then
                aSQL = "update " & fBaseCupom & ".MovimentoNFE " & tblLoteCab.Update(False) & " where servico = 0 and lote = " & byLote & fRestricao
            Else
                aSQL = "update " & fBaseCupom & ".MovimentoNFE " & tblLoteCab.Update(False) & " where servico = 0 and Controle = " & byControle
            End If

            If fTerminal > 0 Then
                aSQL = aSQL & " and Terminal = " & fTerminal
            End If

            Call dbNFE.Execute(aSQL)

            xmlResposta = o_NFeRecepcao.nfeAutorizacaoLote(docXML)

            tblLoteCab.Clear()
            ' The reply is saved to nfe.retEnviNFE before parsing, so it is kept even if reading
            ' cStat below throws.
            tblLoteCab.Add("retEnviNFE", xmlResposta.OuterXml, Recordset.TP.Memo)
            fCommander.AtribuirDataOperador(tblLoteCab)
            If byLote > 0 Then
                aSQL = "update nfe " & tblLoteCab.Update(False) & " from " & fBaseNFE & ".nfe as nfe inner join " & fBaseCupom & ".MovimentoNFE as MovimentoNFE on nfe.controle = movimentonfe.controle where movimentonfe.servico = 0 and movimentonfe.lote = " & byLote & fRestricao
            Else
                aSQL = "update nfe " & tblLoteCab.Update(False) & " from " & fBaseNFE & ".nfe as nfe inner join " & fBaseCupom & ".MovimentoNFE as MovimentoNFE on nfe.controle = movimentonfe.controle where movimentonfe.servico = 0 and movimentonfe.Controle = " & byControle
            End If
            If fTerminal > 0 Then
                aSQL = aSQL & " and movimentoNFE.Terminal = " & fTerminal
            End If
            Call dbNFE.Execute(aSQL)

            ' ReadXml infers tables from element names, giving retEnviNFe for the header and
            ' infRec for the receipt number.
            dsSalvarOK.ReadXml(XmlReader.Create(New StringReader(xmlResposta.OuterXml)))

            ' cStat 103 means the batch was received: each row gets the receipt nRec, dhRecbto and
            ' status 1, but rows already at status 3 or 4 are left alone.
            If dsSalvarOK.Tables("retEnviNFe").Rows(0)("cStat") = 103 Then
                If byLote > 0 Then
                    aSQL = "select controle,MensagemErro from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where movimentonfe.servico = 0 and lote = " & byLote & fRestricao
                Else
                    aSQL = "select controle,MensagemErro from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where movimentonfe.servico = 0 and Controle = " & byControle
                End If
                If fTerminal > 0 Then
                    aSQL = aSQL & " and movimentoNFE.Terminal = " & fTerminal
                End If
                tblLeituraRetEnvioLote.Open(aSQL, dbNFE, True, 0, 10, 0, "")
                Do While tblLeituraRetEnvioLote.EOF = False
                    tblLoteCab.Clear()
                    ' The new line, "dhRecbto    cStat - xMotivo", goes before the existing
                    ' MensagemErro, with a blank line between them.
                    tblLoteCab.Add("Mensagemerro", FormatDateTime(CDate(dsSalvarOK.Tables("retEnviNFe").Rows(0)("dhRecbto")), DateFormat.GeneralDate) & "    " & dsSalvarOK.Tables("retEnviNFe").Rows(0)("cStat") & " - " & dsSalvarOK.Tables("retEnviNFe").Rows(0)("xMotivo") & vbNewLine & vbNewLine & tblLeituraRetEnvioLote.Fields("mensagemerro"), Recordset.TP.Memo)
                    tblLoteCab.Add("recibo", dsSalvarOK.Tables("infRec").Rows(0)("nRec"), Recordset.TP.Normal)
                    tblLoteCab.Add("datarecibo", CDate(dsSalvarOK.Tables("retEnviNFe").Rows(0)("dhRecbto")), Recordset.TP.Data)
                    tblLoteCab.Add("STATUS", 1, Recordset.TP.Normal)
                    fCommander.AtribuirDataOperador(tblLoteCab)
                    Call dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblLoteCab.Update(False) & " where controle = " & tblLeituraRetEnvioLote.Fields("controle") & " and Status <> 3 and Status <> 4 ")

                    aMSG = " Lote: [" & byLote & "] OK. " & FormatDateTime(CDate(dsSalvarOK.Tables("retEnviNFe").Rows(0)("dhRecbto")), DateFormat.GeneralDate) & " - " & dsSalvarOK.Tables("retEnviNFe").Rows(0)("cStat") & " - " & dsSalvarOK.Tables("retEnviNFe").Rows(0)("xMotivo")
                    Call Imprime(aMSG, 0, 0, False, False, False, 0)
                    tblLeituraRetEnvioLote.MoveNext()
                Loop
            Else
                ' Both branches call Imprime with its defaults (error, write, status 2), moving
                ' the rows to status 2 and the order to error; 402 only changes the message text.
                If dsSalvarOK.Tables("retEnviNFe").Rows(0)("cStat") = 402 Then
                    aMSG = "Erro Lote: [" & byLote & "]. NECESSÁRIO REMOVER ACENTUAÇÃO - " & dsSalvarOK.Tables("retEnviNFe").Rows(0)("cStat") & " - " & dsSalvarOK.Tables("retEnviNFe").Rows(0)("xMotivo")
                    Call Imprime(aMSG, byControle, byLote)
                Else
                    aMSG = "Erro Lote: [" & byLote & "]. Erro: " & dsSalvarOK.Tables("retEnviNFe").Rows(0)("cStat") & " - " & dsSalvarOK.Tables("retEnviNFe").Rows(0)("xMotivo")
                    Call Imprime(aMSG, byControle, byLote)
                End If
            End If
        Catch ex As Exception
            aMSG = "Erro ao tentar receber retorno do envio do lote. Lote: [" & byLote & "]. Erro: " & ex.Message
            ' Passing status 5 keeps the rows in processing and makes Imprime update them without
            ' the status 3/4 guard and without changing the order status.
            Call Imprime(aMSG, byControle, byLote, True, True, False, 5)
        End Try
    End Sub

    ''' <summary>
    ''' Always appends the message to a daily log file; when byGravar is set it also puts the
    ''' message before MensagemErro of the selected rows and, when byErro is set, sets status or
    ''' statuscancelar.
    ''' </summary>
    Sub Imprime(ByRef byMSG As String, Optional byControle As String = "0", Optional byLote As Long = 0, Optional byErro As Boolean = True, Optional byGravar As Boolean = True, Optional byCancelar As Boolean = False, Optional byStatusErro As Byte = 0)
        Dim tblW As New Recordset
        Dim tblL As New Recordset
        Dim aSQL As String
        Dim d As Integer
        Dim mudarStatusPedido As Boolean = False
        Dim mudarStatusPedidoAnterior As Boolean = False

        ' FreeFile picks an unused file number; closing it first covers a number left open, and
        ' the catch swallows log errors so the database update still runs.
        d = FreeFile()

        '3.72 - DebugLog - Verificar porque de forma aleatória, está sendo removido o último caractere da mensagem.
        Try
            FileClose(d)
            ' One file per day, named with the date as yyyy-MM-dd, opened shared in append mode;
            ' each line also records the current ServicePointManager.SecurityProtocol.
            FileOpen(d, fCommander.Caminho & "\log\NFe-NFCe " & Format(Today, "yyyy-MM-dd") & ".txt", OpenMode.Append, OpenAccess.ReadWrite, OpenShare.Shared)
            PrintLine(d, "(" & TimeOfDay & ") " & byMSG & " - ServicePointManager.SecurityProtocol: " & ServicePointManager.SecurityProtocol)
            FileClose(d)
        Catch ex As Exception
            FileClose(d)
        End Try

        If byGravar Then
            ' With a batch, every servico 0 row of that lote is selected; without one, only the
            ' row with byControle, with no servico, restriction or terminal filter.
            If byLote > 0 Then
                aSQL = "select mensagemerro, controle from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where servico = 0 and lote = " & byLote & fRestricao
                If fTerminal > 0 Then
                    aSQL = aSQL & " and movimentoNFE.Terminal = " & fTerminal
                End If
                tblL.Open(aSQL, dbNFE, True, 0, 10, 0, "")
            Else
                tblL.Open("select mensagemerro, controle from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where controle = " & byControle, dbNFE, True, 0, 10, 0, "")
            End If
            Do While tblL.EOF = False
                tblW.Clear()
                ' Once the stored text passes 2000 characters it is dropped and only the new entry
                ' is kept, so the column cannot keep growing; single quotes in the message are
                ' doubled.
                If Len(tblL.Fields("MensagemErro")) > 2000 Then
                    tblW.Add("mensagemerro", FormatDateTime(Now, DateFormat.GeneralDate) & vbNewLine & Replace(byMSG, "'", "''") & vbNewLine & vbNewLine, Recordset.TP.Memo)
                Else
                    tblW.Add("mensagemerro", FormatDateTime(Now, DateFormat.GeneralDate) & vbNewLine & Replace(byMSG, "'", "''") & vbNewLine & vbNewLine & tblL.Fields("MensagemErro"), Recordset.TP.Memo)
                End If

                ' With byCancelar, statuscancelar becomes byStatusErro or 2. Otherwise status
                ' becomes byStatusErro or 2; an effective 2 marks the order as error and 3 or 4
                ' restores its previous status. With the defaults: status 2, order set to error.
                If byErro Then
                    If byCancelar Then
                        If byStatusErro > 0 Then
                            tblW.Add("statuscancelar", byStatusErro, Recordset.TP.Normal)
                        Else
                            tblW.Add("statuscancelar", 2, Recordset.TP.Normal)
                        End If
                    Else
                        If byStatusErro > 0 Then
                            tblW.Add("status", byStatusErro, Recordset.TP.Normal)
                            If byStatusErro = 2 Then mudarStatusPedido = True
                            If byStatusErro = 3 Or byStatusErro = 4 Then mudarStatusPedidoAnterior = True
                        Else
                            tblW.Add("status", 2, Recordset.TP.Normal)
                            mudarStatusPedido = True
                        End If
                    End If
                End If

                fCommander.AtribuirDataOperador(tblW)
                ' Cancellation and status-5 updates apply to the row whatever its status; all
                ' other updates skip rows already at status 3 or 4.
                If byCancelar Then
                    dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblW.Update(False) & " where controle = " & tblL.Fields("controle"))
                Else
                    If byStatusErro = 5 Then
                        dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblW.Update(False) & " where controle = " & tblL.Fields("controle"))
                    Else
                        dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblW.Update(False) & " where controle = " & tblL.Fields("controle") & " and Status <> 3 and Status <> 4")
                    End If
                End If

                ' The order status calls run even when the guarded update above skipped the row.
                If mudarStatusPedido Then
                    SetaStatusPedidoErro(tblL.Fields("controle"))
                End If

                If mudarStatusPedidoAnterior Then
                    SetaStatusPedidoAnteriorAoErro(tblL.Fields("controle"))
                End If

                tblL.MoveNext()
            Loop
        End If
    End Sub
    'Muda o status do pedido para de erro
    Sub SetaStatusPedidoErro(ByVal byControle As Double)
        ' Runs one T-SQL batch: BuscaCodigoStatusTipo 8 gives the status code and OperadorALT of
        ' the Movimento gives the operator. Only when the code is above zero are StatusPedido, its
        ' date and operator and DataAlt/DataTransmissao set, and GravaHistoricoPedido is called
        ' with fCommander.IDTerminal. A null or zero code changes nothing.
        Dim aSQL As String

        'Seta o Statuspedido para 08 - Erro
        aSQL = "
            BEGIN
	            DECLARE @StatusPedido SMALLINT
	            DECLARE @Operador INT

	            SET @StatusPedido = 0
	            SET @Operador = 0
	            EXEC BuscaCodigoStatusTipo 8, @StatusPedido OUTPUT, @Operador

	            SELECT @Operador = OperadorALT FROM " & fBaseCupom & ".Movimento WHERE Controle = " & byControle & "

	            IF ISNULL(@StatusPedido,0) > 0 BEGIN
		            UPDATE " & fBaseCupom & ".Movimento SET StatusPedidoData = GETDATE(), StatusPedido = @StatusPedido, StatusPedidoOperador = @Operador, DataAlt = GETDATE(), DataTransmissao = GETDATE(), OperadorAlt = @Operador
		            WHERE Controle = " & byControle & "
	
		            EXEC GravaHistoricoPedido @Operador, " & fCommander.IDTerminal & ", " & byControle & ", @StatusPedido, 0, '', 0
	            END 
            END
"
        ' byControle and fCommander.IDTerminal are concatenated into the SQL text as numbers, not
        ' passed as parameters.
        dbNFE.Execute(aSQL)
    End Sub
End Class
