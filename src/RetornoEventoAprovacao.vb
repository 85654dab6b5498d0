''' <summary>
''' Plain properties for an environment type, version, processing timestamp and an erro message.
''' </summary>
Public Class RetornoEventoAprovacao

    Public Property tipoAmbiente As Integer

    Public Property versaoAplicativo As String

    Public Property dataHoraProcessamento As String

    Public Property erro As MensagemProcessamento

End Class
