' Requests that the tax authority void a single NF-e or NFC-e number, then records the reply. An
' inutNFe XML is built with a CPF or CNPJ according to the branch's document type, and its Id is
' derived from state code, year, document, model, series and the note number used as both start
' and end of the range. The steps run in a fixed order: sign, look up the endpoint, load and
' date-check the certificate, then call the service. A failure before the call is logged through
' Imprime and ends the method. Status 102 updates movimentonfe and saves the request and reply to
' disk, while 563 and other statuses are only logged, with different flags.
Option Compare Text

Imports System
Imports CentralDranolix.Net
Imports Newtonsoft.Json
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Xml

Partial Public Class NFE
#Region "Class_Initialize_Terminate"
#End Region

    Sub NfeInutilizacao4(bytblFilial As Recordset, bytblNFE As Recordset)

        Dim certificado As System.Security.Cryptography.X509Certificates.X509Certificate2 = New System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim elemRetorno As XmlElement
        Dim ds As DataSet = New DataSet
        Dim doc As XmlDocument = New XmlDocument
        Dim ls_IDNota As String
        Dim blnCancelado As Recordset = New Recordset
        Dim tblPesquisa As Recordset = New Recordset
        Dim ls_msg As String
        Dim ln_AnoAtual As Long = Format(Today, "yyyy")

        ' Punctuation ".", "/" and "-" is stripped from the document, which is then left-padded
        ' with zeros to 14 digits, so an 11-digit CPF gains three leading zeros. For series 1 and
        ' note 123 the tail is "001" followed by "000000123" twice, because the range starts and
        ' ends on the same number.
        ls_IDNota = Format(bytblFilial("cUF"), "00") &
                    Format(Today, "yy") &
                    bytblFilial("documento").ToString().Replace(".", "").Replace("/", "").Replace("-", "").Trim().PadLeft(14, "0"c) &
                    bytblNFE("ModeloNFe") &
                    Format(CDbl(bytblNFE("SerieNFE")), "000") &
                    Format(bytblNFE("NotaNFE"), "000000000") &
                    Format(bytblNFE("NotaNFE"), "000000000")

        ' A TipoDocumento of 2 puts the document in a CPF element; any other value uses the padded
        ' CNPJ form. The Id is built the same way in both cases.
        If bytblFilial("TipoDocumento") = 2 Then

            ' The serie element takes the plain number via CLng (series "001" becomes 1), while
            ' the Id keeps the three-digit form. The justification text is XML-escaped so
            ' characters such as & or < cannot break the document.
            doc.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?>" &
                        "<inutNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & bytblNFE("Versao") & """>" &
                        "<infInut Id=""ID" & ls_IDNota & """>" &
                        "<tpAmb>" & bytblNFE("Ambiente") & "</tpAmb>" &
                        "<xServ>INUTILIZAR</xServ>" &
                        "<cUF>" & bytblFilial("cUF") & "</cUF>" &
                        "<ano>" & Format(Today, "yy") & "</ano>" &
                        "<CPF>" & fCommander.SoNumeros(bytblFilial("documento"), "") & "</CPF>" &
                        "<mod>" & bytblNFE("ModeloNFe") & "</mod>" &
                        "<serie>" & CLng(bytblNFE("SerieNFE")) & "</serie>" &
                        "<nNFIni>" & bytblNFE("NotaNFE") & "</nNFIni>" &
                        "<nNFFin>" & bytblNFE("NotaNFE") & "</nNFFin>" &
                        "<xJust>" & System.Security.SecurityElement.Escape(bytblNFE("MotivoCancelar") & "") & "</xJust>" &
                        "</infInut>" &
                        "</inutNFe>")

        Else

            doc.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?>" &
                        "<inutNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & bytblNFE("Versao") & """>" &
                        "<infInut Id=""ID" & ls_IDNota & """>" &
                        "<tpAmb>" & bytblNFE("Ambiente") & "</tpAmb>" &
                        "<xServ>INUTILIZAR</xServ>" &
                        "<cUF>" & bytblFilial("cUF") & "</cUF>" &
                        "<ano>" & Format(Today, "yy") & "</ano>" &
                        "<CNPJ>" & bytblFilial("documento").ToString().Replace(".", "").Replace("/", "").Replace("-", "").Trim().PadLeft(14, "0"c) & "</CNPJ>" &
                        "<mod>" & bytblNFE("ModeloNFe") & "</mod>" &
                        "<serie>" & CLng(bytblNFE("SerieNFE")) & "</serie>" &
                        "<nNFIni>" & bytblNFE("NotaNFE") & "</nNFIni>" &
                        "<nNFFin>" & bytblNFE("NotaNFE") & "</nNFFin>" &
                        "<xJust>" & System.Security.SecurityElement.Escape(bytblNFE("MotivoCancelar") & "") & "</xJust>" &
                        "</infInut>" &
                        "</inutNFe>")

        End If

        Try
            ' Signing runs before any network work and uses ls_IDNota to reference the infInut Id.
            ' If it fails, nothing is sent.
            geraAssinaturaDigitalXMLID(bytblFilial, doc, ls_IDNota)
        Catch ex As Exception
            Imprime("Erro ao carregar certificado da Filial [" & bytblFilial("Codigo") & "]: " & ex.Message, bytblNFE("Controle"), 0, True, True, True, 0)
            Exit Sub
        End Try

        Try
            BuscarURL4(bytblFilial("UF"), "NfeInutilizacao", bytblNFE("Versao"), bytblNFE("ModeloNFe"), bytblNFE("Ambiente"), False, 1)
        Catch ex As Exception
            Imprime("Erro carregando URL UF: " & bytblFilial("UF") & ". Rotina: NfeInutilizacao4. Erro: " & ex.Message, bytblNFE("Controle"), 0, True, True, True, 0)
            Exit Sub
        End Try

        Try
            certificado = ObterCertificado(bytblFilial("CertificadoBase64"), bytblFilial("Certificado"), bytblFilial("CertificadoSenha"), bytblFilial("CertificadoA3"), bytblFilial("CertificadoA3Senha"))
            ' An expired certificate stops the method here, so no request is sent with it.
            If certificado.NotAfter < Now Then
                Imprime("CERTIFICADO VENCEU EM [" & certificado.NotAfter.ToString & "].", bytblNFE("controle"), 0, True, True, True, 0)
                Exit Sub
            End If
        Catch ex As Exception
            Imprime("Erro ao ler Certificado. Inutilização nota: [" & bytblNFE("NotaNFE") & "]", bytblNFE("controle"), 0, True, True, True, 0)
            Exit Sub
        End Try

        ' The certificate is attached to the client that performs the service call below.
        o_NFeRecepcao.ClientCertificates.Add(certificado)

        Try

            ' Option Compare Text makes this comparison case-insensitive, so "mg" also matches.
            If bytblFilial("UF") = "MG" Then

                Dim obj_Inutilizacao As Object

                ' For MG the document is wrapped in a message object chosen by model: model 55
                ' uses one type and any other model uses the second. The object is late-bound, so
                ' Any is resolved at run time.
                If bytblNFE("ModeloNFe") = 55 Then
                    obj_Inutilizacao = New MGNFeInutilizacao4.nfeDadosMsg
                Else
                    obj_Inutilizacao = New MGNFCeInutilizacao4.nfeDadosMsg
                End If

                ' The XML declaration is stripped and the text reloaded, so that only the inutNFe
                ' element is placed in the message's Any array. The reply is then taken from the
                ' first element of the returned Any.
                doc.LoadXml(doc.OuterXml.Replace("<?xml version=""1.0"" encoding=""UTF-8""?>", ""))
                obj_Inutilizacao.Any = New XmlNode() {doc}

                elemRetorno = o_NFeRecepcao.nfeInutilizacaoNF(obj_Inutilizacao).Any(0)

            Else

                elemRetorno = o_NFeRecepcao.nfeInutilizacaoNF(doc)

            End If

            ' The reply is parsed into a DataSet, and only the first row of its infInut table is
            ' read. A reply without that table raises an exception, which the Catch below logs.
            ds.ReadXml(XmlReader.Create(New StringReader(elemRetorno.OuterXml)))

            ' Status 102 is the only branch that writes to the database and saves XML files.
            If ds.Tables("infInut").Rows(0)("cStat") = 102 Then

                ls_msg = "Nota: [" & bytblNFE("Notanfe") & "]. " & ds.Tables("infInut").Rows(0)("cStat") & " - " & ds.Tables("infInut").Rows(0)("xMotivo")
                Imprime(ls_msg, bytblNFE("Controle"), 0, False, True, False, 0)

                blnCancelado.Add("", , 0)
                blnCancelado.Add("Status", 7)
                blnCancelado.Add("StatusCancelar", 7)
                blnCancelado.Add("ProtocoloInutilizar", ds.Tables("infInut").Rows(0)("nProt"))
                blnCancelado.Add("DataReciboInutilizar", ds.Tables("infInut").Rows(0)("dhRecbto"), Recordset.TP.Data_Hora_Servidor_BD)
                blnCancelado.Add("MensagemErro", ds.Tables("infInut").Rows(0)("cStat") & " - " & ds.Tables("infInut").Rows(0)("xMotivo"), Recordset.TP.Texto)

                fCommander.AtribuirDataOperador(blnCancelado)

                ' Only the movimentonfe row with this note's Controle is updated. It gets status
                ' 7, the protocol, the receipt time and the status text.
                dbNFE.Execute("Update " & fBaseCupom & ".movimentonfe " & blnCancelado.Update(False) & " WHERE Controle = " & bytblNFE("controle"))

                Dim ls_Repositorio As String = ""

                ' Non-alphanumeric characters are removed from the document, so "12.345/6" becomes
                ' "123456". A folder named from DataNFE in yyyy-MM form follows, then NF-e for
                ' model 55 or NFC-e for any other model.
                ls_Repositorio = fRepositorio + System.Text.RegularExpressions.Regex.Replace(bytblFilial("Documento").ToString(), "[^a-zA-Z0-9]", "") + "\" + Format(bytblNFE("DataNFE"), "yyyy-MM")

                If bytblNFE("ModeloNFe") = 55 Then
                    ls_Repositorio += "\NF-e\"
                Else
                    ls_Repositorio += "\NFC-e\"
                End If

                ' A failure to create the folder is ignored, and the save below is still
                ' attempted.
                Try
                    If Not Directory.Exists(ls_Repositorio) Then
                        Directory.CreateDirectory(ls_Repositorio)
                    End If
                Catch ex As Exception

                End Try

                ' For series 1, note 123 and protocol P, the file is named "1-123_P-Inut.xml".
                SalvarXMLDistribuicaoInutilizacao(doc.OuterXml, elemRetorno.OuterXml, ls_Repositorio & bytblNFE("SerieNFE") & "-" & bytblNFE("NotaNFE") & "_" & ds.Tables("infInut").Rows(0)("nProt") & "-Inut.xml", bytblNFE("Versao"), bytblNFE("controle"))

                If bytblNFE("ModeloNFe") <> 55 Then
                    CancelarNFCe(bytblNFE("controle"), 7)
                End If


            ElseIf ds.Tables("infInut").Rows(0)("cStat") = 563 Then

                ' Status 563 is logged with a final argument of 7, and NFC-e notes are cancelled.
                ' Nothing is written to movimentonfe and no XML is saved.
                ls_msg = "Nota: [" & bytblNFE("Notanfe") & "]. " & ds.Tables("infInut").Rows(0)("cStat") & " - " & ds.Tables("infInut").Rows(0)("xMotivo")
                Imprime(ls_msg, bytblNFE("Controle"), 0, True, True, True, 7)
                If bytblNFE("ModeloNFe") <> 55 Then
                    CancelarNFCe(bytblNFE("controle"), 7)
                End If

            Else
                ' This checks whether a Movimento row exists for this Controle; only the status
                ' 241 test below uses the result.
                tblPesquisa.Open("SELECT Controle FROM " & fBaseCupom & ".Movimento WHERE Controle = " & bytblNFE("Controle"),
                                 dbNFE, True, 0, 10, 0, "")
                ' Status 241 on a model 65 note that has a Movimento row is logged with a final
                ' argument of 5. Every other status uses 0.
                If ds.Tables("infInut").Rows(0)("cStat") = 241 And bytblNFE("ModeloNFE") = 65 And Not tblPesquisa.EOF Then
                    ls_msg = "Nota: [" & bytblNFE("Notanfe") & "]. " & ds.Tables("infInut").Rows(0)("cStat") & " - " & ds.Tables("infInut").Rows(0)("xMotivo")
                    Imprime(ls_msg, bytblNFE("Controle"), 0, True, True, False, 5)
                Else
                    ls_msg = "Nota: [" & bytblNFE("Notanfe") & "]. " & ds.Tables("infInut").Rows(0)("cStat") & " - " & ds.Tables("infInut").Rows(0)("xMotivo")
                    Imprime(ls_msg, bytblNFE("Controle"), 0, True, True, True, 0)
                End If
            End If

        Catch ex As Exception
            ' Any exception raised by the call or the reply parsing ends up here and is logged
            ' with the note number.
            Imprime("Erro ao tentar receber retorno do envio de inutilização 4.00. Nota: [" & bytblNFE("Notanfe") & "]. Erro: " & ex.Message, bytblNFE("Controle"), 0, True, True, True, 0)
        End Try

    End Sub

End Class
