''' <summary>
''' Query result holding processing metadata, the note XML string, the access key and the list of
''' attached events.
''' </summary>
Public Class RetornoConsulta
	Public Property dataHoraProcessamento As String
	Public Property tipoAmbiente As Integer
	Public Property versaoAplicativo As String
	Public Property nfseXmlGZipB64 As String
	Public Property chaveAcesso As String

	Public Property eventos As List(Of Eventos)
End Class
