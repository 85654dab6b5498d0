' Holds a DFe processing result: its status, the batch of returned items, alert and error
' messages, the environment type, the application version and the processing time.
Imports System.Xml.Serialization

Public Class RetornoNFSDFE
    Public Property StatusProcessamento As String
    Public Property LoteDFe As List(Of DFeItem)
    Public Property Alertas As List(Of MensagemProcessamento)
    Public Property Erros As List(Of MensagemProcessamento)

    Public Property TipoAmbiente As String
    Public Property VersaoAplicativo As String
    Public Property DataHoraProcessamento As DateTime
End Class
