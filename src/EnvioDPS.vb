''' <summary>
''' Request body carrying the DPS XML as one string.
''' </summary>
Public Class EnvioDPS
    Property dpsXmlGZipB64 As String
End Class
