''' <summary>
''' Event submission result with environment, version, time, event XML string and error messages.
''' </summary>
Public Class RetornoEvento
    Property tipoAmbiente As Integer
    Property versaoAplicativo As String
    Property dataHoraProcessamento As String
    Property eventoXmlGZipB64 As String
    Property erro As List(Of MensagemProcessamento)

End Class
