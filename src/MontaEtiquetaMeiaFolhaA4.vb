' Assembles a half-A4 portrait simplified DANFe label by stacking the sections from MontaEtiqueta
' as rows of one column. Each Add call appends its row immediately, so rows appear in the order
' the caller invokes them. Build hands the accumulated table to the label through AddCorpo and
' returns the same Etiqueta instance the constructor received.
Imports iTextSharp.text.pdf

Public Class MontaEtiquetaMeiaFolhaA4
    Implements IDanfeEtiquetaBuilder

    ''' <summary>
    ''' Read by every Add call for the section width, and returned by Build.
    ''' </summary>
    Private _etiqueta As Etiqueta
    Private _halfPageContent As PdfPTable

    Public Sub New()
        Me.New(New EtiquetaMeiaFolhaRetratoA4())
    End Sub

    ''' <summary>
    ''' The same rows on another label (MontaEtiquetaA6).
    ''' </summary>
    Protected Sub New(etiqueta As Etiqueta)

        _etiqueta = etiqueta

        ' As wide as the sections (LarguraMaximaElemento), so the content stays inside its half of
        ' the sheet; the rows hold the framed sections without frames of their own.
        _halfPageContent = New PdfPTable(1) With {
                .TotalWidth = _etiqueta.LarguraMaximaElemento,
                .LockedWidth = True
            }
        _halfPageContent.DefaultCell.Border = 0
        _halfPageContent.DefaultCell.Padding = 0

    End Sub

    Public Sub AddTitulo() Implements IDanfeEtiquetaBuilder.AddTitulo

        _halfPageContent.AddCell(MontaEtiqueta.MontaTitulo(_etiqueta))

    End Sub

    Public Sub AddChaveDeAcesso(chave As String) Implements IDanfeEtiquetaBuilder.AddChaveDeAcesso
        _halfPageContent.AddCell(MontaEtiqueta.MontaChaveDeAcesso(_etiqueta, chave))
    End Sub

    Public Sub AddProtocolo(tipoNF As String, numeroNF As String, serieNF As String, protocolo As String, protDataHora As String) Implements IDanfeEtiquetaBuilder.AddProtocolo
        _halfPageContent.AddCell(MontaEtiqueta.MontaProtocolo(_etiqueta, tipoNF, numeroNF, serieNF, protocolo, protDataHora))
    End Sub

    Public Sub AddEmitente(usarLogo As Boolean, logo As iTextSharp.text.Image, emitente As DadosEmitenteNFE) Implements IDanfeEtiquetaBuilder.AddEmitente
        _halfPageContent.AddCell(MontaEtiqueta.MontaEmitente(_etiqueta, usarLogo, logo, emitente))
    End Sub

    ''' <summary>
    ''' When reduzido is True the call returns without adding a row; otherwise itens chooses the
    ''' variant with the Quantidades and Valor Total block, the only one that uses valorTotal.
    ''' </summary>
    Public Sub AddDestinatario(reduzido As Boolean, itens As Boolean, destinatario As DadosDestinatarioNFE, valorTotal As Double) Implements IDanfeEtiquetaBuilder.AddDestinatario
        If reduzido Then Exit Sub

        If itens Then
            _halfPageContent.AddCell(MontaEtiqueta.MontaDestinatarioComItens(_etiqueta, destinatario, valorTotal))
        Else
            _halfPageContent.AddCell(MontaEtiqueta.MontaDestinatario(_etiqueta, destinatario))
        End If
    End Sub

    Public Sub AddItens() Implements IDanfeEtiquetaBuilder.AddItens
    End Sub

    ''' <summary>
    ''' Each call passes the same table to AddCorpo, so calling Build twice hands it over twice.
    ''' </summary>
    Public Function Build() As Etiqueta Implements IDanfeEtiquetaBuilder.Build
        _etiqueta.AddCorpo(_halfPageContent)
        Return _etiqueta
    End Function
End Class
