''' <summary>
''' Builder for the A6 label, one per sheet: the rows of MontaEtiquetaMeiaFolhaA4, in call order, on
''' an EtiquetaA6.
''' </summary>
Public Class MontaEtiquetaA6
    Inherits MontaEtiquetaMeiaFolhaA4

    Public Sub New()
        MyBase.New(New EtiquetaA6())
    End Sub
End Class
