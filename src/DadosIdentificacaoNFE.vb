''' <summary>
''' Number, series, type, environment and mirror flag that identify one note.
''' </summary>
Public Class DadosIdentificacaoNFE
    Public Property Numero As String
    Public Property Serie As String
    Public Property Tipo As String
    Public Property Ambiente As AmbienteNFE
    Public Property Espelho As Boolean
End Class
