' Builds the sections of a simplified DANFe label as iTextSharp tables. Each table is sized to the
' label's LarguraMaximaElemento with a locked width, so it fills exactly one row of the caller's
' layout. Every public function stands alone: it takes the Etiqueta for its width plus the data
' for one section and returns a finished PdfPTable, which a builder such as
' MontaEtiquetaMeiaFolhaA4 appends in order. The module-level fonts are created once and shared by
' every section. Cell borders are set as bit masks of top 1, bottom 2, left 4 and right 8.
Imports System.Drawing.Imaging
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports CentralDranolix.Net

Friend Module MontaEtiqueta

    ''' <summary>
    ''' Created once when the module is first used and reused by every call, so a change made to one
    ''' of these Font objects shows in every section built afterwards.
    ''' </summary>
    Private mFontArial8 As iTextSharp.text.Font = FontFactory.GetFont("Arial", 8)
    Private mFontArial8Bold As iTextSharp.text.Font = FontFactory.GetFont("Arial", 8, iTextSharp.text.Font.BOLD)

    Private mFontTimesNewRoman9 As iTextSharp.text.Font = FontFactory.GetFont("Times New Roman", 9)
    Private mFontTimesNewRoman9Bold As iTextSharp.text.Font = FontFactory.GetFont("Times New Roman", 9, iTextSharp.text.Font.BOLD)
    ''' <summary>
    ''' Bold 10 is the largest face here, used for the emitter and recipient names and the tipoNF
    ''' value so they stand out from the 8-point details.
    ''' </summary>
    Private mFontTimesNewRoman10Bold As iTextSharp.text.Font = FontFactory.GetFont("Times New Roman", 10, iTextSharp.text.Font.BOLD)

    ''' <summary>
    ''' Returns a one-column table holding only the centered title, with SpacingAfter adding 5
    ''' points below the table.
    ''' </summary>
    Public Function MontaTitulo(etiqueta As Etiqueta) As PdfPTable

        ' LockedWidth makes iText use TotalWidth as an absolute width rather than a percentage of
        ' the page, which is how every section in this module matches LarguraMaximaElemento.
        Dim tabelaCabecalho As New PdfPTable(1) With {
            .TotalWidth = etiqueta.LarguraMaximaElemento,
            .LockedWidth = True,
            .SpacingAfter = 5
        }

        Dim paragrafo As New iTextSharp.text.Paragraph
        paragrafo.Add(New Chunk("DANFe Simplificado - Etiqueta", mFontTimesNewRoman9Bold))
        paragrafo.Alignment = Element.ALIGN_CENTER

        Dim celula As New PdfPCell()
        ' Border 0 removes all four sides, so the title stands unframed above the framed sections.
        celula.Border = 0
        celula.AddElement(paragrafo)
        tabelaCabecalho.AddCell(celula)

        Return tabelaCabecalho

    End Function

    ''' <summary>
    ''' Stacks three rows in one column: a heading, the barcode image and the key as text, all
    ''' centered.
    ''' </summary>
    Public Function MontaChaveDeAcesso(etiqueta As Etiqueta,
                                       chaveAcesso As String) As PdfPTable

        Dim tabelaChaveAcesso As New PdfPTable(1) With {
            .TotalWidth = etiqueta.LarguraMaximaElemento,
            .LockedWidth = True
        }

        ' The helper's result for the key is converted by ImagemPDF in PNG format; the same string
        ' is printed in the last row, so the image and the digits come from one value.
        Dim codigoDeBarrasChaveAcesso As iTextSharp.text.Image = ImagemPDF(DranolixHelpers.CriaCodigoDeBarras(chaveAcesso), ImageFormat.Png)
        Dim paragrafoChaveAcesso As New iTextSharp.text.Paragraph("Chave de Acesso", mFontArial8Bold)
        paragrafoChaveAcesso.Alignment = Element.ALIGN_CENTER

        Dim celula As New PdfPCell()
        ' UseAscender makes the cell measure from the font's ascender instead of the full leading,
        ' trimming empty space above the text; most cells in this module set it.
        celula.UseAscender = True
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.AddElement(paragrafoChaveAcesso)
        tabelaChaveAcesso.AddCell(celula)

        ' The True argument fits the image to the cell width, so the barcode scales with
        ' LarguraMaximaElemento rather than keeping its pixel size.
        celula = New PdfPCell(codigoDeBarrasChaveAcesso, True)
        ' Border 13 is top, left and right with no bottom, so there is no line between the barcode
        ' and the key text below it.
        celula.Border = 13
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.UseAscender = True
        tabelaChaveAcesso.AddCell(celula)


        ' The key is printed exactly as passed, with no grouping or spacing of its digits.
        Dim valorChaveAcesso As New Paragraph(chaveAcesso, mFontArial8)
        valorChaveAcesso.Alignment = Element.ALIGN_CENTER

        celula = New PdfPCell()
        ' Border 14 is bottom, left and right with no top, closing the box that the barcode cell
        ' opened.
        celula.Border = 14
        celula.UseAscender = True
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.AddElement(valorChaveAcesso)
        tabelaChaveAcesso.AddCell(celula)

        Return tabelaChaveAcesso

    End Function

#Region "Protocolo"

    ''' <summary>
    ''' Builds one row of four cells, left to right: the entry/exit legend, tipoNF on gray, the
    ''' protocol with its date and time, and the number with the series. Every value is printed as
    ''' passed, with no check or formatting here.
    ''' </summary>
    Public Function MontaProtocolo(etiqueta As Etiqueta, tipoNF As String, numeroNF As String, serieNF As String, protocolo As String, protDataHora As String) As PdfPTable

        Dim tabelaProtocolo As New PdfPTable(4)
        tabelaProtocolo.LockedWidth = True
        tabelaProtocolo.TotalWidth = etiqueta.LarguraMaximaElemento
        ' Relative widths summing to 133.2, each column taking its share of the locked total: at
        ' 266.4 points the columns get 50, 16.6, 133.2 and 66.6, so the protocol column is half
        ' the row.
        tabelaProtocolo.SetWidths(New Single() {25, 8.3, 66.6, 33.3})


        Dim paragrafo As New Paragraph
        paragrafo.Add(New Chunk("0 - Entrada", mFontArial8))
        ' A Chunk holding vbCrLf breaks the line inside the paragraph; with Leading 10, the two
        ' 8-point lines sit 10 points apart.
        paragrafo.Add(New Chunk(vbCrLf, paragrafo.Font))
        paragrafo.Add(New Chunk("1 - Saída", mFontArial8))
        paragrafo.Alignment = Element.ALIGN_CENTER
        paragrafo.Leading = 10

        Dim celula As New PdfPCell()
        celula.UseAscender = True
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.AddElement(paragrafo)
        tabelaProtocolo.AddCell(celula)

        paragrafo = New Paragraph
        ' tipoNF is shown in bold 10 on a light gray fill beside the legend; any value, including
        ' one other than 0 or 1, is printed unchanged.
        paragrafo.Add(New Chunk(tipoNF, mFontTimesNewRoman10Bold))
        paragrafo.Alignment = Element.ALIGN_CENTER

        celula = New PdfPCell()
        celula.BackgroundColor = BaseColor.LightGray
        ' PaddingTop 5 lowers the single line toward the middle of a row whose height is set by
        ' the two-line cells beside it.
        celula.PaddingTop = 5
        celula.UseAscender = True
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.AddElement(paragrafo)
        tabelaProtocolo.AddCell(celula)

        paragrafo = New Paragraph
        paragrafo.Add(New Chunk(protocolo, mFontArial8))
        paragrafo.Add(New Chunk(vbCrLf, paragrafo.Font))
        paragrafo.Add(New Chunk(protDataHora, mFontArial8))

        paragrafo.Alignment = Element.ALIGN_CENTER
        paragrafo.Leading = 10

        celula = New PdfPCell()
        celula.UseAscender = True
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.AddElement(paragrafo)
        tabelaProtocolo.AddCell(celula)

        paragrafo = New Paragraph
        ' The number and series are joined to fixed labels, with no padding or zero-fill applied
        ' here.
        paragrafo.Add(New Chunk("N° " & numeroNF, mFontArial8))
        paragrafo.Add(New Chunk(vbCrLf, paragrafo.Font))
        paragrafo.Add(New Chunk("Série: " & serieNF, mFontArial8))

        paragrafo.Alignment = Element.ALIGN_CENTER
        paragrafo.Leading = 10

        celula = New PdfPCell()
        celula.UseAscender = True
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.AddElement(paragrafo)
        tabelaProtocolo.AddCell(celula)

        Return tabelaProtocolo

    End Function

#End Region

#Region "Emitente"

    ''' <summary>
    ''' Single-column header used when no logo is shown; with one column, the details cell from
    ''' MontaEmitente already spans the full width.
    ''' </summary>
    Public Function MontaEmitenteCabecalhoSemLogo(etiqueta As Etiqueta) As PdfPTable

        Dim tabelaCabecalho As New PdfPTable(1) With {
            .TotalWidth = etiqueta.LarguraMaximaElemento,
            .LockedWidth = True
        }

        Dim paragrafo As New Paragraph("Emitente", mFontArial8Bold)
        paragrafo.Alignment = Element.ALIGN_CENTER

        Dim celula As New PdfPCell()
        celula.UseAscender = True
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.AddElement(paragrafo)
        tabelaCabecalho.AddCell(celula)

        Return tabelaCabecalho

    End Function

    ''' <summary>
    ''' Two-column header: the 'Emitente' label takes 25 of 100 parts and the logo the other 75, so
    ''' at 280 points the label gets 70 and the logo 210.
    ''' </summary>
    Public Function MontaEmitenteCabecalhoComLogo(etiqueta As Etiqueta, logo As iTextSharp.text.Image) As PdfPTable

        Dim tabelaCabecalho As New PdfPTable(2)
        tabelaCabecalho.LockedWidth = True
        tabelaCabecalho.TotalWidth = etiqueta.LarguraMaximaElemento
        tabelaCabecalho.SetWidths({25, 75})


        Dim paragrafo As New Paragraph("Emitente", mFontArial8Bold)
        paragrafo.Alignment = Element.ALIGN_CENTER

        Dim celula As New PdfPCell()
        celula.UseAscender = True
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.AddElement(paragrafo)
        tabelaCabecalho.AddCell(celula)

        ' Fit set to True scales the logo to its column, while NoWrap and middle alignment keep it
        ' centered; border 12 draws only left and right.
        celula = New PdfPCell(logo, True)
        celula.NoWrap = True
        celula.Border = 12
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.VerticalAlignment = Element.ALIGN_MIDDLE
        celula.UseAscender = True
        tabelaCabecalho.AddCell(celula)

        Return tabelaCabecalho

    End Function

    ''' <summary>
    ''' Picks the header variant from usarLogo, then appends one cell holding the name and the CNPJ,
    ''' IE, address, city, UF, CEP and phone. logo is read only when usarLogo is True.
    ''' emitente.Endereco is dereferenced for five fields, so a Nothing address stops the call with
    ''' an exception.
    ''' </summary>
    Public Function MontaEmitente(etiqueta As Etiqueta,
                                  usarLogo As Boolean,
                                  logo As iTextSharp.text.Image,
                                  emitente As DadosEmitenteNFE) As PdfPTable

        Dim tabelaEmitente As PdfPTable
        If usarLogo Then
            tabelaEmitente = MontaEmitenteCabecalhoComLogo(etiqueta, logo)
        Else
            tabelaEmitente = MontaEmitenteCabecalhoSemLogo(etiqueta)
        End If

        Dim paragrafoNome As New Paragraph
        paragrafoNome.Leading = 10
        paragrafoNome.Add(New Chunk(emitente.Nome, mFontTimesNewRoman10Bold))
        paragrafoNome.Add(New Chunk(vbCrLf, paragrafoNome.Font))
        ' ExtraParagraphSpace 0 together with the trailing vbCrLf puts the details on the line
        ' right after the name, with no added gap.
        paragrafoNome.ExtraParagraphSpace = 0

        Dim paragrafoEnderecoInscricoesEstaduais As New Paragraph
        paragrafoEnderecoInscricoesEstaduais.Leading = 10
        ' Labels use bold chunks and values plain ones, and vbCrLf chunks end the lines, giving
        ' four lines: CNPJ and IE, address, city and UF, CEP and phone.
        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk("CNPJ: ", mFontArial8Bold))
        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk(emitente.Documento, mFontArial8))
        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk("    IE: ", mFontArial8Bold))
        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk(emitente.IE & vbCrLf, mFontArial8))
        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk("ENDEREÇO: ", mFontArial8Bold))
        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk(emitente.Endereco.Endereco & vbCrLf, mFontArial8))
        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk("CIDADE: ", mFontArial8Bold))
        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk(emitente.Endereco.Cidade, mFontArial8))

        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk("    UF: ", mFontArial8Bold))
        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk(emitente.Endereco.UF & vbCrLf, mFontArial8))

        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk("CEP: ", mFontArial8Bold))
        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk(emitente.Endereco.CEP, mFontArial8))

        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk("    FONE: ", mFontArial8Bold))
        paragrafoEnderecoInscricoesEstaduais.Add(New Chunk(emitente.Endereco.Fone, mFontArial8))

        ' Border 12, left and right only, continues the header's sides downward without a line
        ' between header and details.
        Dim celula As New PdfPCell() With {
            .Border = 12
        }
        ' The header with logo has two columns; the details row spans them, or it is incomplete and
        ' not drawn.
        celula.Colspan = tabelaEmitente.NumberOfColumns
        celula.AddElement(paragrafoNome)
        celula.AddElement(paragrafoEnderecoInscricoesEstaduais)
        tabelaEmitente.AddCell(celula)

        Return tabelaEmitente

    End Function

#End Region

#Region "Destinatário"


    ''' <summary>
    ''' Returns a one-column table with a 'Destinatário' heading cell and one cell for the name and
    ''' details, laid out like the emitter block but labeled CNPJ/CPF and with no phone line.
    ''' </summary>
    Public Function MontaDestinatario(etiqueta As Etiqueta,
                                      destinatario As DadosDestinatarioNFE) As PdfPTable

        Dim tabelaGeral As New PdfPTable(1)
        tabelaGeral.TotalWidth = etiqueta.LarguraMaximaElemento
        tabelaGeral.LockedWidth = True


        Dim tabelaConteudoEsquerda As New PdfPTable(2)
        tabelaConteudoEsquerda.LockedWidth = True
        tabelaConteudoEsquerda.TotalWidth = etiqueta.LarguraMaximaElemento
        tabelaConteudoEsquerda.SetWidths({75, 25})
        tabelaConteudoEsquerda.DefaultCell.Border = 0

        Dim tabelaQuantidades As New PdfPTable(1)
        tabelaQuantidades.TotalWidth = etiqueta.LarguraMaximaElemento / 4
        tabelaQuantidades.LockedWidth = True

        Dim paragrafo As New Paragraph("Destinatário", mFontArial8Bold)
        paragrafo.Alignment = Element.ALIGN_CENTER

        Dim celula As New PdfPCell()
        ' Border 13 leaves the heading's bottom open so it joins the details cell below, which
        ' keeps the default full border.
        celula.Border = 13
        celula.UseAscender = True
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.AddElement(paragrafo)
        tabelaGeral.AddCell(celula)

        'Destinatário
        'Nome - Munícipio
        paragrafo = New Paragraph

        paragrafo.ExtraParagraphSpace = 0
        paragrafo.Add(New Chunk(destinatario.Nome, mFontTimesNewRoman10Bold))
        paragrafo.Add(New Chunk(vbCrLf, paragrafo.Font))
        ' Leading is set after the chunks are added and still applies, because the paragraph is
        ' laid out only when the cell is rendered.
        paragrafo.Leading = 10

        Dim paragrafoValor As New Paragraph
        paragrafoValor.Leading = 10

        paragrafoValor.Add(New Chunk("CNPJ/CPF: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.Documento, mFontArial8))
        paragrafoValor.Add(New Chunk("    IE: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.IE & vbCrLf, mFontArial8))

        paragrafoValor.Add(New Chunk("ENDEREÇO: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.Endereco.Endereco & vbCrLf, mFontArial8))

        paragrafoValor.Add(New Chunk("CIDADE: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.Endereco.Cidade, mFontArial8))

        paragrafoValor.Add(New Chunk("    UF: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.Endereco.UF & vbCrLf, mFontArial8))

        paragrafoValor.Add(New Chunk("CEP: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.Endereco.CEP, mFontArial8))

        celula = New PdfPCell()
        celula.AddElement(paragrafo)
        celula.AddElement(paragrafoValor)
        tabelaGeral.AddCell(celula)

        Return tabelaGeral

    End Function

    ''' <summary>
    ''' Same heading and recipient details as MontaDestinatario, followed by a quarter-width block
    ''' of Quantidades and Valor Total boxes. Details and block are stacked in one single-column
    ''' inner table, which fills one cell of the outer table below the heading.
    ''' </summary>
    Public Function MontaDestinatarioComItens(etiqueta As Etiqueta,
                                              destinatario As DadosDestinatarioNFE,
                                              valorTotal As Double) As PdfPTable

        Dim tabelaGeral As New PdfPTable(1) With {
            .TotalWidth = etiqueta.LarguraMaximaElemento,
            .LockedWidth = True
        }


        Dim tabelaConteudoEsquerda As New PdfPTable(1)
        tabelaConteudoEsquerda.LockedWidth = True
        tabelaConteudoEsquerda.TotalWidth = etiqueta.LarguraMaximaElemento
        ' DefaultCell.Border 0 governs the cell that wraps tabelaItens when it is added as a
        ' table, so only the boxes' own borders show around the items block.
        tabelaConteudoEsquerda.DefaultCell.Border = 0

        Dim tabelaItens As New PdfPTable(1)
        ' A quarter of the label width, e.g. 70 of 280 points, so the boxes form a narrow block
        ' rather than a full-width row.
        tabelaItens.TotalWidth = etiqueta.LarguraMaximaElemento / 4
        tabelaItens.LockedWidth = True

        Dim paragrafo As New Paragraph("Destinatário", mFontArial8Bold)
        paragrafo.Alignment = Element.ALIGN_CENTER

        Dim celula As New PdfPCell()
        celula.Border = 13
        celula.UseAscender = True
        celula.HorizontalAlignment = Element.ALIGN_CENTER
        celula.AddElement(paragrafo)
        tabelaGeral.AddCell(celula)

        'Destinatário
        'Nome - Munícipio
        paragrafo = New Paragraph

        paragrafo.ExtraParagraphSpace = 0
        paragrafo.Add(New Chunk(destinatario.Nome, mFontTimesNewRoman10Bold))
        paragrafo.Add(New Chunk(vbCrLf, paragrafo.Font))
        paragrafo.Leading = 10

        Dim paragrafoValor As New Paragraph
        paragrafoValor.Leading = 10

        paragrafoValor.Add(New Chunk("CNPJ/CPF: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.Documento, mFontArial8))
        paragrafoValor.Add(New Chunk("    IE: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.IE & vbCrLf, mFontArial8))

        paragrafoValor.Add(New Chunk("ENDEREÇO: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.Endereco.Endereco & vbCrLf, mFontArial8))

        paragrafoValor.Add(New Chunk("CIDADE: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.Endereco.Cidade, mFontArial8))

        paragrafoValor.Add(New Chunk("    UF: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.Endereco.UF & vbCrLf, mFontArial8))

        paragrafoValor.Add(New Chunk("CEP: ", mFontArial8Bold))
        paragrafoValor.Add(New Chunk(destinatario.Endereco.CEP, mFontArial8))

        celula = New PdfPCell()
        celula.AddElement(paragrafo)
        celula.AddElement(paragrafoValor)
        tabelaConteudoEsquerda.AddCell(celula)


        'TABELA DE ITENS
        'Quantidades
        paragrafo = New Paragraph("Quantidades", mFontArial8Bold)
        ' 1 is Element.ALIGN_CENTER, the same centering used by the named constant elsewhere in
        ' the module.
        paragrafo.Alignment = 1

        celula = New PdfPCell
        celula.UseAscender = True
        celula.HorizontalAlignment = 1
        celula.AddElement(paragrafo)
        tabelaItens.AddCell(celula)

        ' No quantity reaches this block, so the box below its heading stays blank; the
        ' recipient details are already in the cell above.
        paragrafoValor = New Paragraph(" ")
        paragrafoValor.Alignment = 1

        celula = New PdfPCell
        celula.UseAscender = True
        celula.HorizontalAlignment = 1
        celula.AddElement(paragrafoValor)
        tabelaItens.AddCell(celula)

        ' A single space rather than an empty string gives the paragraph a line of text, so the
        ' gray box has height.
        paragrafoValor = New Paragraph(" ")

        celula = New PdfPCell

        celula.BackgroundColor = BaseColor.LightGray
        celula.UseAscender = True
        celula.HorizontalAlignment = 1
        celula.AddElement(paragrafoValor)
        tabelaItens.AddCell(celula)

        paragrafo = New Paragraph("Valor Total", mFontArial8Bold)
        paragrafo.Alignment = 1

        celula = New PdfPCell
        celula.UseAscender = True
        celula.HorizontalAlignment = 1
        celula.AddElement(paragrafo)
        tabelaItens.AddCell(celula)

        ' valorTotal is joined as a Double with the current culture's default conversion, so
        ' 1234.5 prints as 'R$ 1234.5' or 'R$ 1234,5', with no thousands separator and no fixed
        ' two decimals.
        paragrafoValor = New Paragraph("R$ " & valorTotal, mFontArial8)
        paragrafoValor.Alignment = 1

        celula = New PdfPCell
        celula.UseAscender = True
        celula.HorizontalAlignment = 1
        celula.VerticalAlignment = Element.ALIGN_MIDDLE
        celula.AddElement(paragrafoValor)
        tabelaItens.AddCell(celula)

        ' Adding a table through AddCell wraps it in a cell built from DefaultCell, placing the
        ' items block on its own row below the recipient details.
        tabelaConteudoEsquerda.AddCell(tabelaItens)

        celula = New PdfPCell
        ' The inner table goes into one bordered cell of tabelaGeral, so heading and content share
        ' the outer frame, as in MontaDestinatario.
        celula.AddElement(tabelaConteudoEsquerda)
        tabelaGeral.AddCell(celula)

        Return tabelaGeral

    End Function

    Public Function MontaDestinatarioReduzido() As PdfPTable


    End Function

    Public Function MontaDestinatarioReduzidoComItens() As PdfPTable

    End Function
#End Region

End Module
