''' <summary>
''' DPS submission result with environment, version, time, DPS id, access key, note XML string and
''' processing errors.
''' </summary>
Public Class RetornoDPS
    Property tipoAmbiente As Integer
    Property versaoAplicativo As String
    Property dataHoraProcessamento As String
    Property idDps As String
    Property chaveAcesso As String
    Property nfseXmlGZipB64 As String
    Property erros As List(Of MensagemProcessamento)

End Class
