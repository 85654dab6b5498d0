''' <summary>
''' Address record whose CEP and Fone hold already-formatted display strings.
''' </summary>
Public Class DadosEndereco
    Public Endereco As String
    Public Cidade As String
    Public UF As String
    Public CEP As String
    Public Fone As String
End Class
