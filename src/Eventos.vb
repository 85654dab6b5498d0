''' <summary>
''' One event entry with access key, event type, request number, receipt time and XML.
''' </summary>
Public Class Eventos
    Property chaveAcesso As String
    Property tipoEvento As Long
    Property numeroPedidoRegistroEvento As Integer
    Property dataHoraRecebimento As String
    Property arquivoXml As String
End Class
