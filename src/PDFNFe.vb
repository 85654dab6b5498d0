' Draws the tax-calculation block of a printed invoice: a caption, then two rows of labelled
' 18-point-high boxes filled with totals from the first row of the "ICMSTot" table in fDS. The
' shared cursor fX/fY is moved rightward box by box and downward row by row, so Imposto expects fY
' to already sit below the previous block and leaves it at the bottom of the second row for
' whatever is drawn next. Some values depend on fVersao, on configuration entries read through
' fCommander, and on a branch-table lookup using fFilial. Option Compare Text makes comparisons
' such as fVersao = "3.10" case-insensitive.
Option Compare Text

Imports CentralDranolix.Net
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports MessagingToolkit.Barcode

Partial Public Class PDFNFe

    ''' <summary>
    ''' Source of the printed values; Imposto reads only row 0 of its "ICMSTot" table.
    ''' </summary>
    Private fDS As System.Data.DataSet
    Private fVersao As String
    ''' <summary>
    ''' Vertical drawing cursor in points; Imposto decreases it, so lower boxes get smaller values.
    ''' </summary>
    Private fY As Single
    Private fX As Single
    Private fMargemEsquerda As Single
    ''' <summary>
    ''' Width of the box currently being drawn, reassigned before each box and added to fX to reach
    ''' the next one.
    ''' </summary>
    Private fCampoComprimento As Single
    ''' <summary>
    ''' Branch code concatenated into the IPI lookup query.
    ''' </summary>
    Private fFilial As Integer
    Private fCommander As Commander
    Private fDb As CentralDranolix.Net.Connection

    ''' <summary>
    ''' Each box is drawn as a rectangle, a size-4 label near its top and a size-8 value anchored 2
    ''' points inside its right edge.
    ''' </summary>
    Private Sub Imposto()
        Dim Rst As New Recordset

        ' Leaves 12 points for the caption below the previous content.
        fY = fY - 12
        fX = fMargemEsquerda
        PDFTexto(fX + 2, fY, FontFactory.HELVETICA, 7, 0, 0, "CÁLCULO DO IMPOSTO")

        ' Drops a further 21 points, making room for the 18-point row plus a 3-point gap under the
        ' caption.
        fY = fY - 21
        fX = fMargemEsquerda
        ' Five 39 mm boxes make the first row 195 mm wide, matching the second row's 4 x 29.25 + 2
        ' x 39 = 195 mm.
        fCampoComprimento = Utilities.MillimetersToPoints(39)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, "BASE DE CALCULO DO ICMS")
        ' Stored amounts use a dot decimal, so it is swapped for a comma before CDbl, which
        ' follows the current culture; with a comma-decimal culture "1234.50" becomes 1234.5 and
        ' prints as "1.234,50".
        PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vBC"), ".", ",")), "###,###,##0.00"))

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(39)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, "VALOR DO ICMS")
        PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vICMS"), ".", ",")), "###,###,##0.00"))

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(39)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, "BASE DE CALCULO DO ICMS SUBSTITUIÇÃO")
        PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vBCST"), ".", ",")), "###,###,##0.00"))

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(39)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, "VALOR DO ICMS SUBSTITUIÇÃO")
        ' Layouts 1.10, 2.00 and 3.10 print vST alone; any other version adds vFCPST unless the
        ' configuration entry is set, e.g. vST 100.00 and vFCPST 2.00 print 102,00.
        If fVersao = "1.10" Or fVersao = "2.00" Or fVersao = "3.10" Then
            PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vST"), ".", ",")), "###,###,##0.00"))
        Else
            If fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoNaoSomarFCPNoValorICMSSub", fDb), 0) = 0 Then
                PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vST"), ".", ",")) + CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vFCPST"), ".", ",")), "###,###,##0.00"))
            Else
                PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vST"), ".", ",")), "###,###,##0.00"))
            End If
        End If

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(39)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, "VALOR TOTAL DOS PRODUTOS")
        PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vProd"), ".", ",")), "###,###,##0.00"))

        ' Second row starts exactly one box height lower, so its boxes share edges with the first
        ' row.
        fY = fY - 18
        fX = fMargemEsquerda
        fCampoComprimento = Utilities.MillimetersToPoints(29.25)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, "VALOR DO FRETE")
        PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vFrete"), ".", ",")), "###,###,##0.00"))

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(29.25)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, "VALOR DO SEGURO")
        PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vSeg"), ".", ",")), "###,###,##0.00"))

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(29.25)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, "DESCONTO")

        ' A null vDesc is treated as 0 here, unlike the other amounts, which are converted
        ' directly.
        If fVersao = "1.10" Or fVersao = "2.00" Then
            PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fCommander.ValNull(fDS.Tables("ICMSTot").Rows(0)("vDesc"), 0), ".", ",")), "###,###,##0.00"))
        Else
            If IsDBNull(fDS.Tables("ICMSTot").Rows(0)("vICMSDeson")) = False Then
                ' When vICMSDeson is present, differs from vDesc and the configuration entry is 0,
                ' the two are summed, e.g. vDesc 10.00 plus vICMSDeson 5.00 prints 15,00; when
                ' they are equal only vDesc is shown.
                If (CDbl(Replace(fCommander.ValNull(fDS.Tables("ICMSTot").Rows(0)("vDesc"), 0), ".", ",")) <> CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vICMSDeson"), ".", ",")) And fCommander.ValNull(fCommander.BuscaEntradaPadrao("NotaSaidachkNãoDestacarSuframaDANFE", fDb), 0) = 0) Then
                    PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fCommander.ValNull(fDS.Tables("ICMSTot").Rows(0)("vDesc"), 0), ".", ",")) + CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vICMSDeson"), ".", ",")), "###,###,##0.00"))
                Else
                    PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fCommander.ValNull(fDS.Tables("ICMSTot").Rows(0)("vDesc"), 0), ".", ",")), "###,###,##0.00"))
                End If
            Else
                PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fCommander.ValNull(fDS.Tables("ICMSTot").Rows(0)("vDesc"), 0), ".", ",")), "###,###,##0.00"))
            End If
        End If

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(29.25)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, "OUTRAS DESPESAS ACESSORIAS")
        PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vOutro"), ".", ",")), "###,###,##0.00"))

        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(39)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, "VALOR DO IPI")
        If fVersao = "1.10" Or fVersao = "2.00" Or fVersao = "3.10" Then
            PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vIPI"), ".", ",")), "###,###,##0.00"))
        Else
            ' For versions other than 1.10, 2.00 and 3.10, the branch's NaoCalculaIPI flag decides
            ' whether returned-goods IPI is included.
            Rst.Open("SELECT NaoCalculaIPI FROM CRP0001..Filial WHERE Codigo = " & fFilial, fDb, True, 0, 10, 0, "")
            If Not Rst.EOF Then
                ' A flag of 1 prints vIPI alone; any other value, or no branch row at all, adds
                ' vIPIDevol.
                If fCommander.ValNull(Rst.Fields("NaoCalculaIPI"), "**") = 1 Then
                    PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vIPI"), ".", ",")), "###,###,##0.00"))
                Else
                    PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vIPI"), ".", ",")) + CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vIPIDevol"), ".", ",")), "###,###,##0.00"))
                End If
            Else
                PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vIPI"), ".", ",")) + CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vIPIDevol"), ".", ",")), "###,###,##0.00"))
            End If
        End If

        ' The last 39 mm box ends flush with the first row's right edge.
        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(39)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, "VALOR TOTAL DA NOTA")
        PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, Format(CDbl(Replace(fDS.Tables("ICMSTot").Rows(0)("vNF"), ".", ",")), "###,###,##0.00"))

    End Sub

End Class
