''' <summary>
''' Public-field record for a party: Nome, Documento, IE and a DadosEndereco.
''' </summary>
Public Class DadosEmpresa
    Public Nome As String
    Public Documento As String
    Public IE As String
    Public Endereco As DadosEndereco

End Class
