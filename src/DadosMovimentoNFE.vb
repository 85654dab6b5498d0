''' <summary>
''' Property bag pairing a Long client code with an Integer status.
''' </summary>
Public Class DadosMovimentoNFE
    Public Property CodigoCliente As Long
    Public Property Status As Integer
End Class
