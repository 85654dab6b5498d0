Imports System.IO
Imports System.Xml
Imports CentralDranolix.Net
Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' The DANFE-COM (auxiliary document of the NFCom) of one MovimentoNFE row, as NFCom.SalvarXMLDistribuicao
''' hands it over: issuer, note and access key, recipient and subscriber, the service items, the totals and
''' the additional information, read from the signed NFCom in the row's "xml"; a cancelled note gets a
''' watermark. Built like PDFNFSeNacional, with the helpers of PDFNComFuncoes.
''' </summary>
Public Class PDFNFCom

    ''' <summary>
    ''' This holds the stream of the ".tmp" body file and is closed on both success and failure.
    ''' </summary>
    Private fs As FileStream
    ''' <summary>
    ''' This instance is replaced in Processar. Starting with one means the Catch can call IsOpen
    ''' even when the failure comes before the replacement.
    ''' </summary>
    Dim fPDF As New iTextSharp.text.Document
    Dim fPDFWriter As PdfWriter

    ''' <summary>
    ''' 5 mm is about 14.17 points per side. On the 595-point A4 width this leaves about 566.6
    ''' points, so a quarter column is about 141.7 and a half is about 283.3.
    ''' </summary>
    Dim fMargemEsquerdaDireita As Single = Utilities.MillimetersToPoints(5)
    Dim fTotalPaginaMenosMargens As Single = PageSize.A4.Width - (fMargemEsquerdaDireita * 2)
    ''' <summary>
    ''' The header uses one half and two quarters, which add up to the full usable width.
    ''' </summary>
    Dim fUmaColuna As Single = fTotalPaginaMenosMargens / 4
    Dim fDuasColunas As Single = fTotalPaginaMenosMargens / 2

    Private fCommander As Commander
    Private fdbNFCom As Connection
    Private ftblNFe As Recordset
    Private fCaminhoArquivo As String

    ''' <summary>
    ''' Style 1 is bold in FontFactory.GetFont.
    ''' </summary>
    Private fFontArial6 As Font = FontFactory.GetFont("Arial", 6)
    Private fFontArial6Bold As Font = FontFactory.GetFont("Arial", 6, 1)
    Private fFontArial7 As Font = FontFactory.GetFont("Arial", 7)
    Private fFontArial7Bold As Font = FontFactory.GetFont("Arial", 7, 1)
    Private fFontArial8RedBold As Font = FontFactory.GetFont("Arial", 8, 1, BaseColor.RED)
    Private fFontArial10Bold As Font = FontFactory.GetFont("Arial", 10, 1)

    ''' <summary>
    ''' ReadXml infers one DataTable per element group, named after the element and linked to its
    ''' parent by a DataRelation. Linha and Filha depend on these names and relations.
    ''' </summary>
    Private fDS As New DataSet

    ''' <summary>Only stores the arguments; nothing is read or written until Processar runs.</summary>
    Public Sub New(byCommander As Commander, byDb As Connection, bytblNFe As Recordset, byArquivo As String)
        fCommander = byCommander
        fdbNFCom = byDb
        ftblNFe = bytblNFe
        fCaminhoArquivo = byArquivo
    End Sub

    ''' <summary>
    ''' Writes the PDF to the file given. If a step throws, it returns "Erro PDFNFCom: " with the
    ''' step that was running and the exception message, which the caller looks for.
    ''' </summary>
    Public Function Processar() As String
        ' This holds the name of the step in progress. It is emptied at the end, so an empty
        ' return means the PDF was written.
        Dim lsErro = ""
        Try
            lsErro = "Lendo xml"
            ' Reset drops the tables from any earlier call, so Processar can run again on the same
            ' instance.
            fDS.Reset()
            fDS.ReadXml(XmlReader.Create(New StringReader(ftblNFe.Fields("xml"))))

            lsErro = "Montando cabeçalho"
            ' Header and footer are built first because their heights set the page margins.
            Dim lTabelaCabecalho As PdfPTable = Cabecalho()
            lsErro = "Montando rodape"
            Dim lTabelaRodape As PdfPTable = Rodape()
            lsErro = "Montando Dados NFCom"
            ' The body tables are also built before any file is created, so bad XML fails with its
            ' step name and leaves no file behind.
            Dim lTabelaNota As PdfPTable = DadosNota()
            lsErro = "Montando Dados Destinatário"
            Dim lTabelaDestinatario As PdfPTable = DadosDestinatario()
            lsErro = "Montando Dados Itens"
            Dim lTabelaItens As PdfPTable = DadosItens()
            lsErro = "Montando Dados Totais"
            Dim lTabelaTotais As PdfPTable = DadosTotais()
            lsErro = "Montando Dados Informações Complementares"
            Dim lTabelaInformacoes As PdfPTable = DadosInformacoesComplementares()

            lsErro = "Definido configurações da página"
            ' This closes a stream left from an earlier call before the ".tmp" file is recreated.
            If fs IsNot Nothing Then fs.Close()
            ' The body goes to a ".tmp" file; the stamper writes the final file from it.
            fs = New FileStream(fCaminhoArquivo & ".tmp", FileMode.Create)
            ' The top margin is the header's height plus 15 points and the bottom margin is the
            ' footer's height plus 5, which keeps the body clear of both.
            fPDF = New Document(PageSize.A4, fMargemEsquerdaDireita, fMargemEsquerdaDireita, lTabelaCabecalho.TotalHeight + 15, lTabelaRodape.TotalHeight + 5)
            fPDFWriter = PdfWriter.GetInstance(fPDF, fs)
            ' The header and footer tables go only to the page event, which is why they are not
            ' added to the body below.
            fPDFWriter.PageEvent = New PDFNComFuncoes.HeaderFooter(lTabelaCabecalho, lTabelaRodape)

            lsErro = "Atribuindo dados NFCom"
            ' The body tables are added in page order: note, recipient, items, totals, then
            ' additional information.
            fPDF.Open()
            fPDF.Add(lTabelaNota)
            fPDF.Add(lTabelaDestinatario)
            fPDF.Add(lTabelaItens)
            fPDF.Add(lTabelaTotais)
            fPDF.Add(lTabelaInformacoes)
            fPDF.Close()
            fs.Close()

            lsErro = "Escrevendo arquivo Fisico"
            ' The finished body is reopened from the ".tmp" file so that the stamper can write the
            ' final file.
            Dim lReader As New PdfReader(fCaminhoArquivo & ".tmp")
            ' FileMode.Create replaces an existing PDF of the same name, and FileShare.None locks
            ' it while it is written.
            Using lFsFinal = New FileStream(fCaminhoArquivo, FileMode.Create, FileAccess.Write, FileShare.None)
                Using lStamper As New PdfStamper(lReader, lFsFinal)
                    ' StatusCancelar 3 (event registered) and 4 (sale cancelled) mark the note as cancelled.
                    Dim lStatusCancelar = fCommander.ValNull(ftblNFe.Fields("StatusCancelar"), "**")
                    If lStatusCancelar = 3 Or lStatusCancelar = 4 Then
                        lsErro = "Aplicando Marca D'Agua"
                        ' The NFS-e's watermark; with no return data it draws "CANCELADA" for these statuses.
                        Call New PDFNFSeNacional(fCommander, fdbNFCom, "", "", lStatusCancelar).AplicarMarcaDAgua(lStamper, lStatusCancelar)
                    End If
                End Using
            End Using
            lReader.Close()
            ' The ".tmp" file is removed only on the success path.
            If File.Exists(fCaminhoArquivo & ".tmp") Then File.Delete(fCaminhoArquivo & ".tmp")
            lsErro = ""
        Catch ex As Exception
            ' For example: "Erro PDFNFCom: Montando rodape - " followed by the exception message.
            lsErro = "Erro PDFNFCom: " & lsErro & " - " & ex.Message
            If fPDF.IsOpen Then fPDF.Close()
            If fs IsNot Nothing Then fs.Close()
        End Try
        Return lsErro
    End Function

    ''' <summary>Issuer, the document's title (and the homologation notice) and the QR code.</summary>
    Private Function Cabecalho() As PdfPTable
        Dim lTabela As PdfPTable = Nothing
        Dim lCelula As PdfPCell = Nothing
        ' Any of these groups may be Nothing, and Campo then returns "" for its fields.
        Dim lEmit = Linha("emit"), lEnder = Linha("enderEmit"), lIde = Linha("ide")

        PDFNComFuncoes.MontaTabela(lTabela, fTotalPaginaMenosMargens, {fDuasColunas, fUmaColuna, fUmaColuna}, 0)

        PDFNComFuncoes.CriarCelulaLimpa(lCelula, Rectangle.BOX, 4, 5, 2, 4)
        lCelula.AddElement(New Paragraph(Campo(lEmit, "xNome"), fFontArial10Bold))
        ' When xCpl is empty the line still carries its spaces, for example "Rua A, 100  -
        ' Centro".
        lCelula.AddElement(New Paragraph(Campo(lEnder, "xLgr") & ", " & Campo(lEnder, "nro") & " " & Campo(lEnder, "xCpl") & " - " & Campo(lEnder, "xBairro"), fFontArial7))
        lCelula.AddElement(New Paragraph(Campo(lEnder, "xMun") & " - " & Campo(lEnder, "UF") & "  CEP: " & Campo(lEnder, "CEP") & "  Fone: " & Campo(lEnder, "fone"), fFontArial7))
        lCelula.AddElement(New Paragraph("CNPJ/CPF: " & Documento(lEmit) & "   IE: " & Campo(lEmit, "IE"), fFontArial7))
        lTabela.AddCell(lCelula)

        PDFNComFuncoes.CriarCelulaLimpa(lCelula, Rectangle.BOX, 4, 2, 2, 4, Element.ALIGN_MIDDLE, Element.ALIGN_CENTER)
        Dim lTitulo As New Paragraph(New Chunk("DANFE-COM", fFontArial10Bold)) With {.Alignment = Element.ALIGN_CENTER}
        lCelula.AddElement(lTitulo)
        lCelula.AddElement(New Paragraph("Documento Auxiliar da Nota Fiscal Fatura de Serviços de Comunicação Eletrônica", fFontArial6) With {.Alignment = Element.ALIGN_CENTER})
        ' tpAmb 2 adds the red homologation notice under the title.
        If Campo(lIde, "tpAmb") = "2" Then
            lCelula.AddElement(New Paragraph("EMITIDA EM AMBIENTE DE HOMOLOGAÇÃO - SEM VALOR FISCAL", fFontArial8RedBold) With {.Alignment = Element.ALIGN_CENTER})
        End If
        lTabela.AddCell(lCelula)

        PDFNComFuncoes.CriarCelulaLimpa(lCelula, Rectangle.BOX, 2, 2, 2, 2, Element.ALIGN_MIDDLE, Element.ALIGN_CENTER)
        ' The QR text is taken from the signed XML first and from the row's QRCodeLink as a
        ' fallback. When both are empty the cell is still added but left empty, so the row keeps
        ' three cells.
        Dim lQRCode = Campo(Linha("infNFComSupl"), "qrCodNFCom")
        If lQRCode = "" Then lQRCode = fCommander.ValNull(ftblNFe.Fields("QRCodeLink"), "")
        If lQRCode <> "" Then
            ' The QR code is encoded at 270 by 270 pixels and then scaled down to 80 by 80 points
            ' in the cell.
            Dim lEncoder As New MessagingToolkit.Barcode.BarcodeEncoder With {.Width = 270, .Height = 270, .QuietZone = 1, .CharacterSet = "UTF-8"}
            Using lQR As Drawing.Image = lEncoder.Encode(MessagingToolkit.Barcode.BarcodeFormat.QRCode, lQRCode), lPng As New MemoryStream
                ' The bitmap is passed through PNG bytes because Image.GetInstance is given a byte
                ' array here.
                lQR.Save(lPng, Drawing.Imaging.ImageFormat.Png)
                Dim lImagem = Image.GetInstance(lPng.ToArray())
                lImagem.ScaleAbsolute(80, 80)
                lImagem.Alignment = Element.ALIGN_CENTER
                lCelula.AddElement(lImagem)
            End Using
        End If
        lTabela.AddCell(lCelula)
        Return lTabela
    End Function

    ''' <summary>Number, series, issue date, access key and the authorisation protocol.</summary>
    Private Function DadosNota() As PdfPTable
        Dim lTabela As PdfPTable = Nothing
        Dim lIde = Linha("ide")
        Dim lEmissao = Campo(lIde, "dhEmi")
        ' These are relative widths, so the access key gets 4 of the 10 parts of the row.
        PDFNComFuncoes.MontaTabela(lTabela, fTotalPaginaMenosMargens, {1, 1, 2, 4, 2}, 0)
        Rotulos(lTabela, "NÚMERO", "SÉRIE", "DATA DE EMISSÃO", "CHAVE DE ACESSO", "PROTOCOLO DE AUTORIZAÇÃO")
        ' The first 19 characters drop any time-zone offset, and "T" becomes a space. If the
        ' result is not a date, the raw dhEmi is shown instead. The protocol comes from the row,
        ' not from the XML.
        Valores(lTabela, Campo(lIde, "nNF"), Campo(lIde, "serie"),
                If(IsDate(Left(lEmissao, 19).Replace("T", " ")), Format(CDate(Left(lEmissao, 19).Replace("T", " ")), "dd/MM/yyyy HH:mm:ss"), lEmissao),
                ChaveFormatada(), fCommander.ValNull(ftblNFe.Fields("Protocolo"), "").ToString())
        Return lTabela
    End Function

    ''' <summary>Recipient with address, then the subscriber and the contract.</summary>
    Private Function DadosDestinatario() As PdfPTable
        Dim lTabela As PdfPTable = Nothing
        Dim lDest = Linha("dest"), lEnder = Linha("enderDest"), lAssinante = Linha("assinante")
        PDFNComFuncoes.MontaTabela(lTabela, fTotalPaginaMenosMargens, {4, 2, 2}, 0)
        Secao(lTabela, "DESTINATÁRIO / TOMADOR DO SERVIÇO", 3)
        Rotulos(lTabela, "NOME / RAZÃO SOCIAL", "CNPJ / CPF", "INSCRIÇÃO ESTADUAL")
        Valores(lTabela, Campo(lDest, "xNome"), Documento(lDest), Campo(lDest, "IE"))
        Rotulos(lTabela, "ENDEREÇO", "MUNICÍPIO / UF", "CEP")
        Valores(lTabela, Campo(lEnder, "xLgr") & ", " & Campo(lEnder, "nro") & " " & Campo(lEnder, "xCpl") & " - " & Campo(lEnder, "xBairro"),
                Campo(lEnder, "xMun") & " / " & Campo(lEnder, "UF"), Campo(lEnder, "CEP"))
        Rotulos(lTabela, "CÓDIGO DO ASSINANTE / CONTRATO", "TERMINAL PRINCIPAL", "PERÍODO DO CONTRATO")
        Valores(lTabela, Campo(lAssinante, "iCodAssinante") & " / " & Campo(lAssinante, "nContrato"), Campo(lAssinante, "NroTermPrinc"),
                Campo(lAssinante, "dContratoIni") & If(Campo(lAssinante, "dContratoFim") <> "", " a " & Campo(lAssinante, "dContratoFim"), ""))
        Return lTabela
    End Function

    ''' <summary>One line per service item (det): product, class, CFOP, unit, quantity, values and ICMS.</summary>
    Private Function DadosItens() As PdfPTable
        Dim lTabela As PdfPTable = Nothing
        ' There are eleven relative widths, which must match the eleven titles and the eleven
        ' values added for each item.
        PDFNComFuncoes.MontaTabela(lTabela, fTotalPaginaMenosMargens, {1.3F, 4.5F, 1.2F, 0.8F, 0.7F, 1, 1.2F, 1.2F, 1.2F, 0.8F, 1.1F}, 0)
        ' The item list may split across pages. HeaderRows 2 repeats the section title and the
        ' column titles at the top of each page.
        lTabela.KeepTogether = False
        lTabela.HeaderRows = 2
        Secao(lTabela, "ITENS DA FATURA", 11)
        For Each lTitulo In {"CÓDIGO", "DESCRIÇÃO DO SERVIÇO", "CLASSIF.", "CFOP", "UN.", "QUANT.", "VALOR UNIT.", "VALOR TOTAL", "BC ICMS", "ALÍQ.", "VALOR ICMS"}
            lTabela.AddCell(PDFNComFuncoes.AdicionarPhrase(New Phrase(lTitulo, fFontArial6Bold), Element.ALIGN_CENTER, 0, 0, Rectangle.BOX, Element.ALIGN_MIDDLE, New BaseColor(230, 230, 230)))
        Next
        ' A note without det rows prints only the two header rows.
        If fDS.Tables.Contains("det") Then
            For Each lDet As DataRow In fDS.Tables("det").Rows
                Dim lProd = Filha(lDet, "prod")
                ' The ICMS group is the imposto child whose name starts with ICMS (ICMS00, ICMS20, ICMSSN…).
                Dim lImposto = Filha(lDet, "imposto")
                Dim lICMS As DataRow = Nothing
                If lImposto IsNot Nothing Then
                    For Each lRelacao As DataRelation In lImposto.Table.ChildRelations
                        ' ICMSUFDest is skipped, and the first other ICMS group that has a row is
                        ' used; without one, lICMS stays Nothing and the three ICMS cells stay
                        ' empty.
                        If lRelacao.ChildTable.TableName.StartsWith("ICMS") AndAlso lRelacao.ChildTable.TableName <> "ICMSUFDest" AndAlso lImposto.GetChildRows(lRelacao).Length > 0 Then
                            lICMS = lImposto.GetChildRows(lRelacao)(0)
                            Exit For
                        End If
                    Next
                End If
                ' Val reads the point decimal whatever the culture, so "1.5000" becomes 1.5, and
                ' Format then shows it with the current culture's separators.
                Dim lQuantidade = Val(Campo(lProd, "qFaturada"))
                Dim lValores = {Campo(lProd, "cProd"), Campo(lProd, "xProd"), Campo(lProd, "cClass"), Campo(lProd, "CFOP"), Unidade(Campo(lProd, "uMed")),
                                Format(lQuantidade, "#,##0.####"), Valor(lProd, "vItem"), Valor(lProd, "vProd"), Valor(lICMS, "vBC"), Valor(lICMS, "pICMS"), Valor(lICMS, "vICMS")}
                For i = 0 To lValores.Length - 1
                    ' Column 1 (the description) is left-aligned, columns 0 and 2 to 4 are
                    ' centred, and the amounts from column 5 on are right-aligned.
                    lTabela.AddCell(PDFNComFuncoes.AdicionarPhrase(New Phrase(lValores(i), fFontArial6), If(i = 1, Element.ALIGN_LEFT, If(i < 5, Element.ALIGN_CENTER, Element.ALIGN_RIGHT)), 0, 0, Rectangle.BOX))
                Next
            Next
        End If
        Return lTabela
    End Function

    ''' <summary>The total group: services, ICMS, PIS/COFINS, FUST/FUNTTEL, discounts, other charges and the note's value.</summary>
    Private Function DadosTotais() As PdfPTable
        Dim lTabela As PdfPTable = Nothing
        ' ICMSTot is its own inferred table, so the ICMS totals come from it while the other
        ' totals come from total.
        Dim lTotal = Linha("total"), lICMSTot = Linha("ICMSTot")
        PDFNComFuncoes.MontaTabela(lTabela, fTotalPaginaMenosMargens, {1, 1, 1, 1, 1}, 0)
        Secao(lTabela, "TOTAIS", 5)
        Rotulos(lTabela, "VALOR DOS SERVIÇOS", "BASE DE CÁLCULO ICMS", "VALOR DO ICMS", "VALOR DO PIS", "VALOR DA COFINS")
        Valores(lTabela, Valor(lTotal, "vProd"), Valor(lICMSTot, "vBC"), Valor(lICMSTot, "vICMS"), Valor(lTotal, "vPIS"), Valor(lTotal, "vCOFINS"))
        Rotulos(lTabela, "VALOR DO FUST", "VALOR DO FUNTTEL", "DESCONTOS", "OUTRAS DESPESAS", "VALOR TOTAL DA NOTA")
        Valores(lTabela, Valor(lTotal, "vFUST"), Valor(lTotal, "vFUNTTEL"), Valor(lTotal, "vDesc"), Valor(lTotal, "vOutro"), Valor(lTotal, "vNF"))
        Return lTabela
    End Function

    Private Function DadosInformacoesComplementares() As PdfPTable
        Dim lTabela As PdfPTable = Nothing
        Dim lInfAdic = Linha("infAdic")
        PDFNComFuncoes.MontaTabela(lTabela, fTotalPaginaMenosMargens, {1}, 0)
        Secao(lTabela, "INFORMAÇÕES COMPLEMENTARES", 1)
        ' infCpl and infAdFisco are joined with a space and trimmed; when both are missing the
        ' cell shows "-".
        Valores(lTabela, Trim(Campo(lInfAdic, "infCpl") & " " & Campo(lInfAdic, "infAdFisco")))
        Return lTabela
    End Function

    Private Function Rodape() As PdfPTable
        Dim lTabela As PdfPTable = Nothing
        PDFNComFuncoes.MontaTabela(lTabela, fTotalPaginaMenosMargens, {1}, 0)
        ' The footer's height sets the bottom margin in Processar.
        lTabela.AddCell(PDFNComFuncoes.AdicionarPhrase(New Phrase("Consulte pela chave de acesso em https://dfe-portal.svrs.rs.gov.br/NFCom/Consulta - Chave: " & ChaveFormatada(), fFontArial6), Element.ALIGN_CENTER, 12, 0, Rectangle.TOP_BORDER))
        Return lTabela
    End Function

    ' A title row across byColunas columns.
    Private Sub Secao(byTabela As PdfPTable, byTitulo As String, byColunas As Integer)
        byTabela.AddCell(PDFNComFuncoes.AdicionarPhrase(New Phrase(byTitulo, fFontArial7Bold), Element.ALIGN_LEFT, 12, byColunas, 0, Element.ALIGN_BOTTOM))
    End Sub

    ''' <summary>
    ''' A label row has open bottoms and the value row below it has open tops, so each label and
    ''' value form one box. Both calls must pass as many texts as the table has columns.
    ''' </summary>
    Private Sub Rotulos(byTabela As PdfPTable, ParamArray byTextos As String())
        For Each lTexto In byTextos
            byTabela.AddCell(PDFNComFuncoes.AdicionarPhrase(New Phrase(lTexto, fFontArial6Bold), Element.ALIGN_LEFT, 0, 0, Rectangle.LEFT_BORDER Or Rectangle.TOP_BORDER Or Rectangle.RIGHT_BORDER))
        Next
    End Sub

    Private Sub Valores(byTabela As PdfPTable, ParamArray byTextos As String())
        For Each lTexto In byTextos
            ' An empty text is printed as "-" so that no cell is blank.
            byTabela.AddCell(PDFNComFuncoes.AdicionarPhrase(New Phrase(If(lTexto = "", "-", lTexto), fFontArial7), Element.ALIGN_LEFT, 12, 0, Rectangle.LEFT_BORDER Or Rectangle.BOTTOM_BORDER Or Rectangle.RIGHT_BORDER))
        Next
    End Sub

    ' The first row of a table of the note, or Nothing when the note has no such group.
    Private Function Linha(byTabela As String) As DataRow
        ' Callers may pass the Nothing on, because Campo and Filha both accept it.
        If Not fDS.Tables.Contains(byTabela) OrElse fDS.Tables(byTabela).Rows.Count = 0 Then Return Nothing
        Return fDS.Tables(byTabela).Rows(0)
    End Function

    ' The first child row of byPai in the table byTabela.
    Private Function Filha(byPai As DataRow, byTabela As String) As DataRow
        If byPai Is Nothing Then Return Nothing
        ' This searches only the relations of the parent's own table and returns the first child
        ' row found.
        For Each lRelacao As DataRelation In byPai.Table.ChildRelations
            If lRelacao.ChildTable.TableName = byTabela AndAlso byPai.GetChildRows(lRelacao).Length > 0 Then Return byPai.GetChildRows(lRelacao)(0)
        Next
        Return Nothing
    End Function

    Private Function Campo(byLinha As DataRow, byColuna As String) As String
        ' A missing row or column gives "" instead of throwing, and ValNull turns a null value
        ' into "".
        If byLinha Is Nothing OrElse Not byLinha.Table.Columns.Contains(byColuna) Then Return ""
        Return fCommander.ValNull(byLinha(byColuna), "").ToString()
    End Function

    ' The XML writes values with a point; the document shows them the Brazilian way.
    Private Function Valor(byLinha As DataRow, byColuna As String) As String
        Dim lTexto = Campo(byLinha, byColuna)
        ' For example, "1234.50" becomes 1234.5, which a pt-BR culture formats as "1.234,50". An
        ' absent value stays "" so that Valores prints "-".
        Return If(lTexto = "", "", Format(Val(lTexto), "#,##0.00"))
    End Function

    Private Function Documento(byLinha As DataRow) As String
        Dim lDoc = Campo(byLinha, "CNPJ")
        ' For example, 14 digits "12345678000199" becomes "12.345.678/0001-99". A CPF is tried
        ' only when CNPJ is empty, and "12345678901" becomes "123.456.789-01". A document of any
        ' other length is returned unformatted, and idOutros is used only when both are empty.
        If lDoc.Length = 14 Then Return lDoc.Substring(0, 2) & "." & lDoc.Substring(2, 3) & "." & lDoc.Substring(5, 3) & "/" & lDoc.Substring(8, 4) & "-" & lDoc.Substring(12)
        If lDoc = "" Then lDoc = Campo(byLinha, "CPF")
        If lDoc.Length = 11 Then Return lDoc.Substring(0, 3) & "." & lDoc.Substring(3, 3) & "." & lDoc.Substring(6, 3) & "-" & lDoc.Substring(9)
        Return If(lDoc = "", Campo(byLinha, "idOutros"), lDoc)
    End Function

    ' The access key in groups of four digits.
    Private Function ChaveFormatada() As String
        Dim lChave = fCommander.ValNull(ftblNFe.Fields("Chave"), "").ToString()
        ' (length + 3) \ 4 rounds up. A 44-digit key gives 11 groups of 4, and a 50-character key
        ' gives 13 groups, the last one of 2 characters.
        Return String.Join(" ", Enumerable.Range(0, (lChave.Length + 3) \ 4).Select(Function(i) lChave.Substring(i * 4, Math.Min(4, lChave.Length - i * 4))))
    End Function

    ' uMed of the layout: 1 minute, 2 MB, 3 GB, 4 unit.
    Private Function Unidade(byCodigo As String) As String
        ' Any other code, including "", is returned unchanged.
        Select Case byCodigo
            Case "1" : Return "MIN"
            Case "2" : Return "MB"
            Case "3" : Return "GB"
            Case "4" : Return "UN"
        End Select
        Return byCodigo
    End Function

End Class
