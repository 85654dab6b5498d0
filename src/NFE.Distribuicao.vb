' Builds an nfeProc distribution document for one NF-e or NFC-e row by wrapping the stored NFe XML
' together with its matching authorization protocol. It then saves the result to disk and to the
' database, and generates the DANFE PDF. The protocol is searched first in the retconsrecinfe
' response and then in retconssitnfe. Whichever response text was read last stays in strStatus and
' is passed on to the NF-e PDF generator. Option Compare Text makes the cStat, chNFe-to-Chave and
' ModeloNFE comparisons case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Linq
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Linq
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports CentralDranolix.Net
Imports Newtonsoft.Json

Partial Public Class NFE

    ''' <summary>
    ''' byCaminho is joined directly to Chave to form the output name, so it must already end with a
    ''' path separator. bySomentePDF only skips writing the .xml file; the database update and the
    ''' PDF still run.
    ''' </summary>
    Public Sub SalvarXMLDistribuicao(ByVal byTblNFe As Recordset, ByVal byCaminho As String, Optional ByVal bySomentePDF As Boolean = False)
        Dim xmlDoc As New XmlDocument
        Dim xml As Xml.XmlElement
        ' Root element in the class namespace; its versao attribute is copied from the row's
        ' Versao field.
        xml = xmlDoc.CreateElement("nfeProc", xmlNameSpace)
        Dim xmlNFe As XmlDocumentFragment = xmlDoc.CreateDocumentFragment
        Dim xmlProt As New XmlDocument
        Dim Node As XmlElement = Nothing
        Dim x As Int64
        'xml
        Dim strXML As String
        Dim strNome As String
        Dim tbl As New Recordset
        Dim strSql As String
        Dim strStatus As String
        Dim blnOK As Boolean = False
        strXML = byTblNFe.Fields("xml")
        strNome = byCaminho & byTblNFe.Fields("Chave")
        xmlDoc.AppendChild(xmlDoc.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'"))
        xml.SetAttribute("versao", byTblNFe.Fields("Versao"))
        xmlDoc.AppendChild(xml)
        xmlNFe = xmlDoc.CreateDocumentFragment
        ' Setting InnerXml on the fragment parses the stored NFe text into xmlDoc. Malformed XML
        ' throws here, before anything is written.
        xmlNFe.InnerXml = strXML
        xml.AppendChild(xmlNFe)
        'protNFe
        blnOK = False

        'Protocolo de autorização
        strStatus = fCommander.ValNull(byTblNFe.Fields("retconsrecinfe"), "")
        ' A blank response skips the search and leaves blnOK False, so the retconssitnfe fallback
        ' below is tried.
        If Trim(strStatus) <> "" Then
            xmlProt.LoadXml(strStatus)
            For x = 0 To xmlProt.GetElementsByTagName("protNFe").Count - 1
                Node = xmlProt.GetElementsByTagName("protNFe").Item(x)
                ' A protocol qualifies when cStat is 100 or 150 and chNFe equals the row's Chave.
                ' The first qualifying protNFe is kept in Node.
                If (Node.GetElementsByTagName("cStat").Item(0).InnerText = "100" Or Node.GetElementsByTagName("cStat").Item(0).InnerText = "150") And Node.GetElementsByTagName("chNFe").Item(0).InnerText = byTblNFe.Fields("Chave") Then
                    blnOK = True
                    Exit For
                End If
            Next
        End If
        'Buscar informações da situação pois metodo consrecinfe não da suporte para eventos
        If blnOK = False Then
            ' This reassigns strStatus even if the value is blank, so the PDF step later receives
            ' this text rather than retconsrecinfe.
            strStatus = fCommander.ValNull(byTblNFe.Fields("retconssitnfe"), "")
            If Trim(strStatus) <> "" Then
                xmlProt.LoadXml(strStatus)
                For x = 0 To xmlProt.GetElementsByTagName("protNFe").Count - 1
                    Node = xmlProt.GetElementsByTagName("protNFe").Item(x)
                    If (Node.GetElementsByTagName("cStat").Item(0).InnerText = "100" Or Node.GetElementsByTagName("cStat").Item(0).InnerText = "150") And Node.GetElementsByTagName("chNFe").Item(0).InnerText = byTblNFe.Fields("Chave") Then
                        blnOK = True
                        Exit For
                    End If
                Next
            End If
        End If

        If blnOK = True Then
            xmlNFe = xmlDoc.CreateDocumentFragment
            ' Node belongs to xmlProt, a different document, so its OuterXml is reparsed into a
            ' fragment owned by xmlDoc. Appended after the NFe, it becomes the second child of
            ' nfeProc.
            xmlNFe.InnerXml = Node.OuterXml
            xml.AppendChild(xmlNFe)
        ElseIf byTblNFe.Fields("Status") <> 6 Then
            Dim strMsg As String = "Protocolo de autorização não encontrado no XML."
            Imprime(strMsg, byTblNFe.Fields("controle"), 0, True, True, False, 5)
            Exit Sub
        End If

        If bySomentePDF = False Then
            'salva pasta XML
            Dim sw = New StreamWriter($"{strNome}.xml", False, New UTF8Encoding(False), 512)
            sw.Write(xmlDoc.OuterXml)
            sw.Close()
        End If

        'Salvar XML
        tbl.Add("", Nothing, Recordset.TP.Nenhum)
        tbl.Add("XMLDistribuicao", xmlDoc.OuterXml, Recordset.TP.Texto)
        fCommander.AtribuirDataOperador(tbl)
        ' Stores the full nfeProc text on the NFE row identified by Controle, even when only the
        ' PDF was requested.
        dbNFE.Execute("update " & fBaseNFE & ".NFE " & tbl.Update(False) & " where controle = " & byTblNFe.Fields("Controle"))
        'PDF DANFE
        If byTblNFe.Fields("ModeloNFE") = "65" Then 'NFCe
            'gerar pdf
            Dim rpt = New rptNFCe2(fCommander, dbNFE, fBaseCupom, "", byTblNFe.Fields("controle"))
            Try
                rpt.GerarPDF($"{strNome}.pdf", byTblNFe.Fields("controle"))
                'grava na base de dados
                fCommander.SalvaDOCEPDF(byTblNFe.Fields("Controle"), "NFC-e", $"{strNome}.pdf", dbNFE, fCommander)

                'grava DANFENumero na base de dados
                tbl.Add("", Nothing, Recordset.TP.Nenhum)
                ' DANFE is set to 3 when the PDF was generated and registered; the catch block
                ' below sets it to 2 instead.
                tbl.Add("DANFE", 3, Recordset.TP.Numero)
                fCommander.AtribuirDataOperador(tbl)
                dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tbl.Update(False) & " where controle = " & byTblNFe.Fields("Controle"))
            Catch ex As Exception
                tbl.Add("", Nothing, Recordset.TP.Nenhum)
                tbl.Add("DANFE", 2, Recordset.TP.Numero)
                fCommander.AtribuirDataOperador(tbl)
                dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tbl.Update(False) & " where controle = " & byTblNFe.Fields("Controle"))
                strSql = "Não foi possível gerar DANFE referente chave [" & byTblNFe.Fields("Chave") & "]. Erro: " & ex.Message
                Imprime(strSql, byTblNFe.Fields("Controle"), 0, False, True, False, 0)
            End Try
            ' Errors while disposing are swallowed, so they cannot change the recorded DANFE
            ' status.
            Try
                If rpt IsNot Nothing Then rpt.Dispose()
            Catch ex As Exception
            End Try
        Else
            Dim rpt = New PDFNFe(fCommander, dbNFE)
            Dim rptEtiquetaNFe As New PDFNFeEtiqueta(fCommander, dbNFE)
            Try
                ' The logo file is chosen per branch from FilialNFe, for example logotipo1.jpg for
                ' branch 1.
                rpt.Processar($"{strNome}.pdf", $"{fCommander.Caminho}\nfe", byTblNFe.Fields("xml"), strStatus, fCommander.Caminho & "\NFE\logotipo" & byTblNFe.Fields("FilialNFe") & ".jpg", byTblNFe.Fields("FilialNFe"), byTblNFe.Fields("StatusCancelar"), False)
                strSql = "Chave [" & byTblNFe.Fields("Chave") & "] depois de processar!."
                Imprime(strSql, byTblNFe.Fields("Controle"), 0, False, True, False, 0)
                Try
                    ' A failure while producing the label is ignored and does not set DANFE to 2.
                    rptEtiquetaNFe.Processar($"{strNome}.pdf", $"{fCommander.Caminho}\nfe", byTblNFe.Fields("xml"), strStatus, fCommander.Caminho & "\NFE\logotipo" & byTblNFe.Fields("FilialNFe") & ".jpg", byTblNFe.Fields("FilialNFe"), byTblNFe.Fields("StatusCancelar"), False)

                Catch ex As Exception
                End Try
                'Salva na base de dados
                fCommander.SalvaDOCEPDF(byTblNFe.Fields("Controle"), "NF-e", $"{strNome}.pdf", dbNFE, fCommander)

                'Salva CCe (Carta de Correção Eletrônica)
                SalvarPDFCCe(byTblNFe.Fields("Chave"))

                'grava DANFENumero na base de dados
                tbl.Add("", Nothing, Recordset.TP.Nenhum)
                tbl.Add("DANFE", 3, Recordset.TP.Numero)
                fCommander.AtribuirDataOperador(tbl)
                dbNFE.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & tbl.Update(False) & " WHERE Controle = " & byTblNFe.Fields("Controle"))
                If fCommander.ValNull(byTblNFe.Fields("StatusCancelar"), "0") <> "0" Then
                Else
                End If
            Catch ex As Exception
                ' This catch also runs if saving the PDF or the correction letter fails, so DANFE
                ' 2 can follow an already written file.
                tbl.Add("", Nothing, Recordset.TP.Nenhum)
                tbl.Add("DANFE", 2, Recordset.TP.Numero)
                fCommander.AtribuirDataOperador(tbl)
                dbNFE.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & tbl.Update(False) & " WHERE Controle = " & byTblNFe.Fields("Controle"))
                strSql = "Não foi possível gerar DANFE referente chave [" & byTblNFe.Fields("Chave") & "]. Erro: " & ex.Message
                Imprime(strSql, byTblNFe.Fields("Controle"), 0, False, True, True, 0)
            End Try
            Try
                If rpt IsNot Nothing Then rpt.Dispose()
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
