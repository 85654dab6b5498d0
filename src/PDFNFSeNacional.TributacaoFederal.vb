' Builds the PDF block of federal tax values (IRRF, retained contributions, PIS, COFINS and the
' PIS/COFINS/CSLL retention type) from the dataset held in fDS, using the fonts and column widths
' shared by the rest of the partial class. DadosTributacaoFederal takes two rows from fDS and lays
' their values out in two grids, a four-column one and a three-column one. It stacks both grids in
' a single-column table, wraps that table in a cell and returns it inside another single-column
' table, ready for the caller to add to the page. Any value that is missing is shown as "-".
Imports CentralNFe
Imports System.Data

Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.html
Imports iTextSharp.text.pdf
Imports System.Web
Imports System.Globalization
Imports CentralDranolix.Net

Partial Public Class PDFNFSeNacional


    ''' <summary>
    ''' Each value cell follows the same pattern: a bold 6-point label, then a 7-point value
    ''' paragraph that starts as "-" and is replaced only when the row exists, has the column and
    ''' the column is not DBNull.
    ''' </summary>
    Public Function DadosTributacaoFederal() As iTextSharp.text.pdf.PdfPTable

        Dim vTabelaPrincipal As PdfPTable = Nothing

        Dim vTabelaDados1 As PdfPTable = Nothing
        Dim vTabelaDados2 As PdfPTable = Nothing
        Dim vTabelaDados3 As PdfPTable = Nothing


        Dim vCelula As PdfPCell = Nothing
        Dim vParagrafo As Paragraph = Nothing
        Dim vTexto As String = ""

        Dim vRS As New Recordset
        Dim vRWTrib As DataRow = Nothing
        Dim vRWTribFed As DataRow = Nothing

        ' Retained values (IRRF, CP, CSLL) are read from vRWTrib, while PIS, COFINS and the
        ' retention type come from vRWTribFed. Either row may be Nothing, and every read below
        ' checks for that first.
        vRWTrib = PDFNComFuncoes.PegarRowFilho("trib", "tribFed", fDS)
        vRWTribFed = PDFNComFuncoes.PegarRowFilho("tribFed", "pisCofins", fDS)

        ' MontaTabela fills the variable passed in, which starts as Nothing. The later AddCell
        ' calls depend on it having been assigned here.
        PDFNComFuncoes.MontaTabela(vTabelaPrincipal, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)
        ' The first grid has four equal columns: the gray section title, then IRRF, CP and CSLL.
        PDFNComFuncoes.MontaTabela(vTabelaDados1, fTotalPaginaMenosMargens, {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)
        'PRIMEIRO
        PDFNComFuncoes.CriarCelulaLimpa(vCelula, 0, 0, 5, 0, 2, 4, 0)
        vParagrafo = New Paragraph(7)

        vTexto = "TRIBUTAÇÃO FEDERAL (EXCETO CBS)"
        vParagrafo.Add(New Chunk(vTexto, fFontArial7Bold))

        vCelula.AddElement(vParagrafo)
        ' Only the title cell gets this light gray background, which sets the header apart from
        ' the value cells.
        vCelula.BackgroundColor = New BaseColor(230, 230, 230)
        vTabelaDados1.AddCell(vCelula)

        'SEGUNDO
        PDFNComFuncoes.CriarCelulaLimpa(vCelula, 0, 0, 5, 0, 2, 4, 0)
        vParagrafo = New Paragraph(7)

        vTexto = "IRRF"
        vParagrafo.Add(New Chunk(vTexto, fFontArial6Bold))
        vCelula.AddElement(vParagrafo)

        ' The value paragraph uses a larger leading (9) than the label paragraph (7), so the
        ' amount sits a little below its label.
        vParagrafo = New Paragraph(9)
        vTexto = "-"

        If vRWTrib IsNot Nothing Then
            If vRWTrib.Table.Columns.Contains("vRetIRRF") Then
                If Not IsDBNull(vRWTrib("vRetIRRF")) Then
                    ' The value is parsed with the invariant culture, so a stored "1234.5" reads
                    ' as 1234.5. "N2" then formats it with the current culture, giving for example
                    ' "R$ 1.234,50" under pt-BR.
                    vTexto = "R$ " & Convert.ToDecimal(vRWTrib("vRetIRRF"), CultureInfo.InvariantCulture).ToString("N2")
                End If
            End If
        End If

        vParagrafo.Add(New Chunk(vTexto, fFontArial7))
        vCelula.AddElement(vParagrafo)

        vTabelaDados1.AddCell(vCelula)

        'TERCEIRO
        PDFNComFuncoes.CriarCelulaLimpa(vCelula, 0, 0, 5, 0, 2, 4, 0)
        vParagrafo = New Paragraph(7)

        vTexto = "Contribuição Previdenciária - Retida"
        vParagrafo.Add(New Chunk(vTexto, fFontArial6Bold))
        vCelula.AddElement(vParagrafo)

        vParagrafo = New Paragraph(9)
        vTexto = "-"

        If vRWTrib IsNot Nothing Then
            If vRWTrib.Table.Columns.Contains("vRetCP") Then
                If Not IsDBNull(vRWTrib("vRetCP")) Then
                    vTexto = "R$ " & Convert.ToDecimal(vRWTrib("vRetCP"), CultureInfo.InvariantCulture).ToString("N2")
                End If
            End If
        End If

        vParagrafo.Add(New Chunk(vTexto, fFontArial7))
        vCelula.AddElement(vParagrafo)

        vTabelaDados1.AddCell(vCelula)

        'QUARTO
        PDFNComFuncoes.CriarCelulaLimpa(vCelula, 0, 0, 5, 0, 2, 4, 0)
        vParagrafo = New Paragraph(7)

        vTexto = "Contribuições Sociais - Retidas"
        vParagrafo.Add(New Chunk(vTexto, fFontArial6Bold))
        vCelula.AddElement(vParagrafo)

        vParagrafo = New Paragraph(9)
        vTexto = "-"

        If vRWTrib IsNot Nothing Then
            If vRWTrib.Table.Columns.Contains("vRetCSLL") Then
                If Not IsDBNull(vRWTrib("vRetCSLL")) Then
                    vTexto = "R$ " & Convert.ToDecimal(vRWTrib("vRetCSLL"), CultureInfo.InvariantCulture).ToString("N2")
                End If
            End If
        End If

        vParagrafo.Add(New Chunk(vTexto, fFontArial7))
        vCelula.AddElement(vParagrafo)

        vTabelaDados1.AddCell(vCelula)

        ' The second grid gives the retention description a double-width column, because its text
        ' is much longer than a single amount.
        PDFNComFuncoes.MontaTabela(vTabelaDados2, fTotalPaginaMenosMargens, {fUmaColuna, fUmaColuna, fDuasColunas}, 0)
        'PRIMEIRO
        PDFNComFuncoes.CriarCelulaLimpa(vCelula, 0, 0, 5, 0, 5, 4, 0)
        vParagrafo = New Paragraph(7)

        vTexto = "PIS - Débito Apuração Própria"
        vParagrafo.Add(New Chunk(vTexto, fFontArial6Bold))
        vCelula.AddElement(vParagrafo)

        vParagrafo = New Paragraph(9)
        vTexto = "-"

        If vRWTribFed IsNot Nothing Then
            If vRWTribFed.Table.Columns.Contains("vPis") Then
                If Not IsDBNull(vRWTribFed("vPis")) Then
                    vTexto = "R$ " & Convert.ToDecimal(vRWTribFed("vPis"), CultureInfo.InvariantCulture).ToString("N2")
                End If
            End If
        End If

        vParagrafo.Add(New Chunk(vTexto, fFontArial7))
        vCelula.AddElement(vParagrafo)

        vTabelaDados2.AddCell(vCelula)

        'SEGUNDO
        PDFNComFuncoes.CriarCelulaLimpa(vCelula, 0, 0, 5, 0, 5, 4, 0)
        vParagrafo = New Paragraph(7)

        vTexto = "COFINS - Débito Apuração Própria"
        vParagrafo.Add(New Chunk(vTexto, fFontArial6Bold))
        vCelula.AddElement(vParagrafo)

        vParagrafo = New Paragraph(9)
        vTexto = "-"

        If vRWTribFed IsNot Nothing Then
            If vRWTribFed.Table.Columns.Contains("vCofins") Then
                If Not IsDBNull(vRWTribFed("vCofins")) Then
                    vTexto = "R$ " & Convert.ToDecimal(vRWTribFed("vCofins"), CultureInfo.InvariantCulture).ToString("N2")
                End If
            End If
        End If

        vParagrafo.Add(New Chunk(vTexto, fFontArial7))
        vCelula.AddElement(vParagrafo)

        vTabelaDados2.AddCell(vCelula)

        'TERCEIRO
        PDFNComFuncoes.CriarCelulaLimpa(vCelula, 0, 0, 5, 0, 5, 4, 0)
        vParagrafo = New Paragraph(7)

        vTexto = "Descrição Contrib. Sociais - Retidas"
        vParagrafo.Add(New Chunk(vTexto, fFontArial6Bold))
        vCelula.AddElement(vParagrafo)

        vParagrafo = New Paragraph(9)
        vTexto = "-"

        If vRWTribFed IsNot Nothing Then
            If vRWTribFed.Table.Columns.Contains("tpRetPisCofins") Then
                If Not IsDBNull(vRWTribFed("tpRetPisCofins")) Then

                    ' Codes outside 0 to 9 match no case and leave "-" in the cell. A value that
                    ' cannot be converted to an integer makes Convert.ToInt32 throw.
                    Select Case Convert.ToInt32(vRWTribFed("tpRetPisCofins"))
                        Case 0 : vTexto = "0 - PIS/COFINS/CSLL Não Retidos"
                        Case 1 : vTexto = "1 - PIS/COFINS Retido"
                        Case 2 : vTexto = "2 - PIS/COFINS Não Retido"
                        Case 3 : vTexto = "3 - PIS/COFINS/CSLL Retidos"
                        Case 4 : vTexto = "4 - PIS/COFINS Retidos, CSLL Não Retido"
                        Case 5 : vTexto = "5 - PIS Retido, COFINS/CSLL Não Retido"
                        Case 6 : vTexto = "6 - COFINS Retido, PIS/CSLL Não Retido"
                        Case 7 : vTexto = "7 - PIS Não Retido, COFINS/CSLL Retidos"
                        Case 8 : vTexto = "8 - PIS/COFINS Não Retidos, CSLL Retido"
                        Case 9 : vTexto = "9 - COFINS Não Retido, PIS/CSLL Retidos"
                    End Select

                End If
            End If
        End If

        vParagrafo.Add(New Chunk(vTexto, fFontArial7))
        vCelula.AddElement(vParagrafo)

        vTabelaDados2.AddCell(vCelula)

        ' Both grids go into one cell so that they stack vertically within the single column of
        ' vTabelaPrincipal.
        PDFNComFuncoes.CriarCelulaLimpa(vCelula, 0, 0, 0, 0, 0, 4, 0)
        vCelula.AddElement(vTabelaDados1)
        vCelula.AddElement(vTabelaDados2)
        vTabelaPrincipal.AddCell(vCelula)

        ' CriarCelulaLimpa sets up a new cell here, and the finished vTabelaPrincipal is nested
        ' inside it. The first argument (13) differs from the one used for the inner cells.
        PDFNComFuncoes.CriarCelulaLimpa(vCelula, 13, 0, 0, 0, 0, 4, 0)
        vCelula.AddElement(vTabelaPrincipal)


        ' The wrapping cell is placed in a further full-width, single-column table, and that
        ' table, not vTabelaPrincipal, is what the function returns.
        PDFNComFuncoes.MontaTabela(vTabelaDados3, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)

        vTabelaDados3.AddCell(vCelula)


        Return vTabelaDados3

    End Function


End Class
