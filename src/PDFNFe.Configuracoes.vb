' Loads per-branch column layout settings for the PDF's product rows, prints the authenticity
' notice, and reads values from an XML string by tag path. CarregaConfiguracoesProduto reads each
' setting by key, turns it into an iTextSharp point value and stores it in a class field instead
' of returning it. site draws at offsets from the shared fX/fY origin. BuscaDadoByTag stands alone
' and parses the XML string it receives on every call. Option Compare Text makes this file's
' string comparisons, such as the empty checks, case-insensitive.
Option Compare Text

Imports CentralDranolix.Net
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Drawing
Imports System.Xml

Partial Public Class PDFNFe

    ''' <summary>
    ''' Description length limit in characters, read from the TamanhoDescricao setting; it becomes
    ''' 45 when the setting converts to 0.
    ''' </summary>
    Private fQuantidadeCaracteres As Integer

    ''' <summary>
    ''' Repeats one pattern for each product column, a length ("Comprimento") and a left edge
    ''' ("Esquerda"), then the description limit. An empty setting falls back to a default in
    ''' millimetres. A stored value is first divided by 56.692913386. Either way the result goes
    ''' through iTextSharp's MillimetersToPoints (mm × 72 / 25.4) into a field.
    ''' </summary>
    Sub CarregaConfiguracoesProduto(ByVal byFilial As Integer)

        Dim WValor As String

        ' Settings are keyed by the formatted branch number followed by the column name. This
        ' format string is the same one used in site, so both produce the same prefix and a
        ' branch shares its keys.
        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoCodigoProduto", fDb)
        ' WValor is a String, so the numeric default is stored as text ("10") and read back as a
        ' number by CSng below.
        If WValor = "" Then
            WValor = 10
        Else
            ' Worked example: a stored 567 gives 567 / 56.692913386 ≈ 10.0, and
            ' MillimetersToPoints(10) ≈ 28.35 points. This is the same as the empty-setting
            ' default of 10.
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fCodigoComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        ' The defaults tile the row without gaps: each column's default left edge is the previous
        ' column's left edge plus its length. Code 0 + 10 = description at 10, and description 10
        ' + 66 = NCM/SH at 76.
        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaCodigoProduto", fDb)
        If WValor = "" Then
            WValor = 0
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fCodigoEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoDescricaoProduto", fDb)
        If WValor = "" Then
            WValor = 66
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fDescricaoComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaDescricaoProduto", fDb)
        If WValor = "" Then
            WValor = 10
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fDescricaoEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        ' The chain continues: NCM/SH 76 + 11 = CST at 87, 87 + 5 = CFOP at 92, 92 + 7 = UN at 99,
        ' 99 + 7 = quantity at 106.
        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoNCMSH", fDb)
        If WValor = "" Then
            WValor = 11
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fNCMSHComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaNCMSH", fDb)
        If WValor = "" Then
            WValor = 76
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fNCMSHEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoCST", fDb)
        If WValor = "" Then
            WValor = 5
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fCSTComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaCST", fDb)
        If WValor = "" Then
            WValor = 87
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fCSTEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoCFOP", fDb)
        If WValor = "" Then
            WValor = 7
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fCFOPComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaCFOP", fDb)
        If WValor = "" Then
            WValor = 92
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fCFOPEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoUN", fDb)
        If WValor = "" Then
            WValor = 7
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fUNComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaUN", fDb)
        If WValor = "" Then
            WValor = 99
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fUNEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoQuantidade", fDb)
        If WValor = "" Then
            WValor = 10
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fQuantidadeComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaQuantidade", fDb)
        If WValor = "" Then
            WValor = 106
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fQuantidadeEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        ' Unit value 116 + 17 = total value at 133, and 133 + 17 = ICMS base at 150.
        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoValorUnitario", fDb)
        If WValor = "" Then
            WValor = 17
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorUnitComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaValorUnitario", fDb)
        If WValor = "" Then
            WValor = 116
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorUnitEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoValorTotal", fDb)
        If WValor = "" Then
            WValor = 17
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorTotalComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaValorTotal", fDb)
        If WValor = "" Then
            WValor = 133
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorTotalEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        ' Discount defaults to length 0 at left edge 0, so an unset discount column takes no width
        ' in the default layout.
        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoDesconto", fDb)
        If WValor = "" Then
            WValor = 0
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fDescontoComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaDesconto", fDb)
        If WValor = "" Then
            WValor = 0
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fDescontoEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        ' ICMS base 150 + 13 = 163, which is the default left edge of the ICMS value (VIcms,
        ' below). 163 + 12 = 175 is the IPI value's left edge, then 175 + 10 = 185 for the ICMS
        ' rate and 185 + 5 = 190 for the IPI rate.
        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoBCICMS", fDb)
        If WValor = "" Then
            WValor = 13
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fBCICMSComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaBCICMS", fDb)
        If WValor = "" Then
            WValor = 150
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fBCICMSEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoValorIPI", fDb)
        If WValor = "" Then
            WValor = 10
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorIPIComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaValorIPI", fDb)
        If WValor = "" Then
            WValor = 175
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorIPIEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoAliqICMS", fDb)
        If WValor = "" Then
            WValor = 5
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fAliqICMSComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaAliqICMS", fDb)
        If WValor = "" Then
            WValor = 185
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fAliqICMSEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoAliqIPI", fDb)
        If WValor = "" Then
            WValor = 5
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fAliqIPIComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaAliqIPI", fDb)
        If WValor = "" Then
            WValor = 190
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fAliqIPIEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoVIcms", fDb)
        If WValor = "" Then
            WValor = 12
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorICMSComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaVIcms", fDb)
        If WValor = "" Then
            WValor = 163
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorICMSEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        ' ICMS ST and EAN both default to length 0 at left edge 195, directly after the IPI rate's
        ' 190 + 5.
        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoVIcmsST", fDb)
        If WValor = "" Then
            WValor = 0
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorICMSSTComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaVIcmsST", fDb)
        If WValor = "" Then
            WValor = 195
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorICMSSTEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "ComprimentoEAN", fDb)
        If WValor = "" Then
            WValor = 0
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorEANComprimento = Utilities.MillimetersToPoints(CSng(WValor))

        WValor = fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "EsquerdaEAN", fDb)
        If WValor = "" Then
            WValor = 195
        Else
            WValor = ValNull(WValor, "**") / 56.692913386
        End If
        fValorEANEsquerda = Utilities.MillimetersToPoints(CSng(WValor))

        ' This value is not divided or converted to points, because it is a character count rather
        ' than a distance.
        fQuantidadeCaracteres = CInt(ValNull(fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "TamanhoDescricao", fDb), "**"))

        ' Only exactly 0 is replaced by the default. Any other value, including a negative one, is
        ' kept as read.
        If fQuantidadeCaracteres = 0 Then
            fQuantidadeCaracteres = 45
        End If

    End Sub

    ''' <summary>
    ''' Prints the authenticity notice at x = fX + 456.5. When the branch has a non-empty
    ''' NFENormalTexto setting, that text replaces the two fixed lines.
    ''' </summary>
    Sub site(ByVal byFilial As Integer)

        ' The setting is looked up twice, once for this test and again for the text to print, so
        ' both calls use the same branch key.
        If fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "NFENormalTexto", fDb) <> "" Then
            ' The configured text starts at the same point as the first fixed line below, in the
            ' same 6-point Courier font, and QuebraLinha lays it out.
            QuebraLinha(fX + 456.5, fY + 13, iTextSharp.text.FontFactory.COURIER, 6.0, 1, 1, fCommander.BuscaEntradaPadrao(Format(byFilial, "0000000") & "NFENormalTexto", fDb), 65, 9)
        Else
            ' Both fixed lines share the x position and sit 9 points apart vertically, at fY + 13
            ' and fY + 4.
            PDFTexto(fX + 456.5, fY + 13, iTextSharp.text.FontFactory.COURIER, 6.0, 1, 1, "Consulta de autenticidade no portal nacional da NF-e")
            PDFTexto(fX + 456.5, fY + 4, iTextSharp.text.FontFactory.COURIER, 6.0, 1, 1, "www.fazenda.gov.br/portal ou no site da Sefaz Autorizadora")
        End If

    End Sub

    ''' <summary>
    ''' Parses byXML and follows a "/"-separated tag path. It picks the byLinha-th match of the
    ''' first segment, counting from zero, then the first match of each later segment inside it,
    ''' then the first byColuna element inside that. It returns that element's text, or "" when any
    ''' step finds nothing. Example: byTagName "det/prod", byColuna "xProd", byLinha 1 reads xProd
    ''' under prod in the second det element.
    ''' </summary>
    Function BuscaDadoByTag(ByVal byXML As String, ByVal byTagName As String, ByVal byColuna As String, ByVal byLinha As Integer) As String
        Dim WNomeXml As New XmlDocument
        Dim WNodeListok As XmlNodeList
        Dim WNodeok As XmlElement
        Dim Li As Long
        Dim WTAG() As String

        ' Malformed XML makes LoadXml throw, and nothing here catches it, so the exception reaches
        ' the caller.
        WNomeXml.LoadXml(byXML)

        WTAG = Split(byTagName, "/")

        If UBound(WTAG) = -1 Then
            Return ""
        End If

        ' The first segment is matched anywhere in the document, in document order, which is what
        ' makes byLinha an occurrence index across the whole XML.
        WNodeListok = WNomeXml.GetElementsByTagName(WTAG(0))

        ' A row index past the last match returns "" instead of failing on the list lookup.
        If byLinha > WNodeListok.Count - 1 Then
            Return ""
        End If

        WNodeok = WNodeListok(byLinha)

        ' GetElementsByTagName searches all descendants, not only direct children. Each later
        ' segment therefore takes the first match at any depth below the current element.
        For Li = 1 To UBound(WTAG)
            WNodeListok = WNodeok.GetElementsByTagName(WTAG(Li))
            If WNodeListok.Count = 0 Then
                Return ""
            End If
            WNodeok = WNodeListok(0)
        Next

        ' byColuna is likewise taken as the first matching descendant at any depth under the last
        ' path element.
        WNodeListok = WNodeok.GetElementsByTagName(byColuna)
        If WNodeListok.Count = 0 Then
            Return ""
        End If

        WNodeok = WNodeListok(0)

        ' InnerText joins the text of all nested nodes, so a column element with child elements
        ' returns their texts run together.
        Return WNodeok.InnerText

    End Function

End Class
