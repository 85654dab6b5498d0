' Sends a correction-letter event batch to the event reception web service and records the outcome
' in the movimentocce and MovimentoNFe tables. TransmiteCCE4 resolves the service URL, loads and
' checks the branch certificate, sends the batch and reads the reply into a DataSet. For each
' accepted event it stores the protocol and distribution XML, writes the XML file, renders the PDF
' through SalvarPDFCCe and flags the note row. ImprimeCCE is the shared reporting path for every
' outcome. It appends to a daily text log and, unless told not to, appends the message to the
' event row and sets an error status. With Option Compare Text, string comparisons such as UF =
' "MG" ignore case.
Option Compare Text

Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Text
Imports MessagingToolkit.Barcode
Imports System.Text.RegularExpressions
Imports CentralDranolix.Net
Imports PdfiumViewer

Partial Public Class NFE

	''' <summary>
	''' The event row in byTblCCe is located everywhere by chaveevento plus Sequenciaevento. The
	''' value passed to BuscarURL4 is the two characters at positions 21–22 of ChaveEvento.
	''' </summary>
	Public Sub TransmiteCCE4(byTblFilial As Recordset, byTblCCe As Recordset, byXMLLote As System.Xml.XmlDocument, byXML As System.Xml.XmlDocument)
		Dim X509 As New X509Certificate2()
		Dim xmlRetorno As System.Xml.XmlElement
		Dim DS As New DataSet
		Dim I As Long
		Dim buf As String
		Dim TblMovNFe As New Recordset
		Dim XMLRet As String
		Dim TblMovCCe As New Recordset

		Try
			' If the URL lookup fails, the method logs, marks the event row with the default error
			' status 2 and returns before any certificate work.
			Me.BuscarURL4(byTblFilial.Fields("UF"), "RecepcaoEvento", byTblFilial.Fields("VersaoNfe"), CStr(Mid(byTblCCe.Fields("ChaveEvento"), 21, 2)), byTblCCe.Fields("Ambiente"), False, 1)
		Catch ex As Exception
			ImprimeCCe("Erro carregando URL UF: " & byTblFilial.Fields("UF") & ". Rotina: TransmiteCCE4. Erro: " & ex.Message, byTblCCe.Fields("chaveevento"), byTblCCe.Fields("Sequenciaevento"))
			Exit Sub
		End Try

        Try
			X509 = Me.ObterCertificado(byTblFilial.Fields("CertificadoBase64"), byTblFilial.Fields("Certificado"), byTblFilial.Fields("CertificadoSenha"), byTblFilial.Fields("CertificadoA3"), byTblFilial.Fields("CertificadoA3Senha"))
			' NotAfter is compared with local time, so an expired certificate stops the send and
			' records status 2 through ImprimeCCE's defaults.
			If X509.NotAfter < Now() Then
				ImprimeCCE("CERTIFICADO VENCEU EM [" & X509.NotAfter.ToString & "].", byTblCCe.Fields("chaveevento"), byTblCCe.Fields("Sequenciaevento"))
				Exit Sub
			End If

		Catch ex As Exception
			ImprimeCCE("Erro ao ler Certificado. Correção Chave: [" & byTblCCe.Fields("chaveevento") & "]", byTblCCe.Fields("chaveevento"), byTblCCe.Fields("Sequenciaevento"))
			Exit Sub
		End Try

		o_NFeRecepcao.ClientCertificates.Add(X509)

        Try
            If byTblFilial.Fields("UF") = "MG" Then
				Dim xmlEnv As New CentralNFe.Net.MGNFeRecepcaoEvento4.nfeDadosMsg
				' For MG, the exact UTF-8 declaration text is removed and the reloaded document is
				' wrapped in the Any array of nfeDadosMsg. Other states pass the XmlDocument
				' directly.
				byXMLLote.LoadXml(byXMLLote.OuterXml.Replace("<?xml version=""1.0"" encoding=""UTF-8""?>", ""))
				xmlEnv.Any = New System.Xml.XmlNode() {byXMLLote}
				xmlRetorno = o_NFeRecepcao.nfeRecepcaoEvento(xmlEnv).Any(0)
            Else
                xmlRetorno = o_NFeRecepcao.nfeRecepcaoEvento(byXMLLote)
				fCommander.GravaEntradaPadrao("ErroCCe", "f - " & byXMLLote.OuterXml, dbNFE)
            End If
            ' ReadXml infers one table per repeated element, which is why retEnvEvento and
            ' infEvento are addressed as tables. If either is missing, the lookup throws and the
            ' outer Catch records status 2.
            DS.ReadXml(System.Xml.XmlReader.Create(New System.IO.StringReader(xmlRetorno.OuterXml)))

            ' Only batch cStat 128 leads to per-event handling. An infEvento row is treated as
            ' successful only when its cStat is 135 or 136.
            If DS.Tables("retEnvEvento").Rows(0).Item("cStat") = 128 Then
                For I = 0 To DS.Tables("infEvento").Rows.Count - 1
                    If DS.Tables("infEvento").Rows(I).Item("cStat") = 135 Or DS.Tables("infEvento").Rows(I).Item("cStat") = 136 Then
                        ' Single quotes in the key are doubled before concatenation into the SQL.
                        ' If no matching event row exists, the accepted result is not stored.
                        TblMovNFe.Open("select MensagemerroEvento from movimentocce where chaveevento = '" & Replace(byTblCCe.Fields("chaveevento") & "", "'", "''") & "' and sequenciaevento = " & byTblCCe.Fields("Sequenciaevento"), dbNFE)
                        If Not TblMovNFe.EOF Then
                            TblMovCCe.Clear()
                            ' The reply text is appended after the existing message history, and
                            ' status 3 is set. SalvarPDFCCe later selects rows with status 3 or 4.
                            TblMovCCe.Add("Mensagemerroevento", TblMovNFe.Fields("mensagemerroevento") & DS.Tables("infEvento").Rows(I).Item("cStat") & " - " & DS.Tables("infEvento").Rows(I).Item("xMotivo") & vbNewLine & vbNewLine, Recordset.TP.Texto)
                            TblMovCCe.Add("STATUSevento", 3, Recordset.TP.Numero)

                            TblMovCCe.Add("ProtocoloEvento", DS.Tables("infEvento").Rows(I).Item("nProt"))
							TblMovCCe.Add("DataProtocoloEvento", DS.Tables("infEvento").Rows(I).Item("dhRegEvento"), Recordset.TP.DataHora)

							TblMovCCe.Add("XMLResposta", xmlRetorno.OuterXml, Recordset.TP.Texto)

							' The distribution XML combines the signed event sent (byXML) with the
							' web service reply.
							XMLRet = GerarXMLDistribuicaoCCE(byXML.OuterXml, xmlRetorno.OuterXml, byTblCCe.Fields("versaoevento"))

							TblMovCCe.Add("XMLDistribuicao", XMLRet, Recordset.TP.Texto)

							fCommander.AtribuirDataOperador(TblMovCCe)
                            dbNFE.Execute("update movimentocce " & TblMovCCe.Update & " where CHAVEevento = '" & Replace(byTblCCe.Fields("chaveevento") & "", "'", "''") & "' and SequenciaEvento = " & byTblCCe.Fields("Sequenciaevento"))

                            buf = " Nota ref. Chave : [" & DS.Tables("infEvento").Rows(I).Item("chNFe") & "] OK. " & DS.Tables("infEvento").Rows(I).Item("cStat") & " - " & DS.Tables("infEvento").Rows(I).Item("xMotivo")
                            ' With byErro and byGravar both False, this call only writes to the
                            ' log file, because the row was already updated above.
                            ImprimeCCE(buf, byTblCCe.Fields("chaveevento"), byTblCCe.Fields("Sequenciaevento"), False, False)

                            Try
								' The folder is the repository, then Documento with every
								' non-alphanumeric character removed, then a yyyy-MM folder from
								' DataNFE. For example, Documento "12.345/0001-99" becomes
								' "12345000199". SalvarPDFCCe builds the same path for the PDF.
								Dim strFileName As String = fRepositorio & Regex.Replace(byTblFilial.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "") & "\" & Format(byTblCCe.Fields("DataNFE"), "yyyy-MM")
								' Model 55 goes to NF-e; any other model value goes to NFC-e.
								If byTblCCe.Fields("modeloNFe") = 55 Then
									strFileName &= "\NF-e\"
								Else
									strFileName &= "\NFC-e\"
								End If
								Try
									' Directory errors are ignored here. A missing folder makes
									' the StreamWriter throw, and that is reported by the Catch
									' below.
									If Not Directory.Exists(strFileName) Then Directory.CreateDirectory(strFileName)
								Catch ex As Exception
								End Try
								strFileName = strFileName & byTblCCe.Fields("ChaveEvento") & "-CCe.xml"
								' UTF8Encoding(False) writes no byte-order mark, and append False
								' overwrites an earlier file for the same key.
								Dim sw As New System.IO.StreamWriter(strFileName, False, New System.Text.UTF8Encoding(False), 512)
								sw.Write(XMLRet)
								sw.Close()
							Catch ex As Exception
								ImprimeCCE("Erro ao salvar XML. " & ex.Message, byTblCCe.Fields("ChaveEvento"), byTblCCe.Fields("Sequenciaevento"), False)
							End Try

							Try
								' PDF and XML failures use byErro False. The message is appended
								' to the event row, but status 3 is kept.
								SalvarPDFCCe(byTblCCe.Fields("ChaveEvento"))
							Catch ex As Exception
								ImprimeCCE("Erro ao salvar PDF. " & ex.Message, byTblCCe.Fields("ChaveEvento"), byTblCCe.Fields("Sequenciaevento"), False)
							End Try

							TblMovCCe.Add("")

							' The same TblMovCCe builder then updates MovimentoNFe, matching Chave
							' to the event key and adding EmailEnviado 5.
							TblMovCCe.Add("EmailEnviado", 5, Recordset.TP.Inteiro)
							fCommander.AtribuirDataOperador(TblMovCCe)
                            dbNFE.Execute("UPDATE MovimentoNFe " & TblMovCCe.Update & " WHERE Chave = '" & Replace(byTblCCe.Fields("chaveevento") & "", "'", "''") & "'")

                        End If
                    Else
                        buf = "Erro. " & DS.Tables("infEvento").Rows(I).Item("cStat") & " - " & DS.Tables("infEvento").Rows(I).Item("xMotivo")
                        ' A rejected event takes ImprimeCCE's defaults, so status 2 is stored
                        ' along with its cStat and xMotivo.
                        ImprimeCCE(buf, byTblCCe.Fields("chaveevento"), byTblCCe.Fields("Sequenciaevento"))
                    End If
                Next
            Else
                buf = "Carta de Correção Chave: [" & byTblCCe.Fields("chaveevento") & "]. " & DS.Tables("retEnvEvento").Rows(0).Item("cStat") & " - " & DS.Tables("retEnvEvento").Rows(0).Item("xMotivo")
                ImprimeCCE(buf, byTblCCe.Fields("chaveevento"), byTblCCe.Fields("Sequenciaevento"))
            End If
        Catch ex As Exception
            ImprimeCCE("Erro ao tentar receber retorno da Carta de Correção. Chave: [" & byTblCCe.Fields("chaveevento") & "]. Erro: " & ex.Message, byTblCCe.Fields("chaveevento"), byTblCCe.Fields("Sequenciaevento"))
        End Try
    End Sub

	''' <summary>
	''' Renders the PDF for the highest-sequence event with status 3 or 4. The query joins the event
	''' to the note, its stored XML and the branch across separate databases. If no row matches,
	''' nothing is produced. Exceptions propagate to the caller, which wraps this call in Try.
	''' </summary>
	Public Sub SalvarPDFCCe(ByVal byChave As String)
		Dim PDFNFe As New PDFNFe(fCommander, dbNFE)

		Dim Rst As New Recordset
		Dim SQL As New System.Text.StringBuilder
		Dim strFileName As String

		SQL.Append("SELECT TOP 1 MovimentoCCE.XMLDistribuicao, MovimentoNFE.Controle, MovimentoNFE.DataNFE, MovimentoNFE.Chave, NFE.XML, Filial.Documento, MovimentoNFE.ModeloNFe ")
		SQL.Append(" FROM " & fBaseCupom & ".MovimentoCCE AS MovimentoCCE")
		SQL.Append(" INNER JOIN MovimentoNFE ON MovimentoNFE.Chave = MovimentoCCE.ChaveEvento")
		SQL.Append(" INNER JOIN NFE..NFE AS NFE ON MovimentoNFE.Controle = NFE.Controle")
		SQL.Append(" INNER JOIN " & fBaseCRP & ".Filial AS Filial ON MovimentoNFE.FilialNFE = Filial.Codigo")
		SQL.Append(" WHERE MovimentoCCE.ChaveEvento = '" & Replace(byChave, "'", "''") & "' AND MovimentoCCE.StatusEvento IN (3,4)")
		SQL.Append(" ORDER BY MovimentoCCE.SequenciaEvento DESC")

		Rst.Open(SQL.ToString, dbNFE)

		If Not Rst.EOF Then
			strFileName = fRepositorio & Regex.Replace(Rst.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "") & "\" & Format(Rst.Fields("DataNFE"), "yyyy-MM")
			If Rst.Fields("ModeloNFe") = 55 Then
				strFileName &= "\NF-e\"
			Else
				strFileName &= "\NFC-e\"
			End If
			strFileName = strFileName & Rst.Fields("Chave") & "-CCe.pdf"

			' ProcessarCCe receives the original note XML plus the distribution XML. SalvaDOCEPDF
			' then attaches the file to the note's Controle under "NF-e CC-e".
			PDFNFe.ProcessarCCe(strFileName, fCommander.Caminho & "\nfe", Rst.Fields("xml"), Rst.Fields("XMLDistribuicao"))
			fCommander.SalvaDOCEPDF(Rst.Fields("Controle"), "NF-e CC-e", strFileName, dbNFE, fCommander)
		End If
	End Sub

	''' <summary>
	''' Writes a log line first and then, when byGravar is True, appends to every movimentocce row
	''' matching key and sequence. byMSG is taken ByRef but is not changed here.
	''' </summary>
	Public Sub ImprimeCCE(ByRef byMSG As String, ByVal byChave As String, ByVal bySequencia As Long, Optional ByVal byErro As Boolean = True, Optional ByVal byGravar As Boolean = True, Optional ByVal byStatusErro As Byte = 0)
        Dim TblMovNFe As New Recordset
        Dim TblMovCCe As New Recordset
        Dim intFile As Integer
        intFile = FreeFile()
		Try
			FileClose(intFile)
			' Lines go to Caminho\log\NFe-NFCe yyyy-MM-dd.txt, opened for shared append. Any
			' logging error is swallowed, so the database step still runs.
			FileOpen(intFile, fCommander.Caminho & "\log\NFe-NFCe " & Format(Today, "yyyy-MM-dd") & ".txt", OpenMode.Append, OpenAccess.ReadWrite, OpenShare.Shared)
			PrintLine(intFile, "(" & TimeOfDay() & ") " & byMSG)
			FileClose(intFile)
		Catch ex As Exception
			FileClose(intFile)
		End Try

		If byGravar Then
			TblMovNFe.Open("select mensagemerroevento  from movimentocce where chaveevento = '" & Replace(byChave, "'", "''") & "' and SequenciaEvento = " & bySequencia, dbNFE)
			Do While Not TblMovNFe.EOF
				TblMovCCe.Clear()
				' Once the stored history exceeds 2000 characters, it is replaced by the new entry
				' alone. Each entry is a timestamp, a newline, the message with single quotes
				' doubled, and two newlines.
				If Len(TblMovNFe.Fields("MensagemErroevento")) > 2000 Then
					TblMovCCe.Add("mensagemerroevento", FormatDateTime(Now, DateFormat.GeneralDate) & vbNewLine & Replace(byMSG, "'", "''", , , CompareMethod.Text) & vbNewLine & vbNewLine, Recordset.TP.Texto)
				Else
					TblMovCCe.Add("mensagemerroevento", TblMovNFe.Fields("MensagemErroevento") & FormatDateTime(Now, DateFormat.GeneralDate) & vbNewLine & Replace(byMSG, "'", "''", , , CompareMethod.Text) & vbNewLine & vbNewLine, Recordset.TP.Texto)
				End If
				' Status is touched only when byErro is True. byStatusErro 0 stores 2, while a
				' value such as 4 is stored as given.
				If byErro Then
					If byStatusErro > 0 Then
						TblMovCCe.Add("statusevento", byStatusErro, Recordset.TP.Numero)
					Else
						TblMovCCe.Add("statusevento", 2, Recordset.TP.Numero)
					End If
				End If

				fCommander.AtribuirDataOperador(TblMovCCe)
				dbNFE.Execute("update movimentocce " & TblMovCCe.Update & " where chaveevento = '" & Replace(byChave, "'", "''") & "' and SequenciaEvento = " & bySequencia)
				TblMovNFe.MoveNext()
			Loop
			End If
    End Sub

End Class
