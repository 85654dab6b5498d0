Imports iTextSharp.text.pdf

''' <summary>
''' Builder for the A6 label, one per sheet. Each Add call appends one row to a single-column table,
''' in call order, as MontaEtiquetaMeiaFolhaA4 does for the half sheet.
''' </summary>
Public Class MontaEtiquetaA6
    Implements IDanfeEtiquetaBuilder

    Private _etiqueta As Etiqueta
    Private _conteudo As PdfPTable

    Public Sub New()
        _etiqueta = New EtiquetaA6()

        ' The sections are locked to LarguraMaximaElemento, so the rows hold them without padding.
        _conteudo = New PdfPTable(1) With {
                .TotalWidth = _etiqueta.LarguraMaximaElemento,
                .LockedWidth = True
            }
        _conteudo.DefaultCell.Border = 0
        _conteudo.DefaultCell.Padding = 0
    End Sub

    Public Sub AddTitulo() Implements IDanfeEtiquetaBuilder.AddTitulo
        _conteudo.AddCell(MontaEtiqueta.MontaTitulo(_etiqueta))
    End Sub

    Public Sub AddChaveDeAcesso(chave As String) Implements IDanfeEtiquetaBuilder.AddChaveDeAcesso
        _conteudo.AddCell(MontaEtiqueta.MontaChaveDeAcesso(_etiqueta, chave))
    End Sub

    Public Sub AddProtocolo(tipoNF As String, numeroNF As String, serieNF As String, protocolo As String, protDataHora As String) Implements IDanfeEtiquetaBuilder.AddProtocolo
        _conteudo.AddCell(MontaEtiqueta.MontaProtocolo(_etiqueta, tipoNF, numeroNF, serieNF, protocolo, protDataHora))
    End Sub

    Public Sub AddEmitente(usarLogo As Boolean, logo As iTextSharp.text.Image, emitente As DadosEmitenteNFE) Implements IDanfeEtiquetaBuilder.AddEmitente
        _conteudo.AddCell(MontaEtiqueta.MontaEmitente(_etiqueta, usarLogo, logo, emitente))
    End Sub

    ''' <summary>
    ''' When reduzido is True, nothing is added (the reduced sections are empty in MontaEtiqueta).
    ''' </summary>
    Public Sub AddDestinatario(reduzido As Boolean, itens As Boolean, destinatario As DadosDestinatarioNFE, valorTotal As Double) Implements IDanfeEtiquetaBuilder.AddDestinatario
        If reduzido Then Exit Sub

        If itens Then
            _conteudo.AddCell(MontaEtiqueta.MontaDestinatarioComItens(_etiqueta, destinatario, valorTotal))
        Else
            _conteudo.AddCell(MontaEtiqueta.MontaDestinatario(_etiqueta, destinatario))
        End If
    End Sub

    Public Sub AddItens() Implements IDanfeEtiquetaBuilder.AddItens
    End Sub

    Public Function Build() As Etiqueta Implements IDanfeEtiquetaBuilder.Build
        _etiqueta.AddCorpo(_conteudo)
        Return _etiqueta
    End Function
End Class
