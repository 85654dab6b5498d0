' Groups the parts of one note and decides whether it needs a defined customer; Option Compare
' Text makes the name test below ignore case.
Option Compare Text

Public Class DadosNota
    Public Property NFE As DadosNFE
    Public Property Protocolo As DadosProtocoloNFE
    Public Property Identificacao As DadosIdentificacaoNFE
    Public Property Emitente As DadosEmitenteNFE
    Public Property Destinatario As DadosDestinatarioNFE
    Public Property Volume As DadosVolumeNFE
    Public Property Itens As List(Of DadosItemNFE)
    Public Property ValorTotal As Double
    Public Property Movimento As DadosMovimentoNFE



    ''' <summary>
    ''' True only outside homologation, for non-mirror notes whose recipient name differs from the
    ''' homologation placeholder; Identificacao and Destinatario must be set.
    ''' </summary>
    Public Function NotaSemClienteDefinido() As Boolean

        If Me.Identificacao.Ambiente <> AmbienteNFE.Homologacao AndAlso Not Me.Identificacao.Espelho AndAlso Me.Destinatario.Nome <> "NF-E EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL" Then
            Return True
        End If

        Return False

    End Function
End Class
