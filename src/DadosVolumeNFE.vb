''' <summary>
''' Volume data for a note, holding only the package count.
''' </summary>
Public Class DadosVolumeNFE
    Public Property Quantidade As Integer
End Class
