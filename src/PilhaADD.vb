' Records image, text and line drawing calls as entries in a list, then replays them one at a time
' onto a GDI+ print page (pintaLinha) or into an iTextSharp PDF (pintaLinhaPDF). Both replay paths
' share the cursor posLinha, the page counter pagina and the vertical offset descontaPagina, so
' Clear or Reset should run before each replay pass. The caller calls a replay method repeatedly
' while posLinha is below Pilha.Count. A False result means a page break happened and the same
' entry is still waiting to be drawn on the new page.
Option Compare Text
Imports iTextSharp.text
Imports iTextSharp.text.pdf
''' <summary>
''' One recorded drawing call. An image uses Image, x, y, Width and Height; text uses s, font,
''' Brush, x, y and format; a line uses pen, X1, X2 and y2.
''' </summary>
Public Class Pilha
    Private _y2 As Single
    Public Property Image As System.Drawing.Image
    Public Property x As Single
    Public Property y As Single
    Public Property X1 As Single
    Public Property y1 As Single
    Public Property X2 As Single
    Public Property y2 As Single
        Get
            Return _y2
        End Get
        Set(ByVal value As Single)
            _y2 = value
            _y = value
        End Set
    End Property
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property s As String
    Public Property font As System.Drawing.Font
    Public Property Brush As System.Drawing.Brush
    Public Property format As System.Drawing.StringFormat
    Public Property pen As System.Drawing.Pen
End Class
Class PilhaADD
    Public Pilha As New List(Of Pilha)
    ''' <summary>
    ''' Index of the next entry to replay. The replay methods advance it only after drawing.
    ''' </summary>
    Public posLinha As Long = 0
    Public maxHeight As Single = 0
    Public pagina As Single = 0
    ''' <summary>
    ''' Subtracted from each stored y so that positions become relative to the current page.
    ''' </summary>
    Public descontaPagina As Single = 0
    Private fPDFWriter As PdfWriter
    Private fPDF As New Document
    Sub New(ByVal byPDFWriter As PdfWriter, ByVal byPDF As Document)
        fPDFWriter = byPDFWriter
        fPDF = byPDF
    End Sub
    ''' <summary>
    ''' Draws the entry at posLinha onto the print page, or starts a new page if the entry would
    ''' pass maxHeight.
    ''' </summary>
    Public Function pintaLinha(ByVal Relatorio As System.Drawing.Printing.PrintPageEventArgs) As Boolean
        Dim y As Single = Pilha(posLinha).y - descontaPagina
        ' Only DrawImage sets Height, so text and line entries overflow only when y itself passes
        ' maxHeight.
        If (Pilha(posLinha).Height + y > maxHeight) Then
            pagina = pagina + 1
            Relatorio.HasMorePages = True
            fPDF.NewPage()
            ' Together, the two adjustments below always leave descontaPagina equal to the entry's
            ' own y. For example, with maxHeight 1000, pagina going to 2 and y 1050: the value is
            ' first 1000, then 1000 + 50 = 1050. The entry is therefore drawn at the top of the
            ' new page.
            descontaPagina = maxHeight * (pagina - 1)
            If Pilha(posLinha).y - descontaPagina < 0 Then
                descontaPagina = maxHeight * (pagina - 1) + (Pilha(posLinha).y - descontaPagina)
            End If
            If Pilha(posLinha).y - descontaPagina > 0 Then
                descontaPagina = maxHeight * (pagina - 1) + (Pilha(posLinha).y - descontaPagina)
            End If
            ' The entry is not consumed here, so the next call draws it with the new offset.
            Return False
        Else
            If Not Pilha(posLinha).Image Is Nothing Then
                Relatorio.Graphics.DrawImage(Pilha(posLinha).Image, Pilha(posLinha).x, y, Pilha(posLinha).Width, Pilha(posLinha).Height)
            End If
            If Pilha(posLinha).s <> "" Then
                Relatorio.Graphics.DrawString(Pilha(posLinha).s, Pilha(posLinha).font, Pilha(posLinha).Brush, Pilha(posLinha).x, y, Pilha(posLinha).format)
            End If
            If Not Pilha(posLinha).pen Is Nothing Then
                Relatorio.Graphics.DrawLine(Pilha(posLinha).pen, Pilha(posLinha).X1, y, Pilha(posLinha).X2, y)
            End If
            posLinha = posLinha + 1
            Return True
        End If
    End Function
    ''' <summary>
    ''' Does the same as pintaLinha but writes to the PDF's direct content. Every coordinate is
    ''' divided by v, and y is flipped because PDF y grows upward from the page bottom.
    ''' </summary>
    Public Function pintaLinhaPDF() As Boolean
        Dim v As Single = 1.35
        Dim y As Single = Pilha(posLinha).y - descontaPagina
        If (Pilha(posLinha).Height + y > maxHeight) Then
            pagina = pagina + 1
            fPDF.NewPage()
            descontaPagina = maxHeight * (pagina - 1)
            If Pilha(posLinha).y - descontaPagina < 0 Then
                descontaPagina = maxHeight * (pagina - 1) + (Pilha(posLinha).y - descontaPagina)
            End If
            If Pilha(posLinha).y - descontaPagina > 0 Then
                descontaPagina = maxHeight * (pagina - 1) + (Pilha(posLinha).y - descontaPagina)
            End If
            Return False
        Else
            Dim x1 As Single = Pilha(posLinha).x / v
            Dim y1 As Single = y / v
            Dim ph As Integer = fPDF.PageSize.Height
            If Not Pilha(posLinha).Image Is Nothing Then
                Dim cb As PdfContentByte = fPDFWriter.DirectContent
                Dim img As iTextSharp.text.Image = ImagemPDF(Pilha(posLinha).Image, System.Drawing.Imaging.ImageFormat.Png)
                ' The absolute position is the image's bottom-left corner. For example, with a
                ' page height of 842, Height 135 and y 270, the corner is at 842 - 100 - 200 =
                ' 542.
                img.SetAbsolutePosition(x1, ph - Pilha(posLinha).Height / v - y1)
                img.ScaleAbsolute(Pilha(posLinha).Width / v, Pilha(posLinha).Height / v)
                cb.AddImage(img)
            End If

            If Pilha(posLinha).s <> "" Then
                Dim cb As PdfContentByte = fPDFWriter.DirectContent
                cb.BeginText()
                Dim FonteVar As iTextSharp.text.Font
                ' Bold text uses one embedded font resource and other text uses another, both
                ' encoded as CP1252.
                If Pilha(posLinha).font.Bold Then
                    Dim _monoBold() As Byte = My.Resources.nk57_monospace_cd_eb

                    Dim basefontBold As BaseFont = BaseFont.CreateFont("nk57_monospace_cd_eb.ttf", BaseFont.CP1252, BaseFont.EMBEDDED, BaseFont.CACHED, _monoBold, Nothing)
                    FonteVar = New iTextSharp.text.Font(basefontBold)
                Else
                    Dim _mono() As Byte = My.Resources.nk57_monospace_cd_sb

                    Dim fonteBase As BaseFont = BaseFont.CreateFont("nk57-monospace-cd-sb.ttf", BaseFont.CP1252, BaseFont.EMBEDDED, BaseFont.CACHED, _mono, Nothing)
                    FonteVar = New iTextSharp.text.Font(fonteBase)
                End If
                ' The font size is passed without dividing by v, but the baseline below is lowered
                ' by Size / v.
                cb.SetFontAndSize(FonteVar.BaseFont, Pilha(posLinha).font.Size)
                If Pilha(posLinha).format.Alignment = System.Drawing.StringAlignment.Center Then
                    ' Center, Far and Near map to centered, right and left alignment around the
                    ' same x1. Any other alignment draws no text.
                    cb.ShowTextAligned(PdfContentByte.ALIGN_CENTER, Pilha(posLinha).s, x1, ph - y1 - Pilha(posLinha).font.Size / v, 0)
                End If
                If Pilha(posLinha).format.Alignment = System.Drawing.StringAlignment.Far Then
                    cb.ShowTextAligned(PdfContentByte.ALIGN_RIGHT, Pilha(posLinha).s, x1, ph - y1 - Pilha(posLinha).font.Size / v, 0)
                End If
                If Pilha(posLinha).format.Alignment = System.Drawing.StringAlignment.Near Then
                    cb.ShowTextAligned(PdfContentByte.ALIGN_LEFT, Pilha(posLinha).s, x1, ph - y1 - Pilha(posLinha).font.Size / v, 0)
                End If
                cb.EndText()
            End If
            If Not Pilha(posLinha).pen Is Nothing Then
                Dim cb As PdfContentByte = fPDFWriter.DirectContent
                ' Every line is stroked 0.5 wide in black, whatever the recorded pen is.
                cb.SetLineWidth(0.5)
                cb.SetGrayStroke(0)
                cb.MoveTo(Pilha(posLinha).X1 / v, ph - y1)
                cb.LineTo(Pilha(posLinha).X2 / v, ph - y1)
                cb.Stroke()
            End If
            posLinha = posLinha + 1
            Return True
        End If
    End Function
    Sub DrawImage(ByVal Image As System.Drawing.Image, ByVal x As Integer, ByVal y As Integer, ByVal Width As Integer, ByVal Height As Integer)
        Pilha.Add(New Pilha() With {.Image = Image, .x = x, .y = y, .Width = Width, .Height = Height})
    End Sub
    Sub DrawString(ByVal s As String, ByVal font As System.Drawing.Font, ByVal brush As System.Drawing.Brush, ByVal x As Single, ByVal y As Single, ByVal format As System.Drawing.StringFormat)
        Pilha.Add(New Pilha() With {.s = s, .font = font, .Brush = brush, .x = x, .y = y, .format = format})

    End Sub
    Sub DrawLine(ByVal pen As System.Drawing.Pen, ByVal X1 As Single, ByVal y1 As Single, ByVal X2 As Single, ByVal y2 As Single)
        ' Through the y2 setter, y ends up equal to y2.
        Pilha.Add(New Pilha() With {.pen = pen, .X1 = X1, .y1 = y1, .X2 = X2, .y2 = y2})

    End Sub
    ''' <summary>
    ''' Drops all entries and rewinds. Reset keeps the entries, so the same list can be replayed
    ''' again, for example once for printing and once for the PDF.
    ''' </summary>
    Sub Clear()
        Pilha.Clear()
        posLinha = 0
        pagina = 1
        descontaPagina = 0
    End Sub
    Sub Reset()
        posLinha = 0
        pagina = 1
        descontaPagina = 0
    End Sub
End Class
