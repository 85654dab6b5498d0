Imports iTextSharp.text
Public Class EtiquetaMeiaFolhaA4
    Inherits Etiqueta

    Public Sub New()
        ' Half the A4 width at full height: 297.5 x 842 points.
        MyBase.New(PageSize.A4.Width / 2, PageSize.A4.Height, 0, 0)
    End Sub

    Public Overrides Sub AddCorpo(body As IElement)
        ' Main is rebuilt on every call, so only the latest body is kept, in one column locked to
        ' Largura.
        Main = New pdf.PdfPTable(1) With {.TotalWidth = Largura, .LockedWidth = True}
        Main.DefaultCell.Border = 0
        ' DefaultCell settings don't apply to a cell added as a PdfPCell, so this cell clears its
        ' own border.
        Dim lCelula As New pdf.PdfPCell With {.Border = 0}
        lCelula.AddElement(body)
        Main.AddCell(lCelula)
    End Sub
End Class
