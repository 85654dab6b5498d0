''' <summary>
''' Holds a processing message's code, description, complement, raw content and optional parameters.
''' </summary>
Public Class MensagemProcessamento

    Public Property Mensagem As Object
    Public Property Parametros As ArraySegment(Of String)?
    Public Property Codigo As String
    Public Property Descricao As String
    Public Property Complemento As String
End Class
