''' <summary>
''' Plain properties for an environment type, version, timestamp, access key and nfseXmlGZipB64
''' text.
''' </summary>
Public Class RetornoDANFSE

    Public Property tipoAmbiente As Integer

    Public Property versaoAplicativo As String

    Public Property dataHoraProcessamento As String

    Public Property chaveAcesso As String

    Public Property nfseXmlGZipB64 As String

End Class
