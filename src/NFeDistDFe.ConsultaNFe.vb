' Queries the NF-e distribution web service (distDFeInt) for one row of the ConsultaNFE queue and
' stores what it returns. TransmiteConsultaDest builds the request XML from that row, resolves the
' state's endpoint and loads the row's certificate. It then calls o_NFeRecepcao and reads the
' reply into a DataSet, whose retDistDFeInt and docZip tables drive every later decision. Each
' returned docZip entry is unzipped and saved through SalvaXml, then upserted into
' ConsultaNFeRetorno, DownloadNFE and the received-XML folder according to its schema. For NSU
' sweeps the returned ultNSU is written back and a follow-up ConsultaNFE row is queued while
' ultNSU is below maxNSU; for single-key queries the DownloadNFE row for that key gets its final
' status.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports CentralDranolix.Net

Partial Public Class NFeDistDFe
    ''' <summary>
    ''' Processes one queue row. byTblConsulta must expose chNFe, TipoDocumento, tpAmb, UF, CNPJ,
    ''' ultNSU, Controle, Filial and the certificate columns, plus versao, xServ, indNFe and indEmi
    ''' when a follow-up row is queued. Failures before the service call are logged through
    ''' ImprimeNFEConsulta and end the method; failures after it reach the Catch at the end.
    ''' </summary>
    Public Sub TransmiteConsultaDest(byTblConsulta As Recordset)
        Dim X509Certificate As New Security.Cryptography.X509Certificates.X509Certificate2
        Dim xDocsErro As XmlElement
        Dim ds As New DataSet()
        Dim dsB As New DataSet()
        ' Shared lookup recordset, reopened for each existence check that decides between an
        ' INSERT and an UPDATE.
        Dim tblCST As New Recordset
        Dim i As Long
        Dim XmlDadosEnvio As String
        Dim byXml As New XmlDocument
        ' Column/value builder reused for every statement. Each use begins with Clear, so values
        ' from an earlier document or branch do not carry into the next write.
        Dim tblRecordset As New Recordset
        Dim byCaminho As String
        ' Used only by the lookups that decide whether an NF-e XML is written to the received
        ' folder.
        Dim byRow As New Recordset

        ' An empty chNFe means an NSU sweep (distNSU starting at ultNSU); a key means a
        ' single-document query (consChNFe). TipoDocumento 2 sends the number as CPF and any other
        ' value sends it as CNPJ, giving four request shapes.
        If fCommander.ValNull(byTblConsulta.Fields("chNFe"), "") = "" Then
            If byTblConsulta.Fields("TipoDocumento") = 2 Then
                ' SoNumeros keeps only the digits of the CPF. ultNSU is zero-padded to 15 digits,
                ' so 1234 becomes 000000000001234.
                XmlDadosEnvio = "<distDFeInt versao=""1.01"" xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb>" & byTblConsulta.Fields("tpAmb") & "</tpAmb><cUFAutor>" & BuscarcUF(CStr(byTblConsulta.Fields("UF"))) & "</cUFAutor><CPF>" & fCommander.SoNumeros(CStr(byTblConsulta.Fields("CNPJ")), "") & "</CPF><distNSU><ultNSU>" & Format(byTblConsulta.Fields("ultNSU"), "000000000000000") & "</ultNSU></distNSU></distDFeInt>"
            Else
                ' The regex removes every character that is not a letter or a digit. Dots, slashes
                ' and dashes drop out, while letters stay in the CNPJ.
                XmlDadosEnvio = "<distDFeInt versao=""1.01"" xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb>" & byTblConsulta.Fields("tpAmb") & "</tpAmb><cUFAutor>" & BuscarcUF(CStr(byTblConsulta.Fields("UF"))) & "</cUFAutor><CNPJ>" & Regex.Replace(byTblConsulta.Fields("CNPJ").ToString, "[^a-zA-Z0-9]", "") & "</CNPJ><distNSU><ultNSU>" & Format(byTblConsulta.Fields("ultNSU"), "000000000000000") & "</ultNSU></distNSU></distDFeInt>"
            End If
        ElseIf byTblConsulta.Fields("TipoDocumento") = 2 Then
            ' A key query sends chNFe exactly as stored in the row.
            XmlDadosEnvio = "<distDFeInt versao=""1.01"" xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb>" & byTblConsulta.Fields("tpAmb") & "</tpAmb><cUFAutor>" & BuscarcUF(CStr(byTblConsulta.Fields("UF"))) & "</cUFAutor><CPF>" & fCommander.SoNumeros(CStr(byTblConsulta.Fields("CNPJ")), "") & "</CPF><consChNFe><chNFe>" & byTblConsulta.Fields("chNFe") & "</chNFe></consChNFe></distDFeInt>"
        Else
            XmlDadosEnvio = "<distDFeInt versao=""1.01"" xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb>" & byTblConsulta.Fields("tpAmb") & "</tpAmb><cUFAutor>" & BuscarcUF(CStr(byTblConsulta.Fields("UF"))) & "</cUFAutor><CNPJ>" & Regex.Replace(byTblConsulta.Fields("CNPJ").ToString, "[^a-zA-Z0-9]", "") & "</CNPJ><consChNFe><chNFe>" & byTblConsulta.Fields("chNFe") & "</chNFe></consChNFe></distDFeInt>"
        End If

        Try
            ' Saving the outgoing request is best effort. The empty Catch means a disk or naming
            ' failure never stops the query, and the response save and per-document saves below
            ' follow the same pattern.
            SalvaXml(byTblConsulta.Fields("Controle"), byTblConsulta.Fields("CNPJ").ToString, byTblConsulta.Fields("ultNSU"), fCommander.ValNull(byTblConsulta.Fields("chNFe"), ""), "Consulta.xml", XmlDadosEnvio)
        Catch ex As Exception

        End Try

        ' The service method takes an XmlDocument, so the built string is parsed here.
        byXml.LoadXml(XmlDadosEnvio)

        ' Folder for downloaded NF-e XML files. File names are formed by appending the key
        ' directly to this value, so it must already end with a path separator.
        byCaminho = fCommander.BuscaEntradaPadrao("CaminhoNF - eRecebidas", dbNFE)

        Try
            ' Any exception while resolving the endpoint is logged with the UF and ends the method
            ' before a certificate is loaded.
            BuscarURL(byTblConsulta.Fields("UF"), "NFeDistribuicaoDFe", "1.00", "55", byTblConsulta.Fields("tpAmb"), True)
        Catch ex As Exception
            ImprimeNFEConsulta("Erro carregando URL UF: " & byTblConsulta.Fields("UF") & "Erro: " & ex.Message, byTblConsulta.Fields("Controle"), True, True, 0, False)
            Exit Sub
        End Try

        Try
            ' ObterCertificado receives both the file/base64 fields and the A3 fields of the row
            ' and returns the certificate used for the call.
            X509Certificate = ObterCertificado(byTblConsulta.Fields("CertificadoBase64"), byTblConsulta.Fields("Certificado"), byTblConsulta.Fields("CertificadoSenha"), byTblConsulta.Fields("CertificadoA3"), byTblConsulta.Fields("CertificadoA3Senha"))
            ' A certificate whose NotAfter is earlier than the local clock is rejected, and its
            ' expiry date is shown in the log.
            If X509Certificate.NotAfter < Now Then
                ImprimeNFEConsulta("CERTIFICADO VENCEU EM [" & X509Certificate.NotAfter.ToString & "].", byTblConsulta.Fields("Controle"), True, True, 0, False)
                Exit Sub
            End If
        Catch ex As Exception
            ' Any exception while loading the certificate produces a fixed message without the
            ' exception text and ends the method.
            ImprimeNFEConsulta("Erro ao ler Certificado. ", byTblConsulta.Fields("Controle"), True, True, 0, False)
            Exit Sub
        End Try

        ' Attaches the certificate to the client, so the HTTPS call to the service presents it.
        o_NFeRecepcao.ClientCertificates.Add(X509Certificate)

        Try
            ' Everything from here on runs inside one Try. Any exception, including a table or
            ' column missing from the reply, skips the remaining steps and goes to the Catch at
            ' the end.
            xDocsErro = o_NFeRecepcao.nfeDistDFeInteresse(byXml)

            ds.Reset()
            ' ReadXml infers one table per repeating element. The reply therefore yields
            ' retDistDFeInt with the status fields and docZip with one row per compressed
            ' document, with NSU and schema among its columns.
            ds.ReadXml(XmlReader.Create(New StringReader(xDocsErro.OuterXml)))

            Try
                SalvaXml(byTblConsulta.Fields("Controle"), byTblConsulta.Fields("CNPJ").ToString, byTblConsulta.Fields("ultNSU"), fCommander.ValNull(byTblConsulta.Fields("chNFe"), ""), "Retorno.xml", xDocsErro.OuterXml)
            Catch ex As Exception

            End Try

            ' Status 138 is the only case in which docZip rows are processed; 137 and every other
            ' status are handled further down.
            If ds.Tables("retDistDFeInt").Rows(0)("cStat") = 138 Then
                ' Each docZip row is handled in turn, but only the file save is guarded. An
                ' exception while parsing or storing one document ends the loop for all rows after
                ' it.
                For i = 0 To ds.Tables("docZip").Rows.Count - 1
                    Dim strXmlRet As String
                    Dim strXmlResumo As String

                    Try
                        ' The compressed content is read by column position. Column 2 is tried
                        ' first, and column 1 only if unzipping column 2 throws; every schema
                        ' branch below repeats this fallback.
                        Try
                            strXmlRet = Unzip(ds.Tables("docZip").Rows(i)(2))
                        Catch ex As Exception
                            strXmlRet = Unzip(ds.Tables("docZip").Rows(i)(1))
                        End Try

                        ' The file name joins the NSU and the schema with its dots replaced. For
                        ' example, NSU 000000000001234 with resNFe_v1.01.xsd gives
                        ' "NSU000000000001234 resNFe_v1_01_xsd.xml".
                        SalvaXml(byTblConsulta.Fields("Controle"), byTblConsulta.Fields("CNPJ").ToString, byTblConsulta.Fields("ultNSU"), fCommander.ValNull(byTblConsulta.Fields("chNFe"), ""), "NSU" & ds.Tables("docZip").Rows(i)("NSU") & " " & Replace(ds.Tables("docZip").Rows(i)("schema"), ".", "_") & ".xml", strXmlRet)
                    Catch ex As Exception

                    End Try

                    ' Option Compare Text makes these schema comparisons ignore case. Summary
                    ' documents (resNFe) fill one ConsultaNFeRetorno row from the single row of
                    ' the resNFe table.
                    If ds.Tables("docZip").Rows(i)("schema") = "resNFe_v1.00.xsd" Or ds.Tables("docZip").Rows(i)("schema") = "resNFe_v1.01.xsd" Then
                        Try
                            strXmlResumo = Unzip(ds.Tables("docZip").Rows(i)(2))
                        Catch ex As Exception
                            strXmlResumo = Unzip(ds.Tables("docZip").Rows(i)(1))
                        End Try

                        dsB.Reset()
                        ' dsB is reset before each read, so tables from the previous document are
                        ' gone before the new one is loaded.
                        dsB.ReadXml(XmlReader.Create(New StringReader(strXmlResumo)))

                        tblRecordset.Clear()
                        tblRecordset.Add("ControleConsulta", byTblConsulta.Fields("Controle"), Recordset.TP.Numerico)
                        tblRecordset.Add("Filial", byTblConsulta.Fields("Filial"), Recordset.TP.Numerico)
                        tblRecordset.Add("NSU", ds.Tables("docZip").Rows(i)("NSU"), Recordset.TP.Numerico)
                        tblRecordset.Add("chNFe", dsB.Tables("resNFe").Rows(0)("chNFe"), Recordset.TP.Texto)
                        ' The issuer carries either a CNPJ or a CPF. Each one is added in its own
                        ' Try, so a missing column is skipped instead of failing the document.
                        Try
                            tblRecordset.Add("CNPJ", dsB.Tables("resNFe").Rows(0)("CNPJ"), Recordset.TP.Texto)
                        Catch ex As Exception

                        End Try
                        Try
                            tblRecordset.Add("CPF", dsB.Tables("resNFe").Rows(0)("CPF"), Recordset.TP.Texto)
                        Catch ex As Exception

                        End Try
                        tblRecordset.Add("xNome", dsB.Tables("resNFe").Rows(0)("xNome"), Recordset.TP.Texto)
                        tblRecordset.Add("IE", dsB.Tables("resNFe").Rows(0)("IE"), Recordset.TP.Texto)
                        ' The summary's dhEmi is stored in the dEmi column, typed as a date.
                        tblRecordset.Add("dEmi", dsB.Tables("resNFe").Rows(0)("dhEmi"), Recordset.TP.Data)
                        tblRecordset.Add("tpNF", dsB.Tables("resNFe").Rows(0)("tpNF"), Recordset.TP.Numerico)
                        ' vNF arrives with a decimal point and is stored with a comma, so 1500.75
                        ' becomes 1500,75.
                        tblRecordset.Add("vNF", Replace(dsB.Tables("resNFe").Rows(0)("vNF"), ".", ","), Recordset.TP.Numerico)
                        ' digVal is trimmed and then cut to at most 28 characters.
                        tblRecordset.Add("digVal", Left(Trim(dsB.Tables("resNFe").Rows(0)("digVal")), 28), Recordset.TP.Texto)
                        tblRecordset.Add("dhRecbto", dsB.Tables("resNFe").Rows(0)("dhRecbto"), Recordset.TP.Data)
                        tblRecordset.Add("cSitNFe", dsB.Tables("resNFe").Rows(0)("cSitNFe"), Recordset.TP.Numerico)
                        fCommander.AtribuirDataOperador(tblRecordset)

                        ' Upsert keyed on chNFe plus Filial. When no row exists, the builder is
                        ' inserted through the table-name overload of dbNFE.Execute; otherwise the
                        ' existing row is updated by its Controle. Quotes in the key are doubled
                        ' so the key stays inside the SQL string literal.
                        tblCST.Open("SELECT Controle FROM ConsultaNFeRetorno WHERE chNFe =  '" & Replace(dsB.Tables("resNFe").Rows(0)("chNFe").ToString, "'", "''") & "' AND Filial = " & byTblConsulta.Fields("Filial"), dbNFE, True, 0, 10, 0, "")
                        If tblCST.EOF Then
                            dbNFE.Execute("ConsultaNFeRetorno", tblRecordset, fCommander.IDTerminal, "", True)
                        Else
                            dbNFE.Execute("UPDATE ConsultaNFeRetorno " & tblRecordset.Update(False) & " WHERE Controle = " & tblCST.Fields("controle"))
                        End If

                    ElseIf ds.Tables("docZip").Rows(i)("schema") = "resEvento_v1.00.xsd" Or ds.Tables("docZip").Rows(i)("schema") = "resEvento_v1.01.xsd" Then
                        Dim strXmlEvento As String
                        Try
                            strXmlEvento = Unzip(ds.Tables("docZip").Rows(i)(2))
                        Catch ex As Exception
                            strXmlEvento = Unzip(ds.Tables("docZip").Rows(i)(1))
                        End Try

                        dsB.Reset()
                        dsB.ReadXml(XmlReader.Create(New StringReader(strXmlEvento)))

                    ElseIf ds.Tables("docZip").Rows(i)("schema") = "procNFe_v3.10.xsd" Or ds.Tables("docZip").Rows(i)("schema") = "procNFe_v4.00.xsd" Then
                        ' Full authorised documents (procNFe) are read from several tables of the
                        ' parsed NF-e: infNfe for the key, then emit, ide, ICMSTot, infProt and
                        ' dest.
                        Dim strXmlNFe As String

                        Try
                            strXmlNFe = Unzip(ds.Tables("docZip").Rows(i)(2))
                        Catch ex As Exception
                            strXmlNFe = Unzip(ds.Tables("docZip").Rows(i)(1))
                        End Try

                        dsB.Reset()
                        dsB.ReadXml(XmlReader.Create(New StringReader(strXmlNFe)))

                        tblRecordset.Clear()
                        tblRecordset.Add("ControleConsulta", byTblConsulta.Fields("Controle"), Recordset.TP.Numerico)
                        tblRecordset.Add("Filial", byTblConsulta.Fields("Filial"), Recordset.TP.Numerico)
                        Try
                            tblRecordset.Add("NSU", ds.Tables("docZip").Rows(i)("NSU"), Recordset.TP.Numerico)
                        Catch ex As Exception

                        End Try
                        ' Id holds a three-character prefix before the key, so Mid from position 4
                        ' leaves the key alone. The same expression feeds every lookup and file
                        ' name below.
                        tblRecordset.Add("chNFe", Mid(dsB.Tables("infNfe").Rows(0)("Id"), 4), Recordset.TP.Texto)
                        Try
                            tblRecordset.Add("CNPJ", dsB.Tables("emit").Rows(0)("CNPJ"), Recordset.TP.Texto)
                        Catch ex As Exception

                        End Try
                        Try
                            tblRecordset.Add("CPF", dsB.Tables("emit").Rows(0)("CPF"), Recordset.TP.Texto)
                        Catch ex As Exception

                        End Try
                        ' The issuer's xNome has no Try, so its absence raises into the outer
                        ' Catch. The same holds for the ide, ICMSTot and infProt values below.
                        tblRecordset.Add("xNome", dsB.Tables("emit").Rows(0)("xNome"), Recordset.TP.Texto)
                        Try
                            tblRecordset.Add("IE", dsB.Tables("emit").Rows(0)("IE"), Recordset.TP.Texto)
                        Catch ex As Exception

                        End Try
                        tblRecordset.Add("dEmi", dsB.Tables("ide").Rows(0)("dhEmi"), Recordset.TP.Data)
                        tblRecordset.Add("tpNF", dsB.Tables("ide").Rows(0)("tpNF"), Recordset.TP.Numerico)
                        tblRecordset.Add("vNF", Replace(dsB.Tables("ICMSTot").Rows(0)("vNF"), ".", ","), Recordset.TP.Numerico)
                        tblRecordset.Add("digVal", Left(Trim(dsB.Tables("infProt").Rows(0)("digVal")), 28), Recordset.TP.Texto)
                        tblRecordset.Add("dhRecbto", dsB.Tables("infProt").Rows(0)("dhRecbto"), Recordset.TP.Data)
                        ' The recipient's CNPJ and CPF are optional as well, but DestxNome is read
                        ' without a Try.
                        Try
                            tblRecordset.Add("DestCNPJ", dsB.Tables("dest").Rows(0)("CNPJ"), Recordset.TP.Texto)
                        Catch ex As Exception

                        End Try
                        Try
                            tblRecordset.Add("DestCPF", dsB.Tables("dest").Rows(0)("CPF"), Recordset.TP.Texto)
                        Catch ex As Exception

                        End Try
                        tblRecordset.Add("DestxNome", dsB.Tables("dest").Rows(0)("xNome"), Recordset.TP.Texto)
                        fCommander.AtribuirDataOperador(tblRecordset)

                        ' This is the same upsert as for summaries. A full document that arrives
                        ' after its summary updates the same row, overwriting the summary's values
                        ' with those of the full document.
                        tblCST.Open("select Controle from ConsultanfeRetorno where chNFe =  '" & Replace(Mid(dsB.Tables("infNfe").Rows(0)("Id"), 4), "'", "''") & "' AND Filial = " & byTblConsulta.Fields("Filial"), dbNFE, True, 0, 10, 0, "")
                        If tblCST.EOF Then
                            dbNFE.Execute("ConsultaNFeRetorno", tblRecordset, fCommander.IDTerminal, "", True)
                        Else
                            dbNFE.Execute("UPDATE ConsultaNFeRetorno " & tblRecordset.Update(False) & " WHERE Controle = " & tblCST.Fields("Controle"))
                        End If

                        ' A separate DownloadNFE record marks the XML as available: Status 1, the
                        ' 140 status text and the full XML.
                        tblRecordset.Clear()
                        tblRecordset.Add("cStat", 140, Recordset.TP.Numerico)
                        tblRecordset.Add("xMotivo", "Download disponibilizado", Recordset.TP.Texto)
                        tblRecordset.Add("MensagemDownload", "140 - Download disponibilizado", Recordset.TP.Texto)
                        tblRecordset.Add("Status", 1, Recordset.TP.Numerico)
                        tblRecordset.Add("xml", strXmlNFe, Recordset.TP.Texto)
                        fCommander.AtribuirDataOperador(tblRecordset)

                        ' This lookup is by Chave alone, whereas the ConsultaNFeRetorno lookups
                        ' also filter by Filial.
                        tblCST.Open("SELECT * FROM DownloadNFE WHERE Chave = '" & Replace(Mid(dsB.Tables("infNfe").Rows(0)("Id"), 4), "'", "''") & "'", dbNFE, True, 0, 10, 0, "")
                        If tblCST.EOF Then
                            ' Chave, Filial and UF are added only on insert. An update leaves the
                            ' existing row's key, branch and state untouched.
                            tblRecordset.Add("Chave", Mid(dsB.Tables("infNfe").Rows(0)("Id"), 4), Recordset.TP.Texto)
                            tblRecordset.Add("Filial", byTblConsulta.Fields("Filial"), Recordset.TP.Numerico)
                            tblRecordset.Add("UF", byTblConsulta.Fields("UF"), Recordset.TP.Texto)
                            dbNFE.Execute("INSERT INTO DownloadNFE " & tblRecordset.Insert(False))
                        Else
                            dbNFE.Execute("UPDATE DownloadNFE " & tblRecordset.Update(False) & " WHERE Chave = '" & Replace(Mid(dsB.Tables("infNfe").Rows(0)("Id"), 4), "'", "''") & "'")
                        End If

                        ' The XML is written to the folder only when all of these hold: the folder
                        ' exists, no MovimentoNFE row with Status -1 has this key, and a
                        ' ConsultaNFeRetorno row for the key has cSitConf 1 or 4. This method sets
                        ' cSitConf 1 and 4 for events 210200 and 210210.
                        If Directory.Exists(byCaminho) Then
                            byRow.Open("SELECT Controle FROM MovimentoNFE WHERE Status = - 1 AND Chave = '" & Replace(Mid(dsB.Tables("infNfe").Rows(0)("Id"), 4), "'", "''") & "'", dbNFE, True, 0, 10, 0, "")
                            If byRow.EOF Then
                                byRow.Open("SELECT Controle, cSitNFe FROM ConsultaNFERetorno WHERE cSitConf IN (1,4) AND chNFe = '" & Replace(Mid(dsB.Tables("infNfe").Rows(0)("Id"), 4), "'", "''") & "'", dbNFE, True, 0, 10, 0, "")
                                If Not byRow.EOF Then
                                    ' When cSitNFe is 2, the file is written only if the
                                    ' NFEManifestoPermitirDownloadNotasUsoDenegado setting is 1.
                                    If byRow.Fields("cSitNFe") = 2 Then
                                        If fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFEManifestoPermitirDownloadNotasUsoDenegado", dbNFE), "**") = 1 Then
                                            ' UTF-8 without a byte-order mark, and append is
                                            ' False, so an existing file of the same name is
                                            ' overwritten.
                                            Dim swXml As New StreamWriter(byCaminho & Mid(dsB.Tables("infNfe").Rows(0)("Id"), 4) & ".xml", False, New UTF8Encoding(False), 512)
                                            swXml.Write(strXmlNFe)
                                            swXml.Close()
                                        End If
                                    Else
                                        ' For any other cSitNFe, the file is written only when
                                        ' NFeIMportacao has no row for the key with Importada = 1.
                                        byRow.Open("SELECT Controle FROM NFeIMportacao WHERE Importada = 1 AND Chave = '" & Replace(Mid(dsB.Tables("infNfe").Rows(0)("Id"), 4), "'", "''") & "'", dbNFE, True, 0, 10, 0, "")
                                        If byRow.EOF Then
                                            Dim swXml As New StreamWriter(byCaminho & Mid(dsB.Tables("infNfe").Rows(0)("Id"), 4) & ".xml", False, New UTF8Encoding(False), 512)
                                            swXml.Write(strXmlNFe)
                                            swXml.Close()
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' When fBaixarNotaAutomaticamente is 1, the key and Filial are passed to
                        ' BaixarNotaAutomaticamente after the database and folder steps above.
                        If fBaixarNotaAutomaticamente = 1 Then
                            BaixarNotaAutomaticamente(Mid(dsB.Tables("infNfe").Rows(0)("Id"), 4), byTblConsulta.Fields("Filial"))
                        End If

                    ElseIf ds.Tables("docZip").Rows(i)("schema") = "procEventoNFe_v1.00.xsd" Or ds.Tables("docZip").Rows(i)("schema") = "procEventoNFe_v1.01.xsd" Then
                        Dim strXmlProcEvento As String
                        Try
                            strXmlProcEvento = Unzip(ds.Tables("docZip").Rows(i)(2))
                        Catch ex As Exception
                            strXmlProcEvento = Unzip(ds.Tables("docZip").Rows(i)(1))
                        End Try
                        Dim bGravar As Boolean = False

                        dsB.Reset()
                        dsB.ReadXml(XmlReader.Create(New StringReader(strXmlProcEvento)))

                        tblRecordset.Clear()
                        tblRecordset.Add("ControleConsulta", byTblConsulta.Fields("Controle"), Recordset.TP.Numerico)
                        tblRecordset.Add("Filial", byTblConsulta.Fields("Filial"), Recordset.TP.Numerico)
                        tblRecordset.Add("NSU", ds.Tables("docZip").Rows(i)("NSU"), Recordset.TP.Numerico)
                        tblRecordset.Add("chNFe", dsB.Tables("infEvento").Rows(0)("chNFe"), Recordset.TP.Texto)

                        ' 210200, 210210, 210220 and 210240 set cSitConf to 1, 4, 2 and 3. 110111
                        ' sets cSitNFe to 3 instead. 110110, 990900, 990910 and any code not
                        ' listed leave bGravar False, so nothing is written for them.
                        Select Case dsB.Tables("infEvento").Rows(0)("tpEvento")
                            Case "210200"
                                tblRecordset.Add("cSitConf", 1, Recordset.TP.Numerico)
                                bGravar = True
                            Case "210210"
                                tblRecordset.Add("cSitConf", 4, Recordset.TP.Numerico)
                                bGravar = True
                            Case "210220"
                                tblRecordset.Add("cSitConf", 2, Recordset.TP.Numerico)
                                bGravar = True
                            Case "210240"
                                tblRecordset.Add("cSitConf", 3, Recordset.TP.Numerico)
                                bGravar = True
                            Case "110110"
                                bGravar = False
                            Case "990900"
                                bGravar = False
                            Case "990910"
                                bGravar = False
                            Case "110111"
                                tblRecordset.Add("cSitNFe", 3, Recordset.TP.Numerico)
                                bGravar = True
                        End Select

                        If bGravar Then
                            fCommander.AtribuirDataOperador(tblRecordset)

                            ' Same chNFe plus Filial upsert as for summaries. An event that
                            ' arrives before its document therefore creates a row holding only the
                            ' event's status.
                            tblCST.Open("SELECT Controle FROM ConsultaNFeRetorno WHERE chNFe =  '" & Replace(dsB.Tables("infEvento").Rows(0)("chNFe").ToString, "'", "''") & "' AND Filial = " & byTblConsulta.Fields("Filial"), dbNFE, True, 0, 10, 0, "")
                            If tblCST.EOF Then
                                dbNFE.Execute("ConsultanfeRetorno", tblRecordset, fCommander.IDTerminal, "", True)
                            Else
                                dbNFE.Execute("UPDATE ConsultaNFeRetorno " & tblRecordset.Update(False) & " WHERE Controle = " & tblCST.Fields("controle"))
                            End If
                        End If
                    End If
                Next

                ' Paging and the ultNSU write-back apply only to NSU sweeps.
                If fCommander.ValNull(byTblConsulta.Fields("chNFe"), "") = "" Then
                    ' When the reply's ultNSU is below maxNSU, a new ConsultaNFE row with Status 0
                    ' is queued, starting from the returned ultNSU. For example, ultNSU 50 with
                    ' maxNSU 120 queues a row at 50, while 120 with 120 queues nothing.
                    If CDbl(ds.Tables("retDistDFeInt").Rows(0)("ultNSU")) < CDbl(ds.Tables("retDistDFeInt").Rows(0)("maxNSU")) Then
                        tblRecordset.Clear()
                        tblRecordset.Add("Filial", byTblConsulta.Fields("Filial"), Recordset.TP.Inteiro)
                        tblRecordset.Add("Status", 0, Recordset.TP.Inteiro)
                        tblRecordset.Add("versao", byTblConsulta.Fields("versao"), Recordset.TP.Texto)
                        tblRecordset.Add("tpAmb", byTblConsulta.Fields("tpAmb"), Recordset.TP.Inteiro)
                        tblRecordset.Add("xServ", byTblConsulta.Fields("xServ"), Recordset.TP.Texto)
                        tblRecordset.Add("CNPJ", byTblConsulta.Fields("CNPJ"), Recordset.TP.Texto)
                        tblRecordset.Add("indNFe", byTblConsulta.Fields("indNFe"), Recordset.TP.Inteiro)
                        tblRecordset.Add("indEmi", byTblConsulta.Fields("indEmi"), Recordset.TP.Inteiro)
                        tblRecordset.Add("ultNSU", ds.Tables("retDistDFeInt").Rows(0)("ultNSU"), Recordset.TP.Inteiro)
                        fCommander.AtribuirDataOperador(tblRecordset)
                        ' Inserted through the same table-name overload of Execute used for new
                        ' ConsultaNFeRetorno rows.
                        dbNFE.Execute("ConsultaNFE", tblRecordset, fCommander.IDTerminal, "", True)
                    End If

                    ' The current ConsultaNFE row records the reply's cStat and xMotivo, and its
                    ' ultNSU advances to the value the service returned.
                    tblRecordset.Clear()
                    tblRecordset.Add("cStat", ds.Tables("retDistDFeInt").Rows(0)("cStat"), Recordset.TP.Numerico)
                    tblRecordset.Add("xMotivo", ds.Tables("retDistDFeInt").Rows(0)("xMotivo"), Recordset.TP.Texto)
                    tblRecordset.Add("ultNSU", ds.Tables("retDistDFeInt").Rows(0)("ultNSU"), Recordset.TP.Numerico)
                    fCommander.AtribuirDataOperador(tblRecordset)
                    dbNFE.Execute("UPDATE ConsultaNFE " & tblRecordset.Update(False) & " WHERE Controle = " & byTblConsulta.Fields("Controle"))
                End If

                ' For status 138, the log call passes 3 as its fifth argument; the error paths and
                ' unexpected statuses pass 0.
                ImprimeNFEConsulta(ds.Tables("retDistDFeInt").Rows(0)("cStat") & " - " & ds.Tables("retDistDFeInt").Rows(0)("xMotivo"), byTblConsulta.Fields("Controle"), True, True, 3, False)

            ElseIf ds.Tables("retDistDFeInt").Rows(0)("cStat") = 137 Then
                Dim dblMaxNSU As Double = 0
                Dim dblUltNSU As Double = 0

                ' maxNSU and ultNSU are read only if their names appear in the raw reply text.
                ' Absent values stay 0, so a reply missing both queues nothing.
                If InStr(xDocsErro.OuterXml, "maxNSU") > 0 Then
                    dblMaxNSU = CDbl(ds.Tables("retDistDFeInt").Rows(0)("maxNSU"))
                End If
                If InStr(xDocsErro.OuterXml, "ultNSU") > 0 Then
                    dblUltNSU = CDbl(ds.Tables("retDistDFeInt").Rows(0)("ultNSU"))
                End If

                ' Same paging rule as for 138, but here the current ConsultaNFE row is not
                ' updated.
                If dblUltNSU < dblMaxNSU Then
                    tblRecordset.Clear()
                    tblRecordset.Add("Filial", byTblConsulta.Fields("Filial"), Recordset.TP.Inteiro)
                    tblRecordset.Add("Status", 0, Recordset.TP.Inteiro)
                    tblRecordset.Add("versao", byTblConsulta.Fields("versao"), Recordset.TP.Texto)
                    tblRecordset.Add("tpAmb", byTblConsulta.Fields("tpAmb"), Recordset.TP.Inteiro)
                    tblRecordset.Add("xServ", byTblConsulta.Fields("xServ"), Recordset.TP.Texto)
                    tblRecordset.Add("CNPJ", byTblConsulta.Fields("CNPJ"), Recordset.TP.Texto)
                    tblRecordset.Add("indNFe", byTblConsulta.Fields("indNFe"), Recordset.TP.Inteiro)
                    tblRecordset.Add("indEmi", byTblConsulta.Fields("indEmi"), Recordset.TP.Inteiro)
                    tblRecordset.Add("ultNSU", ds.Tables("retDistDFeInt").Rows(0)("ultNSU"), Recordset.TP.Inteiro)
                    fCommander.AtribuirDataOperador(tblRecordset)
                    dbNFE.Execute("ConsultaNFE", tblRecordset, fCommander.IDTerminal, "", True)

                    ImprimeNFEConsulta(ds.Tables("retDistDFeInt").Rows(0)("cStat") & " - " & ds.Tables("retDistDFeInt").Rows(0)("xMotivo"), byTblConsulta.Fields("Controle"), True, True, 3, False)
                Else
                    ImprimeNFEConsulta(ds.Tables("retDistDFeInt").Rows(0)("cStat") & " - " & ds.Tables("retDistDFeInt").Rows(0)("xMotivo"), byTblConsulta.Fields("Controle"), True, True, 3, False)

                    ' When a key query finds nothing, DownloadNFE gets Status 2 with a timestamped
                    ' message. A missing row is inserted, and an existing row is updated only if
                    ' its Status is not already 1.
                    If fCommander.ValNull(byTblConsulta.Fields("chNFe"), "") <> "" Then
                        tblRecordset.Clear()
                        ' GeneralDate puts the current local date and time on the first line and
                        ' "cStat - xMotivo" on the second.
                        tblRecordset.Add("MensagemDownload", FormatDateTime(Now, DateFormat.GeneralDate) & vbCrLf & ds.Tables("retDistDFeInt").Rows(0)("cStat") & " - " & ds.Tables("retDistDFeInt").Rows(0)("xMotivo"), Recordset.TP.Texto)
                        tblRecordset.Add("Status", 2, Recordset.TP.Numerico)
                        fCommander.AtribuirDataOperador(tblRecordset)

                        tblCST.Open("SELECT Status FROM DownloadNFE WHERE Chave = '" & Replace(byTblConsulta.Fields("chNFe").ToString, "'", "''") & "'", dbNFE, True, 0, 10, 0, "")
                        If tblCST.EOF Then
                            tblRecordset.Add("Chave", byTblConsulta.Fields("chNFe"), Recordset.TP.Texto)
                            tblRecordset.Add("Filial", byTblConsulta.Fields("Filial"), Recordset.TP.Numerico)
                            tblRecordset.Add("UF", byTblConsulta.Fields("UF"), Recordset.TP.Texto)
                            dbNFE.Execute("INSERT INTO DownloadNFE " & tblRecordset.Insert(False))
                        ElseIf tblCST.Fields("Status") <> 1 Then
                            dbNFE.Execute("UPDATE DownloadNFE " & tblRecordset.Update(False) & " WHERE Chave = '" & Replace(byTblConsulta.Fields("chNFe").ToString, "'", "''") & "'")
                        End If
                    End If
                End If
            Else
                ' Any other status records only cStat and xMotivo on the current row; its ultNSU
                ' is left unchanged.
                tblRecordset.Clear()
                tblRecordset.Add("cStat", ds.Tables("retDistDFeInt").Rows(0)("cStat"), Recordset.TP.Numerico)
                tblRecordset.Add("xMotivo", ds.Tables("retDistDFeInt").Rows(0)("xMotivo"), Recordset.TP.Texto)
                dbNFE.Execute("UPDATE ConsultaNFE " & tblRecordset.Update(False) & " WHERE Controle = " & byTblConsulta.Fields("Controle"))

                ImprimeNFEConsulta("Status consulta de documentos do destinatário:  " & ds.Tables("retDistDFeInt").Rows(0)("cStat") & " - " & ds.Tables("retDistDFeInt").Rows(0)("xMotivo"), byTblConsulta.Fields("Controle"), True, True, 0, False)
            End If

            ' Runs after every branch for key queries. A DownloadNFE row for the key still at
            ' Status 0 is set to 2 with a not-available message. The Status = 0 filter leaves rows
            ' already set to 1 by the procNFe path, or to 2 by the 137 path, unchanged.
            If fCommander.ValNull(byTblConsulta.Fields("chNFe"), "") <> "" Then
                tblRecordset.Clear()
                tblRecordset.Add("Status", 2, Recordset.TP.Numerico)
                tblRecordset.Add("MensagemDownload", "XML não disponivel na SEFAZ. Tente novamente mais tarde.", Recordset.TP.Texto)
                fCommander.AtribuirDataOperador(tblRecordset)
                dbNFE.Execute("UPDATE DownloadNFE " & tblRecordset.Update(False) & " WHERE Chave = '" & Replace(byTblConsulta.Fields("chNFe").ToString, "'", "''") & "' AND Status = 0")
            End If
        Catch ex As Exception
            ' Any failure after the certificate step is logged with the exception message. For key
            ' queries, a DownloadNFE row still at Status 0 is set to 2 with that same message,
            ' using the same Status = 0 filter as above.
            ImprimeNFEConsulta("Erro ao tentar receber retorno da consulta do destinatário. Erro: " & ex.Message, byTblConsulta.Fields("Controle"), True, True, 0, False)

            If fCommander.ValNull(byTblConsulta.Fields("chNFe"), "") <> "" Then
                tblRecordset.Clear()
                tblRecordset.Add("Status", 2, Recordset.TP.Numerico)
                tblRecordset.Add("MensagemDownload", "Erro ao tentar receber retorno da consulta do destinatário. Erro: " & ex.Message, Recordset.TP.Texto)
                fCommander.AtribuirDataOperador(tblRecordset)
                dbNFE.Execute("UPDATE DownloadNFE " & tblRecordset.Update(False) & " WHERE Chave = '" & Replace(byTblConsulta.Fields("chNFe").ToString, "'", "''") & "' AND Status = 0")
            End If
        End Try

    End Sub

End Class
