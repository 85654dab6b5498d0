''' <summary>
''' One item of the note as XmlNFE reads it: the texts of cProd, xProd, uCom, qCom, vProd and the
''' first lot number.
''' </summary>
Public Class DadosItemNFE
    Public Property Codigo As String
    Public Property Descricao As String
    Public Property Unidade As String
    Public Property Quantidade As String
    Public Property Valor As String
    Public Property Lote As String
End Class
