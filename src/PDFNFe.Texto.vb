' Builds the text of each product line of the items table and draws text, paragraphs, images,
' rectangles and lines on the PDF through iTextSharp's direct content of fPDFWriter.
' RetornaDescricaoProduto reads the prod and det tables of fDS by row index, and ItensLinhas draws
' the column separators of the items table from the width and left field pairs declared here.
' QuebraLinha and ProcuraBrancoTexto split long text into pieces that fit a character limit.
' QuebraLinha also moves a Y position downward as each piece is drawn. Option Compare Text makes
' every string comparison in the file case-insensitive, including the "N" check in CFixo and the
' "**" checks.
Option Compare Text

Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html


Partial Public Class PDFNFe

    ''' <summary>
    ''' Every drawing method reads DirectContent from this writer, so it must be assigned before any
    ''' of them is called.
    ''' </summary>
    Private fPDFWriter As PdfWriter

    ''' <summary>
    ''' Page count read by ItensLinhas to choose which vertical span of separators to draw.
    ''' </summary>
    Private fPaginas As Integer
    ''' <summary>
    ''' Each column has a width and left pair, and its separator is drawn at fX + width + left. A
    ''' width of 0 or less means the column gets no separator.
    ''' </summary>
    Private fCodigoComprimento As Double
    Private fCodigoEsquerda As Double
    Private fDescricaoComprimento As Double
    Private fDescricaoEsquerda As Double
    Private fNCMSHComprimento As Double
    Private fNCMSHEsquerda As Double
    Private fCSTComprimento As Double
    Private fCSTEsquerda As Double
    Private fCFOPComprimento As Double
    Private fCFOPEsquerda As Double
    Private fUNComprimento As Double
    Private fUNEsquerda As Double
    Private fQuantidadeComprimento As Double
    Private fQuantidadeEsquerda As Double
    Private fValorUnitComprimento As Double
    Private fValorUnitEsquerda As Double
    Private fValorTotalComprimento As Double
    Private fValorTotalEsquerda As Double
    Private fDescontoComprimento As Double
    Private fDescontoEsquerda As Double
    Private fBCICMSComprimento As Double
    Private fBCICMSEsquerda As Double
    Private fValorICMSComprimento As Double
    Private fValorICMSEsquerda As Double
    Private fValorIPIComprimento As Double
    Private fValorIPIEsquerda As Double
    Private fAliqICMSComprimento As Double
    Private fAliqICMSEsquerda As Double
    Private fAliqIPIComprimento As Double
    Private fAliqIPIEsquerda As Double
    Private fValorICMSSTComprimento As Double
    Private fValorICMSSTEsquerda As Double
    Private fValorEANComprimento As Double
    Private fValorEANEsquerda As Double
    ''' <summary>
    ''' Subtracted from 114 to move down the top of the separators on the first page.
    ''' </summary>
    Private fAumentarItens As Integer

    ''' <summary>
    ''' Uses the same row index byItem for both prod and det, so the two tables must list the items
    ''' in the same order. Pieces are appended in a fixed order: product name, additional info,
    ''' taxable unit data for the listed CFOPs, then discount.
    ''' </summary>
    Public Function RetornaDescricaoProduto(ByVal byItem As Integer) As String

        Dim xRetorno As String = ""

        'PRODUTO
        xRetorno = fDS.Tables("prod").Rows(byItem)("xProd")

        'INFAPROD
        If Not IsDBNull(fDS.Tables("det").Rows(byItem)("infAdProd")) _
            AndAlso fDS.Tables("det").Rows(byItem)("infAdProd") <> "" Then
            ' For example, xProd "PARAFUSO" with infAdProd "LOTE 5" gives "PARAFUSO; LOTE 5".
            xRetorno = xRetorno & "; " & fDS.Tables("det").Rows(byItem)("infAdProd")
        End If

        'CASO SEJA CFOP 7 QUADRO DO UNIDADE TRIBUTÁVEL
        '7933 / 7102 - NA EXPORTAÇÃO NÃO PODEM HAVER NENHUM DESSES DADOS
        '3101 / 3102 - É ENTRADA E TAMBEM NÃO PODEM HAVER NENHUM DESSES DADOS
        If Left(fDS.Tables("prod").Rows(byItem)("CFOP"), 1) = "7" Or
            fDS.Tables("prod").Rows(byItem)("CFOP") = "5501" Or
            fDS.Tables("prod").Rows(byItem)("CFOP") = "5502" Or
            fDS.Tables("prod").Rows(byItem)("CFOP") = "5503" Or
            fDS.Tables("prod").Rows(byItem)("CFOP") = "5504" Or
            fDS.Tables("prod").Rows(byItem)("CFOP") = "5505" Or
            fDS.Tables("prod").Rows(byItem)("CFOP") = "6501" Or
            fDS.Tables("prod").Rows(byItem)("CFOP") = "6502" Or
            fDS.Tables("prod").Rows(byItem)("CFOP") = "6503" Or
            fDS.Tables("prod").Rows(byItem)("CFOP") = "6504" Or
            fDS.Tables("prod").Rows(byItem)("CFOP") = "6505" Or
            fDS.Tables("prod").Rows(byItem)("CFOP") = "5656" Then

            ' The taxable unit and quantity are added only when they differ from the commercial
            ' unit.
            If fDS.Tables("prod").Rows(byItem)("uCom") <> fDS.Tables("prod").Rows(byItem)("uTrib") Then

                ' This tests the first character of the trimmed description, not the last. " ** "
                ' is inserted unless the description starts with "." or ";".
                If Left(Trim(xRetorno), 1) <> "." And Left(Trim(xRetorno), 1) <> ";" Then
                    xRetorno = xRetorno & " ** "
                End If

                xRetorno = xRetorno & "Unidade Tributável: " & fDS.Tables("prod").Rows(byItem)("uTrib")

                ' qTrib is stored with "." as the decimal point and is rewritten with "," before
                ' CDbl. This relies on a culture whose decimal separator is a comma. For example,
                ' "2.5" is read as 2.5 and shown with up to three decimals.
                xRetorno = xRetorno & ", Quantidade Tributável: " & Format(CDbl(Replace(fDS.Tables("prod").Rows(byItem)("qTrib"), ".", ",")), "###,###,##0.###")

            End If

        End If

        'DESCONTO
        If fCommander.ValNull(fDS.Tables("prod").Rows(byItem)("vDesc"), "**") > 0 Then
            ' The setting key is the branch padded to seven digits. For example, fFilial 12 gives
            ' "0000012ExibirDescontoTotalLiquido".
            If fCommander.BuscaEntradaPadrao(Format(fFilial, "0000000") & "ExibirDescontoTotalLiquido", fDb) = "1" Then
                ' The net value is vProd minus vDesc, computed on the comma-converted strings
                ' through implicit conversion. For example, vProd "100.00" and vDesc "15.50" give
                ' a net of 84,50.
                xRetorno = xRetorno & " ** " & "V.Desc: " & Format(CDbl(Replace(fDS.Tables("prod").Rows(byItem)("vDesc"), ".", ",")), "###,###,##0.00") & " Total Líquido: " & Format(Replace(fDS.Tables("prod").Rows(byItem)("vProd"), ".", ",") - Replace(fDS.Tables("prod").Rows(byItem)("vDesc"), ".", ","), "###,###,##0.00")
            End If
        End If

        RetornaDescricaoProduto = xRetorno

    End Function

    ''' <summary>
    ''' On page 1 the separators run from 114 - fAumentarItens down to fY - 3, and nothing is drawn
    ''' when byTrocaDePagina is set. On later pages a page change draws a short segment from fY + 5
    ''' to fY + 2. Otherwise it draws from fY - 1 to fY + 7. The fPaginas &lt; 2 exit is reached
    ''' only when fPaginas is not 1, such as 0.
    ''' </summary>
    Private Sub ItensLinhas(Optional ByVal byTrocaDePagina As Boolean = False)

        Dim xPrimeiraLinha As Single
        Dim xUltimaLinha As Single

        If fPaginas = 1 Then
            xPrimeiraLinha = 114 - fAumentarItens
            xUltimaLinha = fY - 3
            If byTrocaDePagina = True Then
                Exit Sub
            End If
        Else
            If byTrocaDePagina = True Then
                If fPaginas < 2 Then
                    Exit Sub
                Else
                    xPrimeiraLinha = fY + 5
                    xUltimaLinha = fY + 2
                End If
            Else
                xPrimeiraLinha = fY - 1
                xUltimaLinha = fY + 7
            End If
        End If

        ' xTo is omitted, so PDFLinha reuses x and each separator is vertical.
        If fCodigoComprimento > 0 Then PDFLinha(fX + fCodigoComprimento + fCodigoEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fNCMSHComprimento > 0 Then PDFLinha(fX + fNCMSHComprimento + fNCMSHEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fCSTComprimento > 0 Then PDFLinha(fX + fCSTComprimento + fCSTEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fCFOPComprimento > 0 Then PDFLinha(fX + fCFOPComprimento + fCFOPEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fUNComprimento > 0 Then PDFLinha(fX + fUNComprimento + fUNEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fQuantidadeComprimento > 0 Then PDFLinha(fX + fQuantidadeComprimento + fQuantidadeEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fValorUnitComprimento > 0 Then PDFLinha(fX + fValorUnitComprimento + fValorUnitEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fValorTotalComprimento > 0 Then PDFLinha(fX + fValorTotalComprimento + fValorTotalEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fDescontoComprimento > 0 Then PDFLinha(fX + fDescontoComprimento + fDescontoEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fBCICMSComprimento > 0 Then PDFLinha(fX + fBCICMSComprimento + fBCICMSEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fValorICMSComprimento > 0 Then PDFLinha(fX + fValorICMSComprimento + fValorICMSEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fAliqICMSComprimento > 0 Then PDFLinha(fX + fAliqICMSComprimento + fAliqICMSEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fValorIPIComprimento > 0 Then PDFLinha(fX + fValorIPIComprimento + fValorIPIEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fAliqIPIComprimento > 0 Then PDFLinha(fX + fAliqIPIComprimento + fAliqIPIEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fValorICMSSTComprimento > 0 Then PDFLinha(fX + fValorICMSSTComprimento + fValorICMSSTEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fValorEANComprimento > 0 Then PDFLinha(fX + fValorEANComprimento + fValorEANEsquerda, xPrimeiraLinha, , xUltimaLinha)
        If fDescricaoComprimento > 0 Then PDFLinha(fX + fDescricaoComprimento + fDescricaoEsquerda, xPrimeiraLinha, , xUltimaLinha)

    End Sub

    ''' <summary>
    ''' Keeps each single character that IsNumeric accepts. For example, "12.345-6" gives "123456".
    ''' If no digit is found, byValorDefault is returned.
    ''' </summary>
    Private Function SoNumeros(ByVal byValor As String, Optional byValorDefault As String = "") As String

        Dim xValor As String = ""
        Dim xRetorno As String = ""
        Dim xPos As Int16

        For xPos = 1 To Len(byValor)
            xValor = Mid(byValor, xPos, 1)
            If IsNumeric(xValor) Then
                xRetorno = xRetorno & xValor
            End If
        Next

        If xRetorno = "" Then
            xRetorno = byValorDefault
        End If

        SoNumeros = xRetorno

    End Function

    ''' <summary>
    ''' "**" is a sentinel for numeric mode. In that mode DBNull or a non-numeric value becomes 0,
    ''' and other defaults only replace DBNull. Because of the sentinel, "**" itself can never be
    ''' returned as a default.
    ''' </summary>
    Private Function ValNull(ByVal byValor As Object, Optional ByVal byRetorna As String = "**") As Object

        Dim xRetorno As Object

        If byRetorna = "**" Then
            If IsDBNull(byValor) = True Or Not IsNumeric(byValor) = True Then xRetorno = 0 Else xRetorno = byValor
        Else
            If IsDBNull(byValor) = True Then xRetorno = byRetorna Else xRetorno = byValor
        End If

        ValNull = xRetorno

    End Function

    ''' <summary>
    ''' The font is fetched at size 60 only to obtain its BaseFont, and the size actually drawn is
    ''' byTamanho. BeginText and EndText must stay paired around the text operations.
    ''' </summary>
    Public Sub PDFTexto(ByVal x As Single, ByVal y As Single, ByVal byFonte As String, ByVal byTamanho As Single, ByVal byAlinhamento As Integer, ByVal byTipo As Integer, ByVal byTexto As String)

        Dim xPDFContent As PdfContentByte = fPDFWriter.DirectContent
        xPDFContent.BeginText()

        Dim xFonte As iTextSharp.text.Font = FontFactory.GetFont(byFonte, 60, byTipo)
        xPDFContent.SetFontAndSize(xFonte.BaseFont, byTamanho)
        xPDFContent.ShowTextAligned(byAlinhamento, byTexto, x, y, 0)

        xPDFContent.EndText()

    End Sub

    ''' <summary>
    ''' The column box runs from lower-left (x, y) to (x + w, y + h). Leading 0 plus
    ''' MultipliedLeading makes line spacing scale with font size, so 0.8 at size 10 gives about 8
    ''' points. AddElement uses the paragraph's own alignment, while AddText uses the column's
    ''' alignment, which is why both are set.
    ''' </summary>
    Public Sub PDFParagrafo(ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single, ByVal byIndentar As Single, ByVal byFonte As String, ByVal byTamanho As Single, ByVal byAlinhamento As Integer, ByVal byTipo As Integer, ByVal byTexto As String, Optional ByVal byEspacoEntreLinhas As Single = 0.8, Optional ByVal byMultiline As Boolean = False)

        Dim xPDFContent As PdfContentByte = fPDFWriter.DirectContent
        Dim xPDFCol As New iTextSharp.text.pdf.ColumnText(xPDFContent)

        xPDFCol.SetSimpleColumn(x, y, x + w, y + h)
        xPDFCol.Alignment = byAlinhamento

        Dim xFont1 As iTextSharp.text.Font = FontFactory.GetFont(byFonte, byTamanho, byTipo)
        Dim xParagrafo As New iTextSharp.text.Paragraph(byTexto, xFont1)
        xParagrafo.Alignment = byAlinhamento
        xParagrafo.Leading = 0
        xParagrafo.MultipliedLeading = byEspacoEntreLinhas

        xPDFCol.Indent = byIndentar
        If byMultiline = True Then
            xPDFCol.AddElement(xParagrafo)
        Else
            xPDFCol.AddText(xParagrafo)
        End If

        xPDFCol.Go()

    End Sub

    ''' <summary>
    ''' The image is converted through ImagemPDF as PNG and placed with its lower-left corner at (x,
    ''' y). byScala is a percentage, so 100 keeps its natural size.
    ''' </summary>
    Public Sub PDFImagem(ByVal x As Single, ByVal y As Single, ByVal byImagem As System.Drawing.Image, Optional ByVal byScala As Integer = 100)

        Dim xPDFContent As PdfContentByte = fPDFWriter.DirectContent
        Dim xImagem As iTextSharp.text.Image

        xImagem = ImagemPDF(byImagem, System.Drawing.Imaging.ImageFormat.Png)

        xImagem.SetAbsolutePosition(x, y)
        xImagem.ScalePercent(byScala)
        xPDFContent.AddImage(xImagem)

    End Sub

    ''' <summary>
    ''' Draws only a black outline 0.5 wide, from lower-left (x, y) with width w and height h.
    ''' </summary>
    Public Sub PDFRetangulo(ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single)

        Dim xPDFContent As PdfContentByte = fPDFWriter.DirectContent

        xPDFContent.SetLineWidth(0.5)
        xPDFContent.SetGrayStroke(0)
        xPDFContent.Rectangle(x, y, w, h)
        xPDFContent.Stroke()

    End Sub

    ''' <summary>
    ''' A zero xTo or yTo means "same as the start". PDFLinha(x, y, x2) draws a horizontal line and
    ''' PDFLinha(x, y, , y2) draws a vertical one. An end coordinate of exactly 0 therefore cannot
    ''' be requested.
    ''' </summary>
    Public Sub PDFLinha(ByVal x As Single, ByVal y As Single, Optional ByVal xTo As Single = 0, Optional ByVal yTo As Single = 0, Optional ByVal byPontilhado As Boolean = False)

        Dim xPDFContent As PdfContentByte = fPDFWriter.DirectContent

        If yTo = 0 Then yTo = y
        If xTo = 0 Then xTo = x

        xPDFContent.SetLineWidth(0.5)
        xPDFContent.SetGrayStroke(0)
        xPDFContent.MoveTo(x, y)
        xPDFContent.LineTo(xTo, yTo)
        ' The dash is set before Stroke so it applies to this path. It is reset afterwards so
        ' later strokes are solid.
        If byPontilhado = True Then xPDFContent.SetLineDash(1, 1)
        xPDFContent.Stroke()
        If byPontilhado = True Then xPDFContent.SetLineDash(0)

    End Sub

    ''' <summary>
    ''' Cuts the value to byTamanho characters and pads it with spaces. "N" pads on the left, in any
    ''' letter case. For example, ("123", 6, "N") gives "   123" and ("ABCDEFGH", 5, "T") gives
    ''' "ABCDE". DBNull becomes all spaces.
    ''' </summary>
    Public Function CFixo(ByVal byValor As Object, ByVal byTamanho As Integer, ByVal byTipo_T_N As String) As String

        If IsDBNull(byValor) Then byValor = ""

        Dim xRetorno As String
        Dim xValor As String

        xValor = Mid(byValor, 1, byTamanho)

        If byTipo_T_N = "N" Then
            xRetorno = Space(byTamanho - Len(xValor)) & xValor
        Else
            xRetorno = xValor & Space(byTamanho - Len(xValor))
        End If

        CFixo = xRetorno

    End Function

    ''' <summary>
    ''' Each CRLF-separated line that fits is drawn as is. Longer lines are wrapped word by word.
    ''' byPosicaoY is ByRef, so the caller gets back the Y position after the last drawn line. For
    ''' example, with a limit of 10, "aaaa bbbb cccc" draws "aaaa bbbb" and then "cccc".
    ''' </summary>
    Private Sub QuebraLinha(ByVal byPosicaoX As Integer, ByRef byPosicaoY As Integer, ByVal byFonte As String, ByVal byTamanho As Single, ByVal byAlinhamento As Integer, ByVal byTipo As Integer, ByVal byTexto As String, ByVal byQtdeCaracteresLinha As Integer, ByVal byEspacamentoEntreLinhas As Integer)

        Dim xArray() As String
        Dim xArrayLinha() As String
        Dim xLen As Long = 1
        Dim xStringComEspaco As String = ""
        Dim xX As Integer

        xArray = Split(byTexto, vbCrLf)

        For xX = 0 To UBound(xArray)

            If Len(xArray(xX)) <= byQtdeCaracteresLinha Then
                PDFTexto(byPosicaoX, byPosicaoY, byFonte, byTamanho, byAlinhamento, byTipo, xArray(xX))
                byPosicaoY = byPosicaoY - byEspacamentoEntreLinhas
            Else
                xStringComEspaco = ""
                xArrayLinha = Split(xArray(xX), " ")
                For xY = 0 To UBound(xArrayLinha)
                    ' And binds tighter than Or, so this reads as (line empty And word fits) Or
                    ' (line plus space plus word fits).
                    If xStringComEspaco = "" And Len(xArrayLinha(xY)) <= byQtdeCaracteresLinha Or
                       Len(xStringComEspaco & " " & xArrayLinha(xY)) <= byQtdeCaracteresLinha Then
                        If xStringComEspaco <> "" Then
                            xStringComEspaco = xStringComEspaco & " "
                        End If
                        xStringComEspaco = xStringComEspaco & xArrayLinha(xY)
                    Else
                        If xStringComEspaco = "" Then
                            xLen = 1
                            Do While True
                                ' A word longer than the limit is drawn in full-width chunks while
                                ' the remaining tail is still too long. For example, a
                                ' 25-character word with a limit of 10 draws characters 1-10 and
                                ' 11-20, and keeps 21-25 to start the next line.
                                If Len(Mid(xArrayLinha(xY), xLen, Len(xArrayLinha(xY)))) <= byQtdeCaracteresLinha Then Exit Do
                                PDFTexto(byPosicaoX, byPosicaoY, byFonte, byTamanho, byAlinhamento, byTipo, Mid(xArrayLinha(xY), xLen, byQtdeCaracteresLinha))
                                byPosicaoY = byPosicaoY - byEspacamentoEntreLinhas
                                xLen = xLen + byQtdeCaracteresLinha
                            Loop

                            xStringComEspaco = Mid(xArrayLinha(xY), xLen, Len(xArrayLinha(xY)))
                        Else
                            PDFTexto(byPosicaoX, byPosicaoY, byFonte, byTamanho, byAlinhamento, byTipo, xStringComEspaco)
                            byPosicaoY = byPosicaoY - byEspacamentoEntreLinhas
                            xStringComEspaco = ""
                            ' Stepping the loop variable back retries the word that did not fit,
                            ' now against an empty line.
                            xY = xY - 1
                        End If
                    End If
                Next

                ' Draws what is left of this source line before the next CRLF-separated line
                ' begins.
                If xStringComEspaco <> "" Then
                    PDFTexto(byPosicaoX, byPosicaoY, byFonte, byTamanho, byAlinhamento, byTipo, xStringComEspaco)
                    byPosicaoY = byPosicaoY - byEspacamentoEntreLinhas
                    xStringComEspaco = ""
                End If

            End If

        Next

        If xStringComEspaco <> "" Then
            PDFTexto(byPosicaoX, byPosicaoY, byFonte, byTamanho, byAlinhamento, byTipo, xStringComEspaco)
            byPosicaoY = byPosicaoY - byEspacamentoEntreLinhas
        End If

    End Sub

    ''' <summary>
    ''' Removes the first piece from byTexto, which is ByRef, and returns it. With the asterisk
    ''' option, a "**" within the limit forces a break just after it, and " ** " is removed from the
    ''' returned piece. For example, "ABC ** DEF GHI" with byTamanho 10 returns "ABC" and leaves
    ''' "DEF GHI". Otherwise the break falls at the last space within byTamanho, or is a hard cut if
    ''' there is none.
    ''' </summary>
    Public Function ProcuraBrancoTexto(ByRef byTexto As String, ByVal byTamanho As Long, Optional ByVal byReplaceAsteriscosPorEnter As Boolean = True) As String

        Dim xRetorno As String
        Dim xPos As Long

        If byReplaceAsteriscosPorEnter Then
            xPos = InStr(1, byTexto, "**")
            If xPos > byTamanho Or xPos = 0 Then
                xPos = InStrRev(byTexto, " ", byTamanho)
            Else
                xPos = xPos + 2
            End If
            If xPos = 0 Then
                'NÃO ACHOU BRANCO
                xRetorno = Replace(Mid(byTexto, 1, byTamanho), " ** ", "")
                byTexto = Mid(byTexto, byTamanho + 1)
            Else
                xRetorno = Replace(Mid(byTexto, 1, xPos), " ** ", "")
                byTexto = Mid(byTexto, xPos + 1)
            End If
            ' Ensures the caller receives an empty string rather than Nothing.
            If xRetorno Is Nothing Then xRetorno = ""
        Else
            ' xPos is still 0 in this branch, so the break is always at the last space within
            ' byTamanho. For example, "HELLO WORLD" with 8 returns "HELLO" and leaves "WORLD".
            If xPos > byTamanho Or xPos = 0 Then
                xPos = InStrRev(byTexto, " ", byTamanho)
            Else
                xPos = xPos + 2
            End If
            If xPos = 0 Then
                'NÃO ACHOU BRANCO
                xRetorno = Trim(Mid(byTexto, 1, byTamanho))
                byTexto = Mid(byTexto, byTamanho + 1)
            Else
                xRetorno = Trim(Mid(byTexto, 1, xPos))
                byTexto = Mid(byTexto, xPos + 1)
            End If
            If xRetorno Is Nothing Then xRetorno = ""
        End If

        ProcuraBrancoTexto = xRetorno

    End Function


End Class
