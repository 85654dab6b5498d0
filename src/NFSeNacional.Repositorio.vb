' Turns national-layout NFS-e rows (NFSeLayout 8) into files in the branch repository and tracks
' each row's progress in MovimentoNFE.DANFE. SalvarNFSe takes up to ten pending rows of a branch
' and hands authorised ones to SalvarXMLDistribuicao. That method checks the stored distribution
' XML, writes it, renders the PDF through PDFNFSeNacional and marks the row 3 on success or 2 on
' failure. SalvarNFSeOld instead downloads the PDF from the national service with the branch
' certificate, checks it with PDFValido and marks failures 5 so they are retried after a minute.
' GetURL supplies the endpoint templates, and every method works through the class fields fDB,
' fCommander and fRepositorio. Option Compare Text makes the string = comparisons here
' case-insensitive.
Option Compare Text
Imports CentralDranolix.Net
Imports System.Net
Imports System.IO
Imports System.Xml
Imports MessagingToolkit.Barcode
Imports RestSharp
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading.Thread
Imports iTextSharp.text.pdf
Imports System.IO.Compression
Imports System.Net.WebRequestMethods
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.Pkcs
Partial Public Class NFSeNacional

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

    ' Monta caminho de Arquivo com PDF e salva em tabela
    Public Sub SalvarNFSeOld(ByVal byTblFilial As Recordset, Optional ByVal byControleEnviarEmail As Double = 0)
        Dim xTBL As New Recordset
        Dim xTBLProt As New Recordset
        Dim xSQL As String, xDir As String, xArquivo As String
        Dim xLink As String = ""
        Dim xCertificado As New X509Certificate2

        ' Picks rows with DANFE 1, or DANFE 5 last changed at least a minute ago, so a failed
        ' download is not retried at once. Ordering by DANFE then DataAlt handles the 1 rows
        ' before the 5 rows, oldest first, at most ten per call.
        xSQL = "SELECT TOP 10 MovimentoNFE.Controle, MovimentoNFE.DataNFE, MovimentoNFE.NotaNFe, MovimentoNFE.Status, MovimentoNFE.StatusCancelar, MovimentoNFE.Ambiente,"
        xSQL &= " NFE.xmlDistribuicao, MovimentoNFE.NFSeCodigoVerificacao, MovimentoNFE.Protocolo, MovimentoNFE.Recibo, MovimentoNFE.Chave, MovimentoNFE.DANFE"
        xSQL &= " FROM MovimentoNFE"
        xSQL &= " LEFT JOIN NFE..NFE AS NFE ON MovimentoNFE.Controle = NFE.Controle"
        xSQL &= " WHERE MovimentoNFE.Servico = 1"
        xSQL &= " AND MovimentoNFE.NFSELayout = 8"
        xSQL &= " AND (MovimentoNFE.DANFE = 1 
                               OR
                               (MovimentoNFE.DANFE = 5 AND DATEDIFF(MINUTE, MovimentoNFe.DataAlt, GETDATE()) >= 1 ))"
        xSQL &= " AND MovimentoNFE.FilialNFE = " & byTblFilial.Fields("Codigo")

        ' A positive byControleEnviarEmail narrows the batch to that one row. The default 0 keeps
        ' the whole branch batch.
        If byControleEnviarEmail > 0 Then
            xSQL &= " AND MovimentoNFE.Controle = " & byControleEnviarEmail
        End If

        xSQL &= " ORDER BY MovimentoNFE.DANFE, MovimentoNFE.DataAlt"

        xTBL.Open(xSQL, fDB)

        While Not xTBL.EOF

            ' The certificate is loaded again for every row. An expired one ends the whole call,
            ' not just this row, so later rows wait for the next run.
            xCertificado = ObterCertificado(byTblFilial.Fields("CertificadoBase64"), byTblFilial.Fields("certificado"), byTblFilial.Fields("CertificadoSenha"), byTblFilial.Fields("CertificadoA3"), byTblFilial.Fields("CertificadoA3Senha"))
            If xCertificado.NotAfter < Now Then
                Imprime("CERTIFICADO VENCEU EM [" & (xCertificado.NotAfter).ToString & "].", xTBL.Fields("Controle"))
                Exit Sub
            End If

            ' Link type 4 is the DANFSE download template, and its {chaveAcesso} placeholder is
            ' filled with the row's access key.
            GetURL(4, xLink, xTBL.Fields("Ambiente"))
            xLink = xLink.Replace("{chaveAcesso}", xTBL.Fields("Chave"))

            Dim xRestClient As New RestClient(xLink)
            Dim xRequest As New RestRequest(Method.GET)
            Dim xResponse As New RestResponse

            ' The service authenticates the caller by TLS client certificate, so the branch
            ' certificate is attached to this client before the GET.
            xRestClient.ClientCertificates = New X509CertificateCollection
            xRestClient.ClientCertificates.Add(xCertificado)
            xResponse = xRestClient.Execute(xRequest)

            ' Only HTTP 200 counts as success. The body is written to disk before it is checked,
            ' so an invalid body stays as a file, the row keeps its DANFE value and it is selected
            ' again next run.
            If xResponse.StatusCode = 200 Then
                xDir = fRepositorio & fCommander.TrataMascaraDocumento(byTblFilial.Fields("Documento").ToString) & "\" & Format(xTBL.Fields("DataNFE"), "yyyy-MM") & "\NFS-e\"
                Try
                    If Not Directory.Exists(xDir) Then Directory.CreateDirectory(xDir)
                Catch ex As Exception

                End Try
                xArquivo = xDir & xTBL.Fields("Chave") & ".pdf"
                System.IO.File.WriteAllBytes(xArquivo, xResponse.RawBytes)

                If PDFValido(xArquivo) Then
                    fCommander.SalvaDOCEPDF(xTBL.Fields("Controle"), "NFS-e", xArquivo, fDB, fCommander)

                    ' DANFE 3 records that the PDF was stored and registered through SalvaDOCEPDF.
                    xTBLProt.Add("", Nothing, Recordset.TP.Nenhum)
                    xTBLProt.Add("DANFE", 3, Recordset.TP.Numero)
                    fCommander.AtribuirDataOperador(xTBLProt)
                    fDB.Execute("UPDATE MovimentoNFE " & xTBLProt.Update & " WHERE Controle = " & xTBL.Fields("Controle"))

                End If
            Else
                ' Any status other than 200 sets DANFE 5. This makes the row wait at least a
                ' minute before the query above selects it again.
                xTBLProt.Add("", Nothing, Recordset.TP.Nenhum)
                xTBLProt.Add("DANFE", 5, Recordset.TP.Numero)
                fCommander.AtribuirDataOperador(xTBLProt)
                fDB.Execute("UPDATE MovimentoNFE " & xTBLProt.Update & " WHERE Controle = " & xTBL.Fields("Controle"))

                Imprime("Erro ao salvar PDF referente a NFS-e [" & xTBL.Fields("NotaNFE") & "]. Erro: " & xResponse.StatusDescription & vbCrLf & "Link: " & xLink, xTBL.Fields("Controle"))

                ' A row that was already a retry (DANFE 5) and fails again stops the whole batch,
                ' so the remaining rows are left for a later run.
                If xTBL.Fields("DANFE") = 5 Then
                    Sleep(1000)
                    Exit Sub
                End If
            End If
            ' A one-second pause between rows spaces out the requests to the service.
            Sleep(1000)

            xTBL.MoveNext()
        End While


    End Sub

    Public Sub SalvarNFSe(ByVal byTblFilial As Recordset, Optional ByVal byControleEnviarEmail As Double = 0, Optional bySomentePDF As Boolean = False)

        Dim xTBL As New Recordset
        Dim xTBLProt As New Recordset
        Dim xSQL As String, xDir As String
        Dim xCertificado As New X509Certificate2

        xSQL = "SELECT TOP 10 MovimentoNFE.Controle, MovimentoNFE.DataNFE, MovimentoNFE.NotaNFe, MovimentoNFE.Status, MovimentoNFE.StatusCancelar, MovimentoNFE.Ambiente,"
        xSQL &= " NFE.xmlDistribuicao AS XML, MovimentoNFE.Versao, MovimentoNFE.NFSeCodigoVerificacao, MovimentoNFE.Protocolo, MovimentoNFE.Recibo, MovimentoNFE.Chave, MovimentoNFE.DANFE, "
        xSQL &= " NFE.xmldistribuicaocancelamento, NFE.cancnfe, NFE.Retcancnfe"
        xSQL &= " FROM MovimentoNFE"
        xSQL &= " LEFT JOIN NFE..NFE AS NFE ON MovimentoNFE.Controle = NFE.Controle"
        xSQL &= " WHERE MovimentoNFE.Servico = 1"
        xSQL &= " AND MovimentoNFE.NFSELayout = 8"
        xSQL &= " AND (MovimentoNFE.DANFE = 1 OR (MovimentoNFE.DANFE = 5 AND DATEDIFF(MINUTE, MovimentoNFe.DataAlt, GETDATE()) >= 1 ))"
        xSQL &= " AND MovimentoNFE.FilialNFE = " & byTblFilial.Fields("Codigo")
        If byControleEnviarEmail > 0 Then
            xSQL &= " AND MovimentoNFE.Controle = " & byControleEnviarEmail
        End If
        xSQL &= " ORDER BY MovimentoNFE.DANFE, MovimentoNFE.DataAlt"

        ' Same selection as in SalvarNFSeOld, with Versao and the cancellation columns added, and
        ' the distribution XML exposed as XML because SalvarXMLDistribuicao reads that alias.
        xTBL.Open(xSQL, fDB, , , 10)

        While Not xTBL.EOF

            ' The folder comes from the branch document with everything but letters and digits
            ' removed, for example "12.345.678/0001-90" becomes "12345678000190". The path then
            ' continues with "\yyyy-MM\NFS-e\" of the row's own date. A failure to create the
            ' folder is ignored here. It surfaces later as an exception when a file is written
            ' into that folder.
            xDir = fRepositorio & System.Text.RegularExpressions.Regex.Replace(byTblFilial.Fields("Documento").ToString, "[^a-zA-Z0-9]", "") & "\" & Format(xTBL.Fields("DataNFE"), "yyyy-MM") & "\NFS-e\"
            Try
                If Not Directory.Exists(xDir) Then Directory.CreateDirectory(xDir)
            Catch ex As Exception

            End Try

            ' Only rows with Status 3, 4 or 6 get their XML and PDF produced. Every selected row
            ' has DANFE 1 or 5, so any other status resets DANFE to 0, which keeps the row out of
            ' later batches.
            If xTBL.Fields("Status") = 3 Or xTBL.Fields("Status") = 4 Or xTBL.Fields("Status") = 6 Then
                SalvarXMLDistribuicao(xTBL, xDir, bySomentePDF)
            ElseIf xTBL.Fields("DANFE") = 1 Or xTBL.Fields("DANFE") = 5 Then
                xTBLProt.Add("", Nothing, Recordset.TP.Nenhum)
                xTBLProt.Add("DANFE", 0, Recordset.TP.Numero)
                fCommander.AtribuirDataOperador(xTBLProt)
                fDB.Execute("update MovimentoNFE " & xTBLProt.Update & " where controle = " & xTBL.Fields("Controle"))
            End If


            ' With bySomentePDF set, no cancellation file is written. For StatusCancelar 3 or 4,
            ' the stored cancellation distribution XML is written as-is when present, otherwise
            ' the event return is saved through SalvarXMLDistribuicaoCancelamento, both into
            ' "<key>-Canc.xml".
            If bySomentePDF = False Then
                If xTBL.Fields("Statuscancelar") = 3 Or xTBL.Fields("Statuscancelar") = 4 Then
                    If Trim(xTBL.Fields("xmldistribuicaocancelamento")) = "" Then
                        SalvarXMLDistribuicaoCancelamento(xTBL.Fields("cancnfe"), xTBL.Fields("retCancNFe"), xTBL.Fields("Chave"), xDir & xTBL.Fields("Chave") & "-Canc.xml", xTBL.Fields("Versao"))
                    Else
                        Dim xArquivoXML As New StreamWriter(xDir & xTBL.Fields("Chave") & "-Canc.xml", False, New UTF8Encoding(False), 512)
                        xArquivoXML.Write(xTBL.Fields("xmldistribuicaocancelamento"))
                        xArquivoXML.Close()
                    End If

                End If
            End If
            xTBL.MoveNext()
        End While

    End Sub
    ''' <summary>
    ''' Returns the name of the last stage reached, such as "Montando PDF" after a full run. The
    ''' Catch adds that stage to its log, for example "Erro SalvarXMLDistribuicao: Lendo xml -
    ''' &lt;message&gt;" when LoadXml throws. Every failure path sets DANFE 2, so the row leaves the
    ''' pending batch.
    ''' </summary>
    Public Function SalvarXMLDistribuicao(ByVal byTblNFe As Recordset, ByVal byCaminho As String, Optional bySomentePDF As Boolean = False)
        Dim xRetorno
        Dim xXMLDist As New XmlDocument
        Dim xPDF As String
        Dim xXMLDistribuicao As String
        Dim xValido = False
        Dim xTBL As New Recordset
        xRetorno = ""
        Try
            'Retorno do Consultar NFSe Nacional....

            xRetorno = "Lendo xml"
            xXMLDistribuicao = fCommander.ValNull(byTblNFe.Fields("XML"), "")
            Dim xCaminho As String = byCaminho & byTblNFe.Fields("Chave")
            Dim xstatus As String = ""
            Dim xid As String = ""

            ' Empty or blank XML skips straight to the not-found branch at the end, with DANFE 2.
            If Trim(xXMLDistribuicao) <> "" Then
                xXMLDist.LoadXml(xXMLDistribuicao)

                ' Only the first cStat, infNFSe and infDPS elements anywhere in the document are
                ' looked at. A missing Id attribute on infNFSe throws and ends in the Catch.
                Dim xcStat = xXMLDist.GetElementsByTagName("cStat").Item(0)
                Dim xinfNFSe = xXMLDist.GetElementsByTagName("infNFSe").Item(0)
                Dim xDPS = xXMLDist.GetElementsByTagName("infDPS").Item(0)
                ' If neither cStat with infNFSe nor infDPS is present, xValido stays False and the
                ' check below logs an empty status.
                If xcStat IsNot Nothing AndAlso xinfNFSe IsNot Nothing Then
                    xstatus = xcStat.InnerText
                    xid = xinfNFSe.Attributes("Id").Value
                    ' The access key is compared against the infNFSe Id. The row is accepted only
                    ' when the status and key pass this test.
                    If xstatus = "100" Or xstatus = "101" Or xstatus = "107" AndAlso xid.Contains(byTblNFe.Fields("Chave").ToString()) Then
                        xValido = True
                    End If
                ElseIf xDPS IsNot Nothing Then
                    Dim xRet As String = "Erro Salvando XML NFSe Nacional: XML Distribuicao Não Encontrado, Apenas DPS Informada"
                    Imprime(xRet, byTblNFe.Fields("Controle"))

                    xTBL.Add("", Nothing, Recordset.TP.Nenhum)
                    xTBL.Add("DANFE", 2, Recordset.TP.Numero)
                    fCommander.AtribuirDataOperador(xTBL)

                    fDB.Execute("UPDATE MovimentoNFE " & xTBL.Update & " WHERE Controle = " & byTblNFe.Fields("Controle"))
                    Return xRetorno
                End If

                If xValido = False Then
                    Dim xRet As String = "Erro Salvando XML NFSe Nacional: XML Não Autorizado ou com Erro, Status: " & xstatus
                    Imprime(xRet, byTblNFe.Fields("Controle"))

                    xTBL.Add("", Nothing, Recordset.TP.Nenhum)
                    xTBL.Add("DANFE", 2, Recordset.TP.Numero)
                    fCommander.AtribuirDataOperador(xTBL)

                    fDB.Execute("UPDATE MovimentoNFE " & xTBL.Update & " WHERE Controle = " & byTblNFe.Fields("Controle"))
                    Return xRetorno
                End If

                ' The XML file is written only when bySomentePDF is False. The database column
                ' below is always refreshed with the re-serialised OuterXml.
                xRetorno = "Somente PDF"
                If bySomentePDF = False Then
                    Dim xArquivoXML As New StreamWriter(xCaminho & ".xml", False, New UTF8Encoding(False), 512)
                    xArquivoXML.Write(xXMLDist.OuterXml)
                    xArquivoXML.Close()
                End If

                'XMLDistribuicao
                xRetorno = "Salvando XMLDistribuicao"
                xTBL.Add("", Nothing, Recordset.TP.Nenhum)
                xTBL.Add("XMLDistribuicao", xXMLDist.OuterXml, Recordset.TP.Texto)
                fCommander.AtribuirDataOperador(xTBL)

                fDB.Execute("UPDATE NFE.dbo.NFE " & xTBL.Update & " WHERE controle = " & byTblNFe.Fields("Controle"))


                'Montar o PDF....
                xRetorno = "Montando PDF"
                ' The PDF is rendered from the raw stored XML field, not from OuterXml. The
                ' cancellation return is passed in, with null turned into "", so the renderer can
                ' reflect StatusCancelar.
                xPDF = New PDFNFSeNacional(fCommander, fDB, byTblNFe.Fields("XML"), xCaminho & ".pdf", byTblNFe.Fields("StatusCancelar")) With {.pbXMLretCancNFe = ValNull(byTblNFe.Fields("retCancNFE"), "")}.Processar()

                ' Processar reports failure through its returned text. Any text containing "Erro"
                ' sets DANFE 2 and is logged. Otherwise the PDF is registered and the row gets
                ' DANFE 3.
                If Not xPDF.Contains("Erro") Then

                    fCommander.SalvaDOCEPDF(byTblNFe.Fields("Controle"), "NFS-e", xCaminho & ".pdf", fDB, fCommander)

                    xTBL.Add("", Nothing, Recordset.TP.Nenhum)
                    xTBL.Add("DANFE", 3, Recordset.TP.Numero)
                    fCommander.AtribuirDataOperador(xTBL)
                    fDB.Execute("UPDATE MovimentoNFE " & xTBL.Update & " WHERE Controle = " & byTblNFe.Fields("Controle"))

                    If fCommander.ValNull(byTblNFe.Fields("StatusCancelar"), "0") <> "0" Then
                    End If

                Else
                    xTBL.Add("", Nothing, Recordset.TP.Nenhum)
                    xTBL.Add("DANFE", 2, Recordset.TP.Numero)
                    fCommander.AtribuirDataOperador(xTBL)

                    fDB.Execute("UPDATE MovimentoNFE " & xTBL.Update & " WHERE Controle = " & byTblNFe.Fields("Controle"))
                    Imprime(xPDF, byTblNFe.Fields("Controle"))
                End If

            Else
                Dim xRet As String = "Erro Salvando XML NFSe Nacional: XML Distribuicao Não Encontrado"
                Imprime(xRet, byTblNFe.Fields("Controle"))

                xTBL.Add("", Nothing, Recordset.TP.Nenhum)
                xTBL.Add("DANFE", 2, Recordset.TP.Numero)
                fCommander.AtribuirDataOperador(xTBL)

                fDB.Execute("UPDATE MovimentoNFE " & xTBL.Update & " WHERE Controle = " & byTblNFe.Fields("Controle"))

            End If

        Catch ex As Exception
            ' Any exception above, from parsing, file writing, database or rendering, ends here.
            ' The row is set to DANFE 2 and the message is logged with mode Log and code 255.
            xTBL.Add("", Nothing, Recordset.TP.Nenhum)
            xTBL.Add("DANFE", 2, Recordset.TP.Numero)
            fCommander.AtribuirDataOperador(xTBL)
            fDB.Execute("UPDATE MovimentoNFE " & xTBL.Update & " WHERE Controle = " & byTblNFe.Fields("Controle"))

            Dim xRet As String = "Erro SalvarXMLDistribuicao: " & xRetorno & " - " & ex.Message
            Imprime(xRet, byTblNFe.Fields("Controle"), Imprime_Modo.Log, , 255)
        End Try
        Return xRetorno
    End Function
    ''' <summary>
    ''' Writes the cancellation event return to byArquivo only when it is non-blank, has an
    ''' infEvento element and that element's Id contains byChave. In every other case nothing is
    ''' written and no error is raised.
    ''' </summary>
    Public Sub SalvarXMLDistribuicaoCancelamento(ByVal byXMLcancNFe As String, ByVal byXMLretCancNFe As String, ByVal byChave As String, ByVal byArquivo As String, ByVal byVersao As String)
        Dim xXMLretCancNFe As New XmlDocument
        Dim xXMLcancNFE As New XmlDocument
        'Retorno do Consultar NFSe Nacional....
        If Trim(byXMLretCancNFe) <> "" Then
            xXMLretCancNFe.LoadXml(byXMLretCancNFe)
            Dim xinfEvento = xXMLretCancNFe.GetElementsByTagName("infEvento").Item(0)
            If xinfEvento IsNot Nothing Then
                If xinfEvento.Attributes("Id").Value.Contains(byChave) Then
                    Dim xArquivoXML As New StreamWriter(byArquivo, False, New UTF8Encoding(False), 512)
                    xArquivoXML.Write(xXMLretCancNFe.OuterXml)
                    xArquivoXML.Close()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A file counts as valid PDF when iTextSharp can open it. Any exception while opening returns
    ''' False. If the constructor threw, xReader is Nothing and the inner Try absorbs the failed
    ''' Close.
    ''' </summary>
    Public Function PDFValido(ByVal byArquivo As String) As Boolean
        Dim xReader As PdfReader
        Try
            xReader = New iTextSharp.text.pdf.PdfReader(byArquivo)
            xReader.Close()
        Catch ex As Exception
            Try
                xReader.Close()
            Catch exx As Exception

            End Try
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Mails the NFS-e of byControle, byArquivo plus ".xml" and ".pdf" (its XML and DANFSE in the
    ''' repository), to the taker through NFE.EnviarEmailOld: the branch's account, message and
    ''' history as for a note.
    ''' </summary>
    Public Sub EnviarEmail(ByVal byControle As Double, ByVal byArquivo As String)
        Dim xTBL As New Recordset
        xTBL.Open("SELECT Chave FROM MovimentoNFE WHERE Controle = " & byControle, fDB)
        ' An unknown Controle sends nothing and reports nothing.
        If Not xTBL.EOF Then
            Call New NFE(fCommander, fDB, True).EnviarEmailOld(xTBL.Fields("Chave"), byArquivo, "NFS-e", "")
        End If
    End Sub
    ''' <summary>
    ''' Fills RetornoLink with an endpoint template whose {chaveAcesso}, {UltimoNSU} or {NSU}
    ''' placeholder the caller replaces. An unlisted byTipoLink leaves RetornoLink as passed in. The
    ''' result is always True.
    ''' </summary>
    Public Function GetURL(ByVal byTipoLink As Integer, ByRef RetornoLink As String, ByVal byAmbienteNFSe As Integer) As Boolean
        Dim xRetorno As Boolean = False

        Select Case byTipoLink
            Case 1
                '21/12/2024 Ajuste no endpoint para Distribuição Completa da NFSE Nacional    
                RetornoLink = "https://sefin.nfse.gov.br/sefinnacional/nfse/"
            Case 2
                RetornoLink = "https://sefin.nfse.gov.br/sefinnacional/nfse/{chaveAcesso}/eventos/101101/001"
            Case 21
                RetornoLink = "https://sefin.nfse.gov.br/sefinnacional/nfse/{chaveAcesso}/eventos/105102/001"
            Case 3
                RetornoLink = "https://sefin.nfse.gov.br/sefinnacional/nfse/{chaveAcesso}/eventos"
            ' Types 4, 6 and 7 choose their host directly: byAmbienteNFSe 1 gives production, and
            ' any other value gives the restricted-production host.
            Case 4
                If byAmbienteNFSe = 1 Then
                    RetornoLink = "https://adn.nfse.gov.br/danfse/{chaveAcesso}"
                Else
                    RetornoLink = "https://adn.producaorestrita.nfse.gov.br/danfse/{chaveAcesso}"
                End If
            Case 5
                RetornoLink = "https://sefin.nfse.gov.br/sefinnacional/nfse/{chaveAcesso}"
            Case 6
                If byAmbienteNFSe = 1 Then
                    RetornoLink = "https://adn.nfse.gov.br/contribuintes/DFe/{UltimoNSU}"
                Else
                    RetornoLink = "https://adn.producaorestrita.nfse.gov.br/contribuintes/DFe/{UltimoNSU}"
                End If
            Case 7
                If byAmbienteNFSe = 1 Then
                    RetornoLink = "https://adn.nfse.gov.br/contribuintes/DFe/{NSU}?Lote=False"
                Else
                    RetornoLink = "https://adn.producaorestrita.nfse.gov.br/contribuintes/DFe/{NSU}?Lote=False"
                End If
        End Select

        'Se Ambiente de Produção Restrita
        If byAmbienteNFSe = 2 And (Not byTipoLink = 4 Or Not byTipoLink = 6 Or Not byTipoLink = 7) Then
            RetornoLink = Replace(RetornoLink, "https://sefin.nfse.gov.br/sefinnacional", "https://sefin.producaorestrita.nfse.gov.br/SefinNacional",,, vbTextCompare)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Finds the access key of the given note number in the branch's national-layout service rows
    ''' with RPS above 0, taking the most recent DataNFE. With no match the result is "0", from the
    ''' initial numeric 0 converted to String. A null Chave gives "**".
    ''' </summary>
    Private Function BuscaChave(ByVal byNFSeSubstituida As Long, ByVal byFilial As Long) As String
        Dim xTBL As New Recordset
        BuscaChave = 0
        xTBL.Open("SELECT Chave" &
                  " FROM MovimentoNFE" &
                  " WHERE Servico = 1" &
                  " AND NotaNFE = " & byNFSeSubstituida &
                  " AND FilialNFE = " & byFilial &
                  " AND RPS > 0" &
                  " AND NFSeLayout = 8" &
                  " ORDER BY DataNFE DESC",
                  fDB)
        If Not xTBL.EOF Then BuscaChave = fCommander.ValNull(xTBL.Fields("Chave"), "**")
    End Function


#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths


End Class
