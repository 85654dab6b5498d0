''' <summary>
''' Request body carrying an event registration request as one string.
''' </summary>
Public Class EnvioEvento
    Property pedidoRegistroEventoXmlGZipB64 As String
End Class
