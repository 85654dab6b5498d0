' Draws the carrier and transported-volumes block of the PDFNFe page from the tables in fDS
' ("transp", "transporta", "veicTransp", "vol"), always reading only their first row.
' Transportadora works on fields shared across the partial class: fY is the running vertical
' position and moves down the page, fX moves right across each row, and fCampoComprimento holds
' the width of the box just drawn so the next box can start where it ends. The block is a small
' heading and then three rows of labelled boxes 18 points tall, each row 195 mm wide in total.
' Each box is drawn first, then its tiny caption, then the value if the data is present. Option
' Compare Text makes string comparisons in this file case-insensitive.
Option Compare Text
Imports CentralDranolix.Net
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Drawing.Imaging

Partial Public Class PDFNFe

    ''' <summary>
    ''' Expects fY to hold the bottom of the previous block on entry. It leaves fY at the bottom
    ''' edge of the volumes row, 69 points lower (12 + 21 + 18 + 18), so whatever is drawn next can
    ''' continue from there.
    ''' </summary>
    Private Sub Transportadora()

        ' The heading sits 12 points below the previous block. The first row of boxes then starts
        ' 21 points further down so that the 18-point boxes clear the heading text.
        fY = fY - 12
        fX = fMargemEsquerda
        PDFTexto(fX + 2, fY, iTextSharp.text.FontFactory.HELVETICA, 07, 0, 0, "TRANSPORTADOR/VOLUMES TRANSPORTADOS")

        fY = fY - 21
        fX = fMargemEsquerda
        ' Widths are given in millimetres and converted to points at 72/25.4 per mm, so 92 mm is
        ' about 260.8 points. Row one adds up to 92+20+20+20+10+33 = 195 mm, the same total as the
        ' other two rows.
        fCampoComprimento = Utilities.MillimetersToPoints(92)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "RAZÃO SOCIAL")
        ' The carrier table may be empty. In that case the boxes are still drawn and only the
        ' values are left out, and the same guard is repeated for every "transporta" value below.
        If fDS.Tables("transporta").Rows.Count > 0 Then
            PDFParagrafo(fX + 2, fY, fCampoComprimento - 2, 20, 0, iTextSharp.text.FontFactory.HELVETICA, 8, 0, 1, ValNull(fDS.Tables("transporta").Rows(0).Item("xNome"), ""), 0.8, False)
        End If

        ' The order of the next two lines matters. fX must move past the old width before
        ' fCampoComprimento is overwritten, or the boxes would overlap.
        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(20)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + fCampoComprimento / 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 1, 0, "FRETE POR CONTA")
        ' "transp" is read at Rows(0) with no row-count check, so it must hold a row. Each
        ' freight-mode code 0, 1, 2, 3, 4 or 9 gets its own caption, written as two 5-point lines
        ' or one 7-point line. Any other code leaves the box empty under its label.
        If fDS.Tables("transp").Rows(0).Item("modfrete") = 0 Then
            PDFTexto(fX + fCampoComprimento / 2, fY + 7, iTextSharp.text.FontFactory.HELVETICA, 5, 1, 1, "0-Contratação")
            PDFTexto(fX + fCampoComprimento / 2, fY + 2, iTextSharp.text.FontFactory.HELVETICA, 5, 1, 1, "Remetente")
        End If
        If fDS.Tables("transp").Rows(0).Item("modfrete") = 1 Then
            PDFTexto(fX + fCampoComprimento / 2, fY + 7, iTextSharp.text.FontFactory.HELVETICA, 5, 1, 1, "1-Contratação")
            PDFTexto(fX + fCampoComprimento / 2, fY + 2, iTextSharp.text.FontFactory.HELVETICA, 5, 1, 1, "Destinatário")
        End If
        If fDS.Tables("transp").Rows(0).Item("modfrete") = 2 Then
            PDFTexto(fX + fCampoComprimento / 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 07, 1, 1, "2-Terceiros")
        End If
        If fDS.Tables("transp").Rows(0).Item("modfrete") = 3 Then
            PDFTexto(fX + fCampoComprimento / 2, fY + 7, iTextSharp.text.FontFactory.HELVETICA, 5, 1, 1, "3-Próprio")
            PDFTexto(fX + fCampoComprimento / 2, fY + 2, iTextSharp.text.FontFactory.HELVETICA, 5, 1, 1, "Remetente")
        End If
        If fDS.Tables("transp").Rows(0).Item("modfrete") = 4 Then
            PDFTexto(fX + fCampoComprimento / 2, fY + 7, iTextSharp.text.FontFactory.HELVETICA, 5, 1, 1, "4-Próprio")
            PDFTexto(fX + fCampoComprimento / 2, fY + 2, iTextSharp.text.FontFactory.HELVETICA, 5, 1, 1, "Destinatário")
        End If
        If fDS.Tables("transp").Rows(0).Item("modfrete") = 9 Then
            PDFTexto(fX + fCampoComprimento / 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 07, 1, 1, "9-Sem Frete")
        End If

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(20)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "CÓDIGO ANTT")
        ' The vehicle table is optional. Its row must exist before the null check on RNTC runs.
        If fDS.Tables("veicTransp").Rows.Count > 0 Then
            If Not IsDBNull(fDS.Tables("veicTransp").Rows(0).Item("RNTC")) Then
                PDFParagrafo(fX + 2, fY, fCampoComprimento - 4, 20, 0, iTextSharp.text.FontFactory.HELVETICA, 8, 1, 1, fDS.Tables("veicTransp").Rows(0).Item("RNTC"), 0.8, False)
            End If
        End If

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(20)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        ' When the fifth argument of PDFTexto is 1, the x passed is the box centre. When it is 0,
        ' x is the left edge plus 2, and when it is 2, x is the right edge minus 2. This matches
        ' how values are placed in each field.
        PDFTexto(fX + fCampoComprimento / 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 1, 0, "PLACA DO VEÍCULO")
        If fDS.Tables("veicTransp").Rows.Count > 0 Then
            PDFTexto(fX + fCampoComprimento / 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 8, 1, 1, fDS.Tables("veicTransp").Rows(0).Item("placa"))
        End If


        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(10)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "UF")
        If fDS.Tables("veicTransp").Rows.Count > 0 Then
            PDFTexto(fX + fCampoComprimento / 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 8, 1, 1, fCommander.ValNull(fDS.Tables("veicTransp").Rows(0).Item("UF"), ""))
        End If

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(33)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "CNPJ / CPF")

        ' A CNPJ takes priority over a CPF, and the CPF is shown only when the CNPJ is null. If
        ' both are null, the box stays blank.
        If fDS.Tables("transporta").Rows.Count > 0 Then
            If Not IsDBNull(fDS.Tables("transporta").Rows(0).Item("CNPJ")) Then
                ' Left-padding to 14 digits puts back leading zeros that were lost when the value
                ' was stored as a number. For example, "345678000195" becomes "00345678000195"
                ' before it is split.
                Dim lcCGC As String = fDS.Tables("transporta").Rows(0).Item("CNPJ").ToString.PadLeft(14, "0"c)
                ' The number is split into groups of 2.3.3/4-2, so "00345678000195" prints as
                ' "00.345.678/0001-95".
                lcCGC = String.Format("{0}.{1}.{2}/{3}-{4}", lcCGC.Substring(0, 2), lcCGC.Substring(2, 3), lcCGC.Substring(5, 3), lcCGC.Substring(8, 4), lcCGC.Substring(12, 2))
                PDFTexto(fX + fCampoComprimento / 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 8, 1, 1, lcCGC)
                lcCGC = ""
            Else
                If Not IsDBNull(fDS.Tables("transporta").Rows(0).Item("CPF")) Then
                    ' The CPF is turned into a number and formatted with escaped literal dots and
                    ' a dash. The zero placeholders restore leading zeros to 11 digits, so
                    ' 1234567890 prints as "012.345.678-90".
                    PDFTexto(fX + fCampoComprimento / 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 8, 1, 1, Format(CDbl(fDS.Tables("transporta").Rows(0).Item("CPF")), "000\.000\.000\-00"))
                End If
            End If
        End If

        ' Each new row starts 18 points lower, exactly one box height, so the rows touch with no
        ' gap. The row also goes back to the left margin.
        fY = fY - 18

        fX = fMargemEsquerda
        fCampoComprimento = Utilities.MillimetersToPoints(92)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "ENDEREÇO")
        If fDS.Tables("transporta").Rows.Count > 0 Then
            PDFParagrafo(fX + 2, fY, fCampoComprimento - 2, 20, 0, iTextSharp.text.FontFactory.HELVETICA, 8, 0, 1, fCommander.ValNull(fDS.Tables("transporta").Rows(0).Item("xEnder"), ""), 0.8, False)
        End If

        fX = fX + fCampoComprimento
        ' Row two adds up to 92+68+9.5+25.5 = 195 mm.
        fCampoComprimento = Utilities.MillimetersToPoints(68)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "MUNICÍPIO")
        If fDS.Tables("transporta").Rows.Count > 0 Then
            PDFParagrafo(fX + 2, fY, fCampoComprimento - 2, 20, 0, iTextSharp.text.FontFactory.HELVETICA, 8, 0, 1, fCommander.ValNull(fDS.Tables("transporta").Rows(0).Item("xMun"), ""), 0.8, False)
        End If

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(9.5)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + fCampoComprimento / 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "UF")
        If fDS.Tables("transporta").Rows.Count > 0 Then
            PDFTexto(fX + fCampoComprimento / 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 8, 1, 1, fCommander.ValNull(fDS.Tables("transporta").Rows(0).Item("UF"), ""))
        End If

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(25.5)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "INSCRIÇÃO ESTADUAL")
        If fDS.Tables("transporta").Rows.Count > 0 Then
            PDFTexto(fX + fCampoComprimento / 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 8, 1, 1, ValNull(fDS.Tables("transporta").Rows(0).Item("IE"), ""))
        End If

        ' Row three holds the volume data. Its widths 28.5+49.5+45.5+27.5+22+22 also add up to 195
        ' mm.
        fY = fY - 18

        fX = fMargemEsquerda
        fCampoComprimento = Utilities.MillimetersToPoints(28.5)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "QUANTIDADE")
        ' Quantity is a numeric value, so it is anchored at the right edge minus 2. The two weight
        ' boxes below are placed the same way.
        If fDS.Tables("vol").Rows.Count > 0 Then
            If Not IsDBNull(fDS.Tables("vol").Rows(0).Item("qVol")) Then
                PDFTexto(fX + fCampoComprimento - 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 8, 2, 1, fDS.Tables("vol").Rows(0).Item("qVol"))
            End If

        End If

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(49.5)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "ESPÉCIE")
        If fDS.Tables("vol").Rows.Count > 0 Then
            If Not IsDBNull(fDS.Tables("vol").Rows(0).Item("esp")) Then
                ' The species text is cut to its first 28 characters before drawing, so a longer
                ' value never goes past that length.
                PDFTexto(fX + 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 8, 0, 1, Left(fDS.Tables("vol").Rows(0).Item("esp"), 28))
            End If

        End If

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(45.5)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "MARCA")

        If fDS.Tables("vol").Rows.Count > 0 Then
            If Not IsDBNull(fDS.Tables("vol").Rows(0).Item("marca")) Then
                PDFTexto(fX + 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 8, 0, 1, fDS.Tables("vol").Rows(0).Item("marca"))
            End If

        End If


        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(27.5)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "NUMERAÇÃO")
        If fDS.Tables("vol").Rows.Count > 0 Then
            If Not IsDBNull(fDS.Tables("vol").Rows(0).Item("nVol")) Then
                ' The numbering uses PDFParagrafo, the same call used for the name, address and
                ' municipality, rather than a single PDFTexto line.
                PDFParagrafo(fX + 2, fY, fCampoComprimento - 4, 20, 0, iTextSharp.text.FontFactory.HELVETICA, 8, 0, 1, fDS.Tables("vol").Rows(0).Item("nVol"), 0.8, False)
            End If
        End If

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(22)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "PESO BRUTO")
        If fDS.Tables("vol").Rows.Count > 0 Then
            If Not IsDBNull(fDS.Tables("vol").Rows(0).Item("pesoB")) Then
                ' Dots are replaced with commas before CDbl, which parses using the current
                ' culture. Under a culture that uses a comma as the decimal separator, "12.5"
                ' becomes "12,5", which is 12.5. The format keeps between two and four decimals
                ' with thousands grouping, so the value prints as "12,50" and 1234.5678 prints as
                ' "1.234,5678".
                PDFTexto(fX + fCampoComprimento - 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("vol").Rows(0).Item("pesoB"), ".", ",")), "##,###,##0.00##"))
            End If

        End If

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(22)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, iTextSharp.text.FontFactory.HELVETICA, 04, 0, 0, "PESO LÍQUIDO")
        If fDS.Tables("vol").Rows.Count > 0 Then
            If Not IsDBNull(fDS.Tables("vol").Rows(0).Item("pesoL")) Then
                ' Net weight goes through the same dot-to-comma conversion and format as gross
                ' weight, so both boxes show the same decimal style.
                PDFTexto(fX + fCampoComprimento - 2, fY + 4, iTextSharp.text.FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("vol").Rows(0).Item("pesoL"), ".", ",")), "##,###,##0.00##"))
            End If

        End If

    End Sub

End Class
