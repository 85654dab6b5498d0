''' <summary>
''' Issuer and recipient company data; the recipient adds separate delivery data.
''' </summary>
Public Class DadosEmitenteNFE
    Inherits DadosEmpresa

End Class


Public Class DadosDestinatarioNFE
    Inherits DadosEmpresa

    Public Property DadosEntrega As DadosEmpresa
End Class
