' Builds, signs and sends a manifestation event for an NF-e access key to the event reception web
' service, then stores the outcome. TransmitirEvento4 reads the branch's environment, document
' number, NF-e version and certificate from the Filial table. It has BuscarURL4 resolve the
' service URL, builds the evento XML by string concatenation, signs it with
' geraAssinaturaDigitalXMLID and wraps it in an envEvento batch. The response is loaded into a
' DataSet: an accepted event updates ManifestoNFE, a 650 status updates ConsultanfeRetorno, and
' byMensagemEvento returns a "status - reason" text to the caller.
Option Compare Text
Imports System.Security
Imports System.Web.Services
Imports System.Xml
Imports System.Xml.Serialization
Imports CentralDranolix.Net
Imports System.Data.Odbc
Imports System.Text.RegularExpressions

Imports System.Security.Cryptography.X509Certificates

Imports System.Security.Cryptography.Xml

Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports zxing

Partial Public Class NFE

    ''' <summary>
    ''' Returns True when the caller already holds a 135/136 status or the service accepts the
    ''' event, and False otherwise. The two Exit Function paths also return False, since the result
    ''' keeps its default, and they leave the reason in byMensagemEvento.
    ''' </summary>
    Public Function TransmitirEvento4(ByVal byChave As String, ByVal byFilial As Long, ByVal byUF As String, ByVal byEvento As String, ByVal byDataEvento As String, ByVal byDescricaoEvento As String, ByRef byMensagemEvento As String, ByVal byHorarioVerao As Long, ByVal bycStat As Long, ByVal byJustificativa As String, ByVal bySequencial As Long, Optional byNacional As Boolean = False) As Boolean
        Dim byAmbiente As Long
        Dim bnRetornoNFE As XmlElement
        Dim byDataSetRetorno As New DataSet
        Dim bxNFe As New XmlDocument
        ' cOrgao always takes the national code here, whatever byUF is; with byNacional False byUF
        ' selects the service URL, with True (LerDownload) the national one is used.
        Dim byCodigoUFNacional As Long = BuscarcUF("NACIONAL")
        Dim rsDadosFilial As New Recordset
        Dim rsWork As New Recordset
        Dim byCertificado As New System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim bySXML As String
        Dim byID As String
        Dim byLoteAssinado As New XmlDocument
        Dim byIDLote As Long
        Dim bySVersao As String = "1.00"
        ' nSeqEvento can only be 1 or 2: a bySequencial of 0 gives "1", and any other value,
        ' including 5, gives "2".
        Dim bnsequenciaevento As String = If(bySequencial = 0, "1", "2")
        ' Only the first six characters become tpEvento. The ManifestoNFE update later converts
        ' the whole byEvento with CLng, so the full string must be numeric.
        Dim byCodEv As String = Mid(byEvento, 1, 6)
        ' Escaping lets the description be concatenated into the XML text below without breaking
        ' the markup when it contains &, < or quotes.
        Dim byDescEvento As String = SecurityElement.Escape(byDescricaoEvento)
        Dim byDataEv = byDataEvento
        Dim bycnpj As String = ""
        Dim bySVersaoNFE As String = ""
        Dim byHorarioVeraoSinal As String = ""

        ' A status of 135 or 136 passed in returns True at once, with no database read, signing or
        ' network call.
        Select Case bycStat
            Case (135), (136)
                Return True
            Case Else
        End Select

        ' This suffix is appended to dhEvento as the UTC offset: a value of 1 gives -02:00, and
        ' any other value gives -03:00.
        If byHorarioVerao = 1 Then
            byHorarioVeraoSinal = "-02:00"
        Else
            byHorarioVeraoSinal = "-03:00"
        End If


        Dim rnLote As XmlElement
        Dim rnIdLote As XmlElement
        Dim rfLoteEnvio As XmlDocumentFragment

        rnLote = bxNFe.CreateElement("envEvento", xmlNameSpace)
        rnIdLote = bxNFe.CreateElement("idLote", xmlNameSpace)

        rfLoteEnvio = bxNFe.CreateDocumentFragment

        Try

            ' byFilial is a Long, so the concatenated filter is always a plain number.
            rsDadosFilial.Open("Select * from crp0001.dbo.Filial where codigo = " & byFilial, dbNFE, True, 0, 10, 0, "")

            ' When no branch row exists, the environment, document and version keep their initial
            ' values of 0 and empty strings.
            If rsDadosFilial.EOF = False Then
                byAmbiente = rsDadosFilial.Fields("Ambientenfe")
                ' Removes everything except letters and digits, so "12.345.678/0001-95" becomes
                ' "12345678000195".
                bycnpj = Regex.Replace(rsDadosFilial.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "")
                bySVersaoNFE = rsDadosFilial.Fields("VersaoNFE")
            End If

            Try

                byCertificado = ObterCertificado(rsDadosFilial.Fields("CertificadoBase64"), rsDadosFilial.Fields("Certificado"), rsDadosFilial.Fields("CertificadoSenha"), rsDadosFilial.Fields("CertificadoA3"), rsDadosFilial.Fields("CertificadoA3Senha"))

                ' An expired certificate stops the method before any XML is built or sent.
                If byCertificado.NotAfter < Now Then
                    byMensagemEvento = "CERTIFICADO VENCEU EM [" + byCertificado.NotAfter.ToString + "]."
                    Return False
                End If

            Catch Ex As Exception
                byMensagemEvento = "Erro ao ler Certificado." + Ex.Message
                Exit Function
            End Try


            Try

                ' Mid(byChave, 21, 2) takes characters 21 and 22 of the 44-digit access key, which
                ' hold the document model in the standard key layout. A failure here aborts before
                ' the certificate is attached or any call is made.
                BuscarURL4(byUF, "RecepcaoEvento", bySVersaoNFE, Mid(byChave, 21, 2), byAmbiente, byNacional, 1)

            Catch ex As Exception
                byMensagemEvento = "Erro carregando URL UF: " & byUF & " - " & ex.Message
                Exit Function
            End Try

            ' Every batch sent by this method uses the same idLote of 5000.
            byIDLote = 5000

            ' The Id is the six-character type code, then the 44-character key, then the sequence
            ' padded to two digits. For example, "210210" & key & "01" gives 52 characters, and
            ' the template prefixes them with "ID".
            byID = byCodEv & byChave & Format(CLng(bnsequenciaevento), "00")

            byJustificativa = SecurityElement.Escape(byJustificativa)

            ' There are four templates: xJust is present only for a non-empty justification, and a
            ' TipoDocumento of 2 puts the cleaned document into a CPF tag instead of CNPJ.
            If byJustificativa <> "" Then
                If rsDadosFilial.Fields("TipoDocumento") = 2 Then
                    ' CDate has to parse byDataEvento; its result is written to seconds precision
                    ' with a literal "T", followed by the offset chosen above.
                    bySXML = "<evento versao=""" & bySVersao & """ xmlns=""http://www.portalfiscal.inf.br/nfe""><infEvento Id=""ID" & byID & """><cOrgao>" & byCodigoUFNacional & "</cOrgao><tpAmb>" & byAmbiente & "</tpAmb><CPF>" & bycnpj & "</CPF><chNFe>" & byChave & "</chNFe><dhEvento>" & Format(CDate(byDataEv), "yyyy-MM-ddTHH:mm:ss") & byHorarioVeraoSinal & "</dhEvento><tpEvento>" & byCodEv & "</tpEvento><nSeqEvento>" & bnsequenciaevento & "</nSeqEvento><verEvento>" & bySVersao & "</verEvento><detEvento versao=""" & bySVersao & """><descEvento>" & byDescEvento & "</descEvento><xJust>" & byJustificativa & "</xJust></detEvento></infEvento></evento>"
                Else
                    bySXML = "<evento versao=""" & bySVersao & """ xmlns=""http://www.portalfiscal.inf.br/nfe""><infEvento Id=""ID" & byID & """><cOrgao>" & byCodigoUFNacional & "</cOrgao><tpAmb>" & byAmbiente & "</tpAmb><CNPJ>" & bycnpj & "</CNPJ><chNFe>" & byChave & "</chNFe><dhEvento>" & Format(CDate(byDataEv), "yyyy-MM-ddTHH:mm:ss") & byHorarioVeraoSinal & "</dhEvento><tpEvento>" & byCodEv & "</tpEvento><nSeqEvento>" & bnsequenciaevento & "</nSeqEvento><verEvento>" & bySVersao & "</verEvento><detEvento versao=""" & bySVersao & """><descEvento>" & byDescEvento & "</descEvento><xJust>" & byJustificativa & "</xJust></detEvento></infEvento></evento>"
                End If
            Else
                If rsDadosFilial.Fields("TipoDocumento") = 2 Then
                    bySXML = "<evento versao=""" & bySVersao & """ xmlns=""http://www.portalfiscal.inf.br/nfe""><infEvento Id=""ID" & byID & """><cOrgao>" & byCodigoUFNacional & "</cOrgao><tpAmb>" & byAmbiente & "</tpAmb><CPF>" & bycnpj & "</CPF><chNFe>" & byChave & "</chNFe><dhEvento>" & Format(CDate(byDataEv), "yyyy-MM-ddTHH:mm:ss") & byHorarioVeraoSinal & "</dhEvento><tpEvento>" & byCodEv & "</tpEvento><nSeqEvento>" & bnsequenciaevento & "</nSeqEvento><verEvento>" & bySVersao & "</verEvento><detEvento versao=""" & bySVersao & """><descEvento>" & byDescEvento & "</descEvento></detEvento></infEvento></evento>"
                Else
                    bySXML = "<evento versao=""" & bySVersao & """ xmlns=""http://www.portalfiscal.inf.br/nfe""><infEvento Id=""ID" & byID & """><cOrgao>" & byCodigoUFNacional & "</cOrgao><tpAmb>" & byAmbiente & "</tpAmb><CNPJ>" & bycnpj & "</CNPJ><chNFe>" & byChave & "</chNFe><dhEvento>" & Format(CDate(byDataEv), "yyyy-MM-ddTHH:mm:ss") & byHorarioVeraoSinal & "</dhEvento><tpEvento>" & byCodEv & "</tpEvento><nSeqEvento>" & bnsequenciaevento & "</nSeqEvento><verEvento>" & bySVersao & "</verEvento><detEvento versao=""" & bySVersao & """><descEvento>" & byDescEvento & "</descEvento></detEvento></infEvento></evento>"
                End If
            End If

            ' The event is parsed on its own so the signature can reference the infEvento Id
            ' before the event is embedded in the batch.
            byLoteAssinado.LoadXml(bySXML)

            ' The signature must be added before OuterXml is copied into the batch below, because
            ' the batch receives a text copy and later changes to byLoteAssinado do not reach it.
            geraAssinaturaDigitalXMLID(rsDadosFilial, byLoteAssinado, byID)

            bxNFe.AppendChild(bxNFe.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8"""))

            rnLote.SetAttribute("versao", bySVersao)
            bxNFe.AppendChild(rnLote)

            rnIdLote.InnerText = byIDLote
            rnLote.AppendChild(rnIdLote)

            ' Setting InnerXml re-parses the signed event inside bxNFe. This puts the nodes into
            ' the batch document without changing the signed text.
            rfLoteEnvio = bxNFe.CreateDocumentFragment
            rfLoteEnvio.InnerXml = byLoteAssinado.OuterXml
            rnLote.AppendChild(rfLoteEnvio)


            o_NFeRecepcao.ClientCertificates.Add(byCertificado)
            bnRetornoNFE = o_NFeRecepcao.nfeRecepcaoEventoNF(bxNFe)

            ' ReadXml infers one table per repeating element, which gives the retEnvEvento and
            ' infEvento tables that the code reads below.
            byDataSetRetorno.ReadXml(XmlReader.Create(New StringReader(bnRetornoNFE.OuterXml)))

            ' When the batch-level cStat is 128, the code reads each event's own result from
            ' infEvento. Any other value is reported as a batch-level rejection.
            If byDataSetRetorno.Tables("retEnvEvento").Rows(0).Item("cStat") = 128 Then
                ' Both branches return inside the loop, so only the first infEvento row is ever
                ' examined.
                For byI As Long = 0 To byDataSetRetorno.Tables("infEvento").Rows.Count - 1
                    If (byDataSetRetorno.Tables("infEvento").Rows(byI).Item("cStat") = 135) Or (byDataSetRetorno.Tables("infEvento").Rows(byI).Item("cStat") = 136) Then
                        rsWork.Clear()
                        rsWork.Add("xml", bnRetornoNFE.OuterXml, Recordset.TP.Texto)
                        rsWork.Add("cstat", byDataSetRetorno.Tables("infEvento").Rows(byI).Item("cStat"), Recordset.TP.Numero)
                        rsWork.Add("xMotivo", byDataSetRetorno.Tables("infEvento").Rows(byI).Item("xMotivo"), Recordset.TP.Texto)
                        rsWork.Add("nProt", byDataSetRetorno.Tables("infEvento").Rows(byI).Item("nProt"), Recordset.TP.Numero)
                        rsWork.Add("dhRegEvento", byDataSetRetorno.Tables("infEvento").Rows(byI).Item("dhRegEvento"), Recordset.TP.Data)
                        ' The row is matched by key, by the numeric value of the full byEvento and
                        ' by the caller's bySequencial. Single quotes in the key are doubled for
                        ' the SQL literal.
                        dbNFE.Execute("UPDATE ManifestoNFE  " & rsWork.Update(False) & " where chave = '" & Replace(byChave, "'", "''") & "' and tpevento = " & CLng(byEvento) & " and Sequencial = " & bySequencial)

                        byMensagemEvento = byDataSetRetorno.Tables("infEvento").Rows(byI).Item("cStat") & " - " & byDataSetRetorno.Tables("infEvento").Rows(byI).Item("xMotivo")
                        Return True
                    Else
                        ' When the event's status is 650, only cSitConf on ConsultanfeRetorno is
                        ' set to 3 for this key, and the method still returns False.
                        If byDataSetRetorno.Tables("infEvento").Rows(byI).Item("cStat") = "650" Then

                            rsWork.Clear()
                            rsWork.Add("cSitConf", 3, Recordset.TP.Numero)
                            dbNFE.Execute("UPDATE ConsultanfeRetorno " & rsWork.Update(False) & " where chNFe = '" & Replace(byChave, "'", "''") & "'")

                        End If

                        byMensagemEvento = byDataSetRetorno.Tables("infEvento").Rows(byI).Item("cStat") & " - " & byDataSetRetorno.Tables("infEvento").Rows(byI).Item("xMotivo")

                        Return False
                    End If
                Next
            Else
                byMensagemEvento = byDataSetRetorno.Tables("retEnvEvento").Rows(0).Item("cStat") & " - " & byDataSetRetorno.Tables("retEnvEvento").Rows(0).Item("xMotivo")
                Return False
            End If

        Catch ex As Exception
            ' Err.Description holds the message of the exception caught here, so failures in
            ' parsing, signing, the web call or the updates all end up in this text.
            byMensagemEvento = "Erro ao trasnmitir Evento de Manifestação do Destinatário: " + Err.Description
            Return False
        End Try
    End Function

End Class
