' Builds the totals and complementary-information blocks of the NFS-e PDF as nested iTextSharp
' tables, reading values from the dataset fDS through the PDFNComFuncoes row helpers, and stamps
' status watermarks on finished pages. Each block follows the same pattern: a header row, value
' rows, then everything is wrapped in a single-column outer table that the caller places on the
' page. PDFImagem and PDFRetangulo draw directly on fPDFWriter's DirectContent, so they need the
' writer to be open. Imprime appends a message to a daily log file and prepends it to the stored
' error text of the matching MovimentoNFE rows.
Option Compare Text

Imports System.Drawing.Imaging
Imports CentralDranolix.Net
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Data


Partial Public Class PDFNFSeNacional
  ''' <summary>
  ''' Returns a full-width table nesting two four-column rows: a gray header cell plus service value
  ''' and the two discounts, then retentions, net value, IBS/CBS total and net plus IBS/CBS. Each
  ''' monetary cell shows "-" when its row, column or value is missing, so a partial dataset never
  ''' throws here.
  ''' </summary>
  Public Function DadosValorTotalNFSe() As iTextSharp.text.pdf.PdfPTable
    Dim lqtTotal As iTextSharp.text.pdf.PdfPTable = Nothing
    Dim lqtLinha As iTextSharp.text.pdf.PdfPTable = Nothing
    Dim lqtLinha2 As iTextSharp.text.pdf.PdfPTable = Nothing
    Dim lqtLinha3 As iTextSharp.text.pdf.PdfPTable = Nothing
    Dim lqtCell As iTextSharp.text.pdf.PdfPCell = Nothing
    Dim lqParagraph As iTextSharp.text.Paragraph = Nothing

    Dim lvTexto As String = ""

    Dim lRecordset As New Recordset
    Dim lRowInfNFSe As DataRow = Nothing
    Dim lRowValorServico As DataRow = Nothing
    Dim lRowDescIncondicionado As DataRow = Nothing
    Dim lRowIBS As DataRow = Nothing
    Dim lRowCBS As DataRow = Nothing
    Dim lRowtotNIBSCBS As DataRow = Nothing

    PDFNComFuncoes.PegarRowFilho("infDPS", "valores", fDS)
    lRowInfNFSe = PDFNComFuncoes.PegarRowFilho("infNFSe", "valores", fDS)

    lRowValorServico = PDFNComFuncoes.PegarRowNeto("infDPS", "valores", "vServPrest", fDS)
    lRowDescIncondicionado = PDFNComFuncoes.PegarRowNeto("infDPS", "valores", "vDescCondIncond", fDS)

    lRowIBS = PDFNComFuncoes.PegarRowFilho("totCIBS", "gIBS", fDS)
    lRowCBS = PDFNComFuncoes.PegarRowFilho("totCIBS", "gCBS", fDS)
    lRowtotNIBSCBS = PDFNComFuncoes.PegarRowNeto("infNFSe", "IBSCBS", "totCIBS", fDS)

    ' lqtTotal holds one cell that contains both rows; it is later nested again inside lqtLinha3,
    ' which is what the caller receives.
    PDFNComFuncoes.MontaTabela(lqtTotal, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)

    ' Four equal columns: iTextSharp renders only completed rows, so each row must receive exactly
    ' four cells; adding or removing one leaves the row unrendered.
    PDFNComFuncoes.MontaTabela(lqtLinha, fTotalPaginaMenosMargens, New Single() {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)

    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 5, 0, 2, 4, 0)
    lqParagraph = New Paragraph(7)
    lqParagraph.Add(New Chunk("VALOR TOTAL DA NFS-E", fFontArial7Bold))
    lqtCell.AddElement(lqParagraph)
    ' Only the title cell gets the light gray fill; the value cells keep the default background.
    lqtCell.BackgroundColor = New BaseColor(230, 230, 230)
    lqtLinha.AddCell(lqtCell)

    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 5, 0, 2, 4, 0)
    lqParagraph = New Paragraph(7)
    lqParagraph.Add(New Chunk("VALOR DA OPERAÇÃO / SERVIÇO", fFontArial7Bold))
    lqtCell.AddElement(lqParagraph)
    lqParagraph = New Paragraph(9)
    lvTexto = "-"
    ' Values are parsed with the invariant culture, so "1234.5" reads as 1234.5, but
    ' ToString("N2") uses the current culture: under pt-BR this shows "R$ 1.234,50", under en-US
    ' "R$ 1,234.50".
    If lRowValorServico IsNot Nothing AndAlso lRowValorServico.Table.Columns.Contains("vServ") AndAlso Not IsDBNull(lRowValorServico("vServ")) Then
      lvTexto = "R$ " & Convert.ToDecimal(lRowValorServico("vServ"), System.Globalization.CultureInfo.InvariantCulture).ToString("N2")
    End If
    lqParagraph.Add(New Chunk(lvTexto, fFontArial8))
    lqtCell.AddElement(lqParagraph)
    lqtLinha.AddCell(lqtCell)

    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 5, 0, 2, 4, 0)
    lqParagraph = New Paragraph(7)
    lqParagraph.Add(New Chunk("Desconto Incondicionado", fFontArial6Bold))
    lqtCell.AddElement(lqParagraph)
    lqParagraph = New Paragraph(9)
    lvTexto = "-"
    ' Both discounts come from the same row fetched under vDescCondIncond; each cell checks its
    ' own column, so either can be present without the other.
    If lRowDescIncondicionado IsNot Nothing AndAlso lRowDescIncondicionado.Table.Columns.Contains("vDescIncond") AndAlso Not IsDBNull(lRowDescIncondicionado("vDescIncond")) Then
      lvTexto = "R$ " & Convert.ToDecimal(lRowDescIncondicionado("vDescIncond"), System.Globalization.CultureInfo.InvariantCulture).ToString("N2")
    End If
    lqParagraph.Add(New Chunk(lvTexto, fFontArial7))
    lqtCell.AddElement(lqParagraph)
    lqtLinha.AddCell(lqtCell)

    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 5, 0, 2, 4, 0)
    lqParagraph = New Paragraph(7)
    lqParagraph.Add(New Chunk("Desconto Condicionado", fFontArial6Bold))
    lqtCell.AddElement(lqParagraph)
    lqParagraph = New Paragraph(9)
    lvTexto = "-"
    If lRowDescIncondicionado IsNot Nothing AndAlso lRowDescIncondicionado.Table.Columns.Contains("vDescCond") AndAlso Not IsDBNull(lRowDescIncondicionado("vDescCond")) Then
      lvTexto = "R$ " & Convert.ToDecimal(lRowDescIncondicionado("vDescCond"), System.Globalization.CultureInfo.InvariantCulture).ToString("N2")
    End If
    lqParagraph.Add(New Chunk(lvTexto, fFontArial7))
    lqtCell.AddElement(lqParagraph)
    lqtLinha.AddCell(lqtCell)

    '-------------------------------------------------------------------------------------------------
    PDFNComFuncoes.MontaTabela(lqtLinha2, fTotalPaginaMenosMargens, New Single() {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)

    ' Cells in the second row use 5 in the sixth argument where the first row uses 2; the rest of
    ' the arguments match.
    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 5, 0, 5, 4, 0)
    lqParagraph = New Paragraph(7)
    lqParagraph.Add(New Chunk("Total das Retenções (ISSQN / Federais)", fFontArial6Bold))
    lqtCell.AddElement(lqParagraph)
    lqParagraph = New Paragraph(9)
    lvTexto = "-"
    If lRowInfNFSe IsNot Nothing AndAlso lRowInfNFSe.Table.Columns.Contains("vTotalRet") AndAlso Not IsDBNull(lRowInfNFSe("vTotalRet")) Then
      lvTexto = "R$ " & Convert.ToDecimal(lRowInfNFSe("vTotalRet"), System.Globalization.CultureInfo.InvariantCulture).ToString("N2")
    End If
    lqParagraph.Add(New Chunk(lvTexto, fFontArial7))
    lqtCell.AddElement(lqParagraph)
    lqtLinha2.AddCell(lqtCell)

    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 5, 0, 5, 4, 0)
    lqParagraph = New Paragraph(7)
    lqParagraph.Add(New Chunk("VALOR LÍQUIDO DA NFS-E", fFontArial7Bold))
    lqtCell.AddElement(lqParagraph)
    lqParagraph = New Paragraph(9)
    lvTexto = "-"
    If lRowInfNFSe IsNot Nothing AndAlso lRowInfNFSe.Table.Columns.Contains("vLiq") AndAlso Not IsDBNull(lRowInfNFSe("vLiq")) Then
      lvTexto = "R$ " & Convert.ToDecimal(lRowInfNFSe("vLiq"), System.Globalization.CultureInfo.InvariantCulture).ToString("N2")
    End If
    lqParagraph.Add(New Chunk(lvTexto, fFontArial8))
    lqtCell.AddElement(lqParagraph)
    lqtLinha2.AddCell(lqtCell)

    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 5, 0, 5, 4, 0)
    lqParagraph = New Paragraph(7)
    lqParagraph.Add(New Chunk("Total do IBS/CBS", fFontArial6Bold))
    lqtCell.AddElement(lqParagraph)
    lqParagraph = New Paragraph(9)
    ' Unlike the other cells this one starts at zero instead of "-": with vIBSTot 10.00 and vCBS
    ' 5.50 it shows R$ 15,50 (pt-BR), and with both absent it shows R$ 0,00.
    Dim lvTotIBSCBS As Decimal = 0D
    If lRowIBS IsNot Nothing AndAlso lRowIBS.Table.Columns.Contains("vIBSTot") AndAlso Not IsDBNull(lRowIBS("vIBSTot")) Then
      lvTotIBSCBS += Convert.ToDecimal(lRowIBS("vIBSTot"), System.Globalization.CultureInfo.InvariantCulture)
    End If

    If lRowCBS IsNot Nothing AndAlso lRowCBS.Table.Columns.Contains("vCBS") AndAlso Not IsDBNull(lRowCBS("vCBS")) Then
      lvTotIBSCBS += Convert.ToDecimal(lRowCBS("vCBS"), System.Globalization.CultureInfo.InvariantCulture)
    End If
    lvTexto = "R$ " & lvTotIBSCBS.ToString("N2")

    lqParagraph.Add(New Chunk(lvTexto, fFontArial7))
    lqtCell.AddElement(lqParagraph)
    lqtLinha2.AddCell(lqtCell)


    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 5, 0, 5, 4, 0)
    lqParagraph = New Paragraph(7)
    lqParagraph.Add(New Chunk("VALOR LÍQUIDO DA NFS-E + IBS/CBS", fFontArial7Bold))
    lqtCell.AddElement(lqParagraph)
    lqParagraph = New Paragraph(9)
    lvTexto = "-"
    ' vTotNF is read from the totCIBS row under infNFSe/IBSCBS, not summed here, so it can differ
    ' from the net value plus the IBS/CBS cell.
    If lRowtotNIBSCBS IsNot Nothing AndAlso lRowtotNIBSCBS.Table.Columns.Contains("vTotNF") AndAlso Not IsDBNull(lRowtotNIBSCBS("vTotNF")) Then
      lvTexto = "R$ " & Convert.ToDecimal(lRowtotNIBSCBS("vTotNF"), System.Globalization.CultureInfo.InvariantCulture).ToString("N2")
    End If
    lqParagraph.Add(New Chunk(lvTexto, fFontArial8))
    lqtCell.AddElement(lqParagraph)
    lqtLinha2.AddCell(lqtCell)
    '----------------------------------------------------------------------------------------

    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 0, 0, 0, 4, 0)
    ' Both rows go into one cell so they share the outer border and stay together as a single
    ' block.
    lqtCell.AddElement(lqtLinha)
    lqtCell.AddElement(lqtLinha2)

    lqtTotal.AddCell(lqtCell)
    ' This wrapping cell differs from the inner one only by the first argument (13); the extra
    ' level exists to carry it.
    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 13, 0, 0, 0, 0, 4, 0)
    lqtCell.AddElement(lqtTotal)
    PDFNComFuncoes.MontaTabela(lqtLinha3, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)
    lqtLinha3.AddCell(lqtCell)

    Return lqtLinha3
  End Function

  ''' <summary>
  ''' Returns a full-width block with an "INFORMAÇÕES COMPLEMENTARES" title and a single paragraph
  ''' of "Label: value; " pairs, followed by a line break and the approximate tax totals. A pair is
  ''' added only when its row exists and has the column, so absent fields leave no label behind. The
  ''' outer cell has a minimum height of 100.
  ''' </summary>
  Public Function DadosInformacoesComplementares() As iTextSharp.text.pdf.PdfPTable
    Dim lqtTotal As iTextSharp.text.pdf.PdfPTable = Nothing
    Dim lqtLinha As iTextSharp.text.pdf.PdfPTable = Nothing
    Dim lqtLinha2 As iTextSharp.text.pdf.PdfPTable = Nothing
    Dim lqtLinha3 As iTextSharp.text.pdf.PdfPTable = Nothing

    Dim lqtCell As iTextSharp.text.pdf.PdfPCell = Nothing
    Dim lqParagraph As iTextSharp.text.Phrase = Nothing

    Dim lvTexto As String = ""

    Dim lRecordset As New Recordset
    Dim lRowInfoComplServ As DataRow = Nothing
    Dim lRowInfoComplSubstituta As DataRow = Nothing
    Dim lRowObra As DataRow = Nothing
    Dim lRowderImob As DataRow = Nothing
    Dim lRowAtividadeEvento As DataRow = Nothing
    Dim lRowItemPedido As DataRow = Nothing
    Dim lRowTotalTributos As DataRow = Nothing
    Dim lRowTotalTributosAprox As DataRow = Nothing

    lRowInfoComplServ = PDFNComFuncoes.PegarRowNeto("infDPS", "serv", "infoCompl", fDS)
    lRowInfoComplSubstituta = PDFNComFuncoes.PegarRowFilho("infDPS", "subst", fDS)
    lRowObra = PDFNComFuncoes.PegarRowNeto("infDPS", "serv", "obra", fDS)
    lRowderImob = PDFNComFuncoes.PegarRowNeto("infDPS", "IBSCBS", "imovel", fDS)
    lRowAtividadeEvento = PDFNComFuncoes.PegarRowNeto("infDPS", "serv", "atvEvento", fDS)
    lRowItemPedido = PDFNComFuncoes.PegarRowFilho("infoCompl", "gItemPed", fDS)
    PDFNComFuncoes.PegarRowFilho("NFSe", "infNFSe", fDS)
    lRowTotalTributos = PDFNComFuncoes.PegarRowFilho("totTrib", "vTotTrib", fDS)
    lRowTotalTributosAprox = PDFNComFuncoes.PegarRowFilho("totTrib", "pTotTrib", fDS)

    PDFNComFuncoes.MontaTabela(lqtTotal, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)

    PDFNComFuncoes.MontaTabela(lqtLinha, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)

    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 5, 0, 2, 4, 0)
    lqtCell.AddElement(New Paragraph("INFORMAÇÕES COMPLEMENTARES", fFontArial7Bold))
    lqtLinha.AddCell(lqtCell)

    ' A Phrase collects all labeled pairs inline so they wrap as running text rather than one line
    ' per field; the order of the If blocks is the order printed.
    lqParagraph = New Phrase
    If lRowInfoComplServ IsNot Nothing AndAlso lRowInfoComplServ.Table.Columns.Contains("xInfComp") Then
      ' xInfComp, docRef, idDocTec and xPed all come from the same infoCompl row under serv.
      lvTexto = lRowInfoComplServ("xInfComp")
      lqParagraph.Add(New Chunk("Inf. Cont.: ", fFontArial6Bold))
      lqParagraph.Add(New Chunk(lvTexto & "; ", fFontArial6))
    End If
    If lRowInfoComplSubstituta IsNot Nothing AndAlso lRowInfoComplSubstituta.Table.Columns.Contains("chSubstda") Then
      lvTexto = lRowInfoComplSubstituta("chSubstda")
      lqParagraph.Add(New Chunk("NFS-E Subst.: ", fFontArial6Bold))
      lqParagraph.Add(New Chunk(lvTexto & "; ", fFontArial6))
    End If
    If lRowInfoComplServ IsNot Nothing AndAlso lRowInfoComplServ.Table.Columns.Contains("docRef") Then
      lvTexto = lRowInfoComplServ("docRef")
      lqParagraph.Add(New Chunk("Doc. Ref.: ", fFontArial6Bold))
      lqParagraph.Add(New Chunk(lvTexto & "; ", fFontArial6))
    End If
    If lRowObra IsNot Nothing AndAlso lRowObra.Table.Columns.Contains("cObra") Then
      lvTexto = lRowObra("cObra")
      lqParagraph.Add(New Chunk("Cod. Obra.: ", fFontArial6Bold))
      lqParagraph.Add(New Chunk(lvTexto & "; ", fFontArial6))
    End If
    If lRowderImob IsNot Nothing AndAlso lRowderImob.Table.Columns.Contains("inscImobFisc") Then
      lvTexto = lRowderImob("inscImobFisc")
      lqParagraph.Add(New Chunk("Insc Imob.: ", fFontArial6Bold))
      lqParagraph.Add(New Chunk(lvTexto & "; ", fFontArial6))
    End If
    If lRowAtividadeEvento IsNot Nothing AndAlso lRowAtividadeEvento.Table.Columns.Contains("idAtvEvt") Then
      lvTexto = lRowAtividadeEvento("idAtvEvt")
      lqParagraph.Add(New Chunk("Ativ. Evento: ", fFontArial6Bold))
      lqParagraph.Add(New Chunk(lvTexto & "; ", fFontArial6))
    End If
    If lRowInfoComplServ IsNot Nothing AndAlso lRowInfoComplServ.Table.Columns.Contains("idDocTec") Then
      lvTexto = lRowInfoComplServ("idDocTec")
      lqParagraph.Add(New Chunk("Doc. Tec.: ", fFontArial6Bold))
      lqParagraph.Add(New Chunk(lvTexto & "; ", fFontArial6))
    End If
    If lRowInfoComplServ IsNot Nothing AndAlso lRowInfoComplServ.Table.Columns.Contains("xPed") Then
      lvTexto = lRowInfoComplServ("xPed")
      lqParagraph.Add(New Chunk("Núm. Ped.: ", fFontArial6Bold))
      lqParagraph.Add(New Chunk(lvTexto & "; ", fFontArial6))
    End If
    If lRowItemPedido IsNot Nothing AndAlso lRowItemPedido.Table.Columns.Contains("xItemPed") Then
      lvTexto = lRowItemPedido("xItemPed")
      lqParagraph.Add(New Chunk("Item Ped.: ", fFontArial6Bold))
      lqParagraph.Add(New Chunk(lvTexto & "; ", fFontArial6))
    End If

    ' Reset here so the tax text does not inherit the last labeled value; with neither tax row
    ' present it stays empty and only the line break is added.
    lvTexto = ""
    ' Monetary totals take precedence: percentages are shown only when the vTotTrib row is absent,
    ' never both.
    If lRowTotalTributos IsNot Nothing Then
      lvTexto = "Totais Aproximados dos Tributos cfe. Lei nº12.741/2012: "
      If lRowTotalTributos.Table.Columns.Contains("vTotTribFed") Then
        ' Values are concatenated as stored, without N2 formatting, so a raw "12.3" prints as "R$
        ' 12.3".
        lvTexto += "Federais: R$ " & lRowTotalTributos("vTotTribFed") & "; "
      End If
      If lRowTotalTributos.Table.Columns.Contains("vTotTribEst") Then
        lvTexto += "Estaduais: R$ " & lRowTotalTributos("vTotTribEst") & "; "
      End If
      If lRowTotalTributos.Table.Columns.Contains("vTotTribMun") Then
        lvTexto += "Municipais: R$ " & lRowTotalTributos("vTotTribMun") & "; "
      End If
    ElseIf lRowTotalTributosAprox IsNot Nothing Then
      lvTexto = "Totais Aproximados dos Tributos cfe. Lei nº12.741/2012: "
      If lRowTotalTributosAprox.Table.Columns.Contains("pTotTribFed") Then
        lvTexto += "Federais: " & lRowTotalTributosAprox("pTotTribFed") & " %; "
      End If
      If lRowTotalTributosAprox.Table.Columns.Contains("pTotTribEst") Then
        lvTexto += "Estaduais: " & lRowTotalTributosAprox("pTotTribEst") & " %; "
      End If
      If lRowTotalTributosAprox.Table.Columns.Contains("pTotTribMun") Then
        lvTexto += "Municipais: " & lRowTotalTributosAprox("pTotTribMun") & " %; "
      End If
    End If

    ' The break is always added, so the tax line starts on its own line even when no labeled pairs
    ' were written.
    lqParagraph.Add(New Chunk(vbNewLine, fFontArial6Bold))
    lqParagraph.Add(New Chunk(lvTexto, fFontArial6))

    '--------------------
    PDFNComFuncoes.MontaTabela(lqtLinha3, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)

    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 5, 0, 2, 4, 0)
    ' The Phrase goes inside a Paragraph with leading 8 because the cell's element list needs a
    ' block element to apply line spacing.
    Dim lParagraph As New Paragraph(8)
    lParagraph.Add(lqParagraph)
    lqtCell.AddElement(lParagraph)
    lqtLinha3.AddCell(lqtCell)
    '-----------------------

    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 0, 0, 0, 0, 0, 4, 0)
    lqtCell.AddElement(lqtLinha)
    lqtCell.AddElement(lqtLinha3)

    lqtTotal.AddCell(lqtCell)
    PDFNComFuncoes.CriarCelulaLimpa(lqtCell, 15, 0, 0, 0, 0, 4, 0)
    lqtCell.AddElement(lqtTotal)
    PDFNComFuncoes.MontaTabela(lqtLinha2, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)
    ' Set on the outermost cell so the block keeps at least 100 points of height even when there
    ' is little or no text.
    lqtCell.MinimumHeight = 100
    lqtLinha2.AddCell(lqtCell)

    Return lqtLinha2
  End Function

  ''' <summary>
  ''' Draws one rotated (45°) text watermark at 40% opacity on every page of the stamped document.
  ''' The substitution check runs first, so a substituted note shows "SUBSTITUÍDA" whatever
  ''' byStatusCancelar is; otherwise 3 or 4 gives gray "CANCELADA" at size 55, 99 gives red
  ''' "ESPELHO" at size 130, and other values draw nothing.
  ''' </summary>
  Public Sub AplicarMarcaDAgua(ByRef byStamper As iTextSharp.text.pdf.PdfStamper, ByVal byStatusCancelar As Integer)
    Dim bytesArial As Byte() = My.Resources.arial
    Dim bf As iTextSharp.text.pdf.BaseFont

    ' The Arial bytes come from resources and are embedded with CP1252 encoding, which covers the
    ' accented "Í" in SUBSTITUÍDA.
    bf = iTextSharp.text.pdf.BaseFont.CreateFont("arial.ttf", iTextSharp.text.pdf.BaseFont.CP1252, iTextSharp.text.pdf.BaseFont.EMBEDDED, False, bytesArial, Nothing)

    Dim lColor As New iTextSharp.text.BaseColor(165, 165, 165)
    Dim lcolorVermelho As New iTextSharp.text.BaseColor(230, 0, 0)

    Dim gState As New PdfGState()
    gState.FillOpacity = 0.4F
    ' Pages are 1-based in PdfReader, so the loop runs from 1 through NumberOfPages inclusive.
    For i = 1 To byStamper.Reader.NumberOfPages
      Dim overContent As PdfContentByte = byStamper.GetOverContent(i)
      ' SaveState/RestoreState bracket the opacity change so the 0.4 fill opacity does not leak
      ' into other over-content on the page.
      overContent.SaveState()
      overContent.SetGState(gState)

      ' The center point is shifted right of the middle: on a 595 x 842 page it lands at x ≈ 340,
      ' y = 421.
      Dim iPosicaoX As Single = (byStamper.Reader.GetPageSize(i).Width / 1.75)
      Dim iPosicaoY As Single = (byStamper.Reader.GetPageSize(i).Height / 2)

      overContent.BeginText()
      ' Requires fDSRet to hold an e105102 table and an infEvento row, and fDS an infNFSe row; it
      ' compares the NFS-e ID from its fourth character on with up to 50 characters of the event
      ' ID starting at its fourth character.
      If fDSRet IsNot Nothing AndAlso fDSRet.Tables.Contains("e105102") AndAlso Mid(fDS.Tables("infNFSe").Rows(0)("ID"), 4) = Mid(fDSRet.Tables("infEvento").Rows(0)("ID"), 4, 50) Then
        'Marca dágua: SUBSTITUÍDA
        overContent.SetFontAndSize(bf, 55)
        overContent.SetColorFill(lColor)
        overContent.ShowTextAligned(iTextSharp.text.pdf.PdfContentByte.ALIGN_CENTER, "SUBSTITUÍDA", iPosicaoX, iPosicaoY, 45.0F)
      ElseIf byStatusCancelar = 3 Or byStatusCancelar = 4 Then
        'Marca dágua: CANCELADA
        overContent.SetFontAndSize(bf, 55)
        overContent.SetColorFill(lColor)
        overContent.ShowTextAligned(iTextSharp.text.pdf.PdfContentByte.ALIGN_CENTER, "CANCELADA", iPosicaoX, iPosicaoY, 45.0F)

      ElseIf byStatusCancelar = 99 Then
        'Marca dágua: ESPELHO
        overContent.SetFontAndSize(bf, 130)
        overContent.SetColorFill(lcolorVermelho)
        overContent.ShowTextAligned(iTextSharp.text.pdf.PdfContentByte.ALIGN_CENTER, "ESPELHO", iPosicaoX, iPosicaoY, 45.0F)
      End If

      ' EndText runs even when no branch drew anything, keeping BeginText/EndText balanced.
      overContent.EndText()
      overContent.RestoreState()
    Next
  End Sub

  Public Function InformacoesComplementares() As iTextSharp.text.pdf.PdfPTable
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns a one-cell, 578-point table holding a paragraph of spaces, giving a blank spacer of
  ''' one text line.
  ''' </summary>
  Public Function Teste() As iTextSharp.text.pdf.PdfPTable
    Dim lqtGeral As iTextSharp.text.pdf.PdfPTable = Nothing
    Dim lqtCelula As iTextSharp.text.pdf.PdfPCell = Nothing

    PDFNComFuncoes.MontaTabela(lqtGeral, 578.0F, New Single() {578.0F}, 0)
    PDFNComFuncoes.CriarCelulaLimpa(lqtCelula, 0, 0, 5, 0, 2, 4, 0)
    lqtCelula.AddElement(New Paragraph("    "))
    lqtGeral.AddCell(lqtCelula)

    Return lqtGeral
  End Function

  ''' <summary>
  ''' Returns a 578-point single-column table with no cells.
  ''' </summary>
  Public Function Rodape() As iTextSharp.text.pdf.PdfPTable
    Dim lqtGeral As iTextSharp.text.pdf.PdfPTable = Nothing
    PDFNComFuncoes.MontaTabela(lqtGeral, 578.0F, New Single() {578.0F}, 0)
    Return lqtGeral
  End Function

  ''' <summary>
  ''' Fits the image inside the box x, y, byWidth, byHeight keeping its aspect ratio and centers it
  ''' there. For a 200 x 100 box at (10, 20) and a 400 x 100 image, it scales to 200 x 50 and is
  ''' placed at (10, 45).
  ''' </summary>
  Public Sub PDFImagem(ByVal byImagem As System.Drawing.Image, ByVal x As Single, ByVal y As Single, ByVal byWidth As Single, ByVal byHeight As Single, Optional ByVal byBorda As Boolean = False)
    Dim cb As iTextSharp.text.pdf.PdfContentByte = Me.fPDFWriter.DirectContent
    Dim lqImagem As iTextSharp.text.Image

    lqImagem = ImagemPDF(byImagem, ImageFormat.Png)
    If byBorda Then
      ' The optional frame is both a thin rectangle around the full box and a 3-point red border
      ' on the image itself, which follows the scaled image size.
      PDFRetangulo(x, y, byWidth, byHeight, False)
      lqImagem.Border = iTextSharp.text.Rectangle.BOX
      lqImagem.BorderWidth = 3
      lqImagem.BorderColor = iTextSharp.text.BaseColor.RED
    End If
    lqImagem.ScaleToFit(byWidth, byHeight)
    lqImagem.SetAbsolutePosition(x + (byWidth - lqImagem.ScaledWidth) / 2.0F, y + (byHeight - lqImagem.ScaledHeight) / 2.0F)
    cb.AddImage(lqImagem)
  End Sub

  ''' <summary>
  ''' Strokes a 0.5-point black rectangle on the writer's direct content, dashed one on, one off
  ''' when requested.
  ''' </summary>
  Public Sub PDFRetangulo(ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single, Optional ByVal byPontilhado As Boolean = False)
    Dim cb As iTextSharp.text.pdf.PdfContentByte = Me.fPDFWriter.DirectContent
    cb.SetLineWidth(0.5F)
    cb.SetGrayStroke(0)
    cb.Rectangle(x, y, w, h)
    If byPontilhado Then
      ' The dash pattern is applied at stroke time, so setting it after Rectangle but before
      ' Stroke still affects this rectangle.
      cb.SetLineDash(1, 1)
    End If
    cb.Stroke()
    If byPontilhado Then
      ' Restores solid lines because the dash state persists on the shared DirectContent and would
      ' otherwise affect later strokes.
      cb.SetLineDash(0)
    End If
  End Sub

  ''' <summary>
  ''' Logs byMSG to the day's file and, when byGravar is True, prepends it with a timestamp to
  ''' mensagemerro of each MovimentoNFE row whose controle equals byControle.
  ''' </summary>
  Public Sub Imprime(ByRef byMSG As String, ByVal byControle As String, ByVal byLote As Long, Optional ByVal byErro As Boolean = True, Optional ByVal byGravar As Boolean = True, Optional ByVal byCancelar As Boolean = False, Optional ByVal byStatusErro As Byte = 0)
    Dim lRecordset As New Recordset
    Dim lRecordset2 As New Recordset

    Dim lqArquivo As ArquivoLog = Nothing

    ' Any error while writing the log is caught and ignored after closing the file, so a logging
    ' failure never stops the database update below.
    Dim FileNumber As Integer = FreeFile()
    Try
      FileClose(FileNumber)
      ' Files are named by date, for example "NFCom 2024-05-10.txt" under the log folder, and
      ' opened in append mode so each call adds a line.
      FileOpen(FileNumber, fCommander.Caminho & "\log\NFCom " & Format(Today, "yyyy-MM-dd") & ".txt", OpenMode.Append, OpenAccess.Write, OpenShare.Shared)
      PrintLine(FileNumber, "(" & TimeOfDay & ") " & byMSG)
      FileClose(FileNumber)
    Catch ex As Exception
      FileClose(FileNumber)
    End Try

    If byGravar Then
      lRecordset.Open("select mensagemerro, controle" & vbNewLine &
                      "from GERAL..MovimentoNFE as MovimentoNFE" & vbNewLine &
                      "where controle = " & byControle, fdbNFSeNac)
      Do While Not lRecordset.EOF
        lRecordset2.Clear()
        ' Once the stored text exceeds 2000 characters, the old text is dropped and only the new
        ' entry is kept, so the field does not keep growing.
        If Len(lRecordset.Fields("MensagemErro")) > 2000 Then
          ' Apostrophes are doubled, the escape SQL string literals use, because the value ends up
          ' inside the generated update statement.
          lRecordset2.Add("mensagemerro", FormatDateTime(Now) & vbNewLine & Replace(byMSG, "'", "''") & vbNewLine & vbNewLine & vbNewLine, Recordset.TP.tCaracter)
        Else
          lRecordset2.Add("mensagemerro", FormatDateTime(Now) & vbNewLine & Replace(byMSG, "'", "''") & vbNewLine & vbNewLine & vbNewLine & lRecordset.Fields("MensagemErro"), Recordset.TP.tCaracter)
        End If
        ' Stamps date and operator fields on the pending update before Update(False) turns
        ' lRecordset2 into the SET text.
        fCommander.AtribuirDataOperador(lRecordset2)
        fdbNFSeNac.Execute("update GERAL..MovimentoNFE " & lRecordset2.Update(False) & " where controle = " & lRecordset.Fields("controle"))
        lRecordset.MoveNext()
      Loop
    End If

  End Sub

End Class
