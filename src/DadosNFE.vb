''' <summary>
''' Result of RetornaDadosNfeXml: the infNFe version and the digits-only key.
''' </summary>
Public Class DadosNFE
    Public Property Versao As String
    Public Property Chave As String
End Class
