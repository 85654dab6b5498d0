''' <summary>
''' Protocol number and receipt time as "dd/MM/yyyy HH:mm:ss" text.
''' </summary>
Public Class DadosProtocoloNFE
    Public Property Protocolo As String
    Public Property DataHoraRecebimento As String

End Class
