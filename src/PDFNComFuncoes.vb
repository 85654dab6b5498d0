' Helpers for laying out iTextSharp PDFs from ADO.NET DataSet rows. They build fixed-width tables
' and blank or text cells with set padding and alignment, nest one table inside a cell of another,
' and find child and grandchild rows linked through a "<parent>_Id" column. The table and cell
' builders either return a new object or replace a ByRef argument, so the caller passes a variable
' and then adds the result to a PdfPTable. HeaderFooter is registered as a page event and redraws
' one header table and one footer table at the end of every page. glPDFBackgroundColor is
' module-wide state that AdicionarParagraph reads for each cell it builds.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Security.Cryptography.X509Certificates

Friend Module PDFNComFuncoes

    ''' <summary>
    ''' This color is shared by the whole program, so changing it affects every cell
    ''' AdicionarParagraph creates afterward. Cells from AdicionarPhrase are not affected, because
    ''' they take their own color argument.
    ''' </summary>
    Public glPDFBackgroundColor As BaseColor = BaseColor.WHITE


    ''' <summary>
    ''' Replaces whatever table the ByRef variable held with a new one. The column count is the
    ''' length of the widths array, and the widths are relative; for example {1,3} gives two
    ''' columns, and the second gets three quarters of byTotalWidth.
    ''' </summary>
    Public Sub MontaTabela(ByRef byTabela As PdfPTable, ByVal byTotalWidth As Single, ByVal byTamanhoColunas() As Single, Optional byBorder As Integer = 0)
        'Argumentos: Tabela para setar as propriedades, tamanho total da tabela(200, 300...) e Array do tamanho das colunas. Borda é optional e assume valor 0
        byTabela = New PdfPTable(byTamanhoColunas.Length)
        ' LockedWidth makes TotalWidth an absolute width in points rather than a page percentage.
        ' KeepTogether asks iText not to split the table across pages when it fits on one.
        byTabela.LockedWidth = True
        byTabela.TotalWidth = byTotalWidth
        byTabela.SetWidths(byTamanhoColunas)
        byTabela.DefaultCell.Border = byBorder
        byTabela.KeepTogether = True
    End Sub

    ''' <summary>
    ''' Puts an empty cell in the ByRef variable. The defaults give no border, 5 points of left
    ''' padding, 2 at the bottom, top vertical alignment and left horizontal alignment.
    ''' </summary>
    Public Sub CriarCelulaLimpa(ByRef byCelula As PdfPCell, Optional ByBorder As Integer = 0, Optional ByPaddingTop As Integer = 0, Optional ByPaddingLeft As Integer = 5, Optional ByPaddingRight As Integer = 0, Optional ByPaddingBottom As Integer = 2, Optional byVerticalAlign As Integer = Element.ALIGN_TOP, Optional byHorizontallAlign As Integer = 0)
        byCelula = New PdfPCell()
        byCelula.Border = ByBorder
        byCelula.PaddingTop = ByPaddingTop
        byCelula.PaddingLeft = ByPaddingLeft
        byCelula.PaddingRight = ByPaddingRight
        byCelula.PaddingBottom = ByPaddingBottom
        byCelula.VerticalAlignment = byVerticalAlign
        byCelula.HorizontalAlignment = byHorizontallAlign
    End Sub

    ''' <summary>
    ''' Scans the parent rows in order, reads each one's "&lt;parent&gt;_Id" as an integer, and
    ''' returns the first child row with the same id. For example, with parent "Pai", a row whose
    ''' Pai_Id is 3 leads to the filter "Pai_Id = 3" on the child table. It returns Nothing when a
    ''' table is missing, the parent is empty, the id column is missing, nothing matches, or any
    ''' exception occurs, such as a non-numeric id.
    ''' </summary>
    Public Function PegarRowFilho(ByVal byNomeTabelaPai As String, ByVal byNomeTabelaFilha As String, ByVal byDS As System.Data.DataSet) As System.Data.DataRow
        Try
            If Not byDS.Tables.Contains(byNomeTabelaPai) OrElse Not byDS.Tables.Contains(byNomeTabelaFilha) Then Return Nothing
            Dim dtPai = byDS.Tables.Item(byNomeTabelaPai)
            Dim dtFilha = byDS.Tables.Item(byNomeTabelaFilha)
            If dtPai.Rows.Count = 0 Then Return Nothing
            Dim sIDColuna = byNomeTabelaPai & "_Id"
            If Not dtPai.Columns.Contains(sIDColuna) Then Return Nothing
            Dim i, idPai As Integer
            For i = 0 To dtPai.Rows.Count - 1
                idPai = Convert.ToInt32(dtPai.Rows(i).Item(sIDColuna))
                ' When the child table lacks the id column, the loop runs through every parent
                ' without selecting and the function ends with Nothing.
                If dtFilha.Columns.Contains(sIDColuna) Then
                    Dim arr = dtFilha.Select(sIDColuna & " = " & idPai)
                    If arr.Length > 0 Then Return arr(0)
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Follows only the first child found by PegarRowFilho, so a grandchild that hangs under a
    ''' later child is never reached. The second lookup uses the child's own "&lt;byNomePai&gt;_Id"
    ''' value. If the child row has no such column, the exception is caught and the result is
    ''' Nothing.
    ''' </summary>
    Public Function PegarRowNeto(ByVal byNomeAvo As String, ByVal byNomePai As String, ByVal byNomeNeto As String, ByVal byDS As System.Data.DataSet) As System.Data.DataRow
        Try
            Dim rowPai = PegarRowFilho(byNomeAvo, byNomePai, byDS)
            If rowPai Is Nothing Then Return Nothing
            Dim idPai = Convert.ToInt32(rowPai(String.Format("{0}_Id", byNomePai)))
            If byDS.Tables.Contains(byNomeNeto) Then
                Dim arr = byDS.Tables(byNomeNeto).Select(String.Format("{0}_Id = ", byNomePai) & idPai)
                If arr.Length > 0 Then Return arr(0)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Zero for height or colspan keeps iText's defaults, and a Nothing color leaves the background
    ''' unset. The phrase becomes the cell's text, so the cell's own alignments apply to it.
    ''' </summary>
    Public Function AdicionarPhrase(ByVal byPhrase As Phrase, Optional ByVal byHorizontalAlignment As Integer = 0, Optional ByVal byMinimumHeight As Integer = 0, Optional ByVal byColspan As Integer = 0, Optional ByVal byBorder As Integer = 0, Optional byVerticalAlignment As Integer = 0, Optional byBackgroundColor As BaseColor = Nothing) As PdfPCell
        AdicionarPhrase = New PdfPCell(byPhrase)
        AdicionarPhrase.HorizontalAlignment = byHorizontalAlignment
        If byMinimumHeight > 0 Then AdicionarPhrase.MinimumHeight = byMinimumHeight
        If byColspan > 0 Then AdicionarPhrase.Colspan = byColspan
        AdicionarPhrase.Border = byBorder
        AdicionarPhrase.VerticalAlignment = byVerticalAlignment
        If Not IsNothing(byBackgroundColor) Then
            AdicionarPhrase.BackgroundColor = byBackgroundColor
        End If
    End Function

    Public Function AdicionarParagraph(ByVal byParagraph As Paragraph, Optional ByVal byHorizontalAlignment As Integer = 0, Optional ByVal byVerticalAlignment As Integer = PdfPCell.ALIGN_MIDDLE, Optional ByVal byBorder As Integer = 0, Optional ByVal byLeading As Single = 1.0, Optional ByVal byColspan As Integer = 1, Optional ByVal byPaddingTop As Single = 2.0, Optional ByVal byPaddingLeft As Single = 2.0, Optional ByVal byPaddingRight As Single = 2.0, Optional ByVal byPaddingBottom As Single = 2.0) As PdfPCell
        AdicionarParagraph = New PdfPCell()
        ' SetLeading(0, m) sets line spacing to m times the font size. A cell filled through
        ' AddElement ignores its own horizontal alignment, so the paragraph's alignment must also
        ' be set.
        byParagraph.SetLeading(0, byLeading)
        byParagraph.Alignment = byHorizontalAlignment
        AdicionarParagraph.HorizontalAlignment = byHorizontalAlignment
        AdicionarParagraph.VerticalAlignment = byVerticalAlignment
        AdicionarParagraph.Border = byBorder
        AdicionarParagraph.BackgroundColor = glPDFBackgroundColor
        ' Colspan is only set when above 1, because 1 is already the default.
        If byColspan > 1 Then AdicionarParagraph.Colspan = byColspan
        AdicionarParagraph.PaddingTop = byPaddingTop
        AdicionarParagraph.PaddingLeft = byPaddingLeft
        AdicionarParagraph.PaddingRight = byPaddingRight
        AdicionarParagraph.PaddingBottom = byPaddingBottom
        AdicionarParagraph.AddElement(byParagraph)
    End Function

    ''' <summary>
    ''' Wraps the inner table in a new cell and appends that cell to the main table. The padding
    ''' defaults to zero so the inner table fills the cell. The ByRef main table is modified but
    ''' never replaced.
    ''' </summary>
    Public Sub AdicionarTabela(ByRef byTabelaPrincipal As PdfPTable, ByVal byTabelaAdicionar As PdfPTable, Optional ByVal byBorder As Integer = 0, Optional ByVal byColspan As Integer = 1, Optional ByVal byPaddingTop As Single = 0.0, Optional ByVal byPaddingLeft As Single = 0.0, Optional ByVal byPaddingRight As Single = 0.0, Optional ByVal byPaddingBottom As Single = 0.0)
        Dim celulaAdicionar As New PdfPCell
        celulaAdicionar.Colspan = byColspan
        celulaAdicionar.Border = byBorder
        celulaAdicionar.AddElement(byTabelaAdicionar)
        celulaAdicionar.PaddingTop = byPaddingTop
        celulaAdicionar.PaddingLeft = byPaddingLeft
        celulaAdicionar.PaddingRight = byPaddingRight
        celulaAdicionar.PaddingBottom = byPaddingBottom
        byTabelaPrincipal.AddCell(celulaAdicionar)
    End Sub

    ''' <summary>
    ''' Both tables must be non-null and have a TotalWidth set, for example through MontaTabela,
    ''' because WriteSelectedRows needs a fixed width.
    ''' </summary>
    Public Class HeaderFooter
        Inherits PdfPageEventHelper

        Private fTblHeader As PdfPTable
        Private fTblFooter As PdfPTable

        Public Sub New(ByVal byHeader As PdfPTable, ByVal byFooter As PdfPTable)
            Me.fTblHeader = byHeader
            Me.fTblFooter = byFooter
        End Sub

        Public Overrides Sub OnEndPage(ByVal writer As PdfWriter, ByVal document As Document)
            ' Rows 0 to -1 means all rows, and the y position is the table's top edge. The header
            ' therefore starts 15 points below the page top, and the footer starts at the
            ' bottom-margin line; both begin at the left margin.
            Me.fTblHeader.WriteSelectedRows(0, -1, document.LeftMargin, document.PageSize.Height - 15, writer.DirectContent)
            Me.fTblFooter.WriteSelectedRows(0, -1, document.LeftMargin, writer.PageSize.GetBottom(document.BottomMargin), writer.DirectContent)
        End Sub
    End Class
End Module
