Imports iTextSharp.text
Public Class EtiquetaMeiaFolhaA4
    Inherits Etiqueta

    Public Sub New()
        ' Half the A4 width at full height: 297.5 x 842 points.
        MyBase.New(PageSize.A4.Width / 2, PageSize.A4.Height)
    End Sub


End Class
