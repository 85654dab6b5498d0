' Builds the "TRIBUTAÇÃO IBS / CBS" block of the NFS-e Nacional PDF as one iTextSharp table,
' reading its values from the DataSet fDS held by the partial class. DadosTributacaoIBSCBS first
' looks up every source row it needs, then fills four inner tables in order: title, CST and
' incidence; exclusions, base and rates; IBS municipal and state figures; IBS total and CBS
' figures. Every value cell is built the same way: a bold caption paragraph, then a value
' paragraph that defaults to "-" when the source row, column or value is absent. The incidence
' cell also queries fdbNFSeNac for the state code (UF) of the incidence municipality. The four
' tables are then stacked in one cell and wrapped twice before the outer table is returned,
' relying on the shared widths and fonts set elsewhere in the class.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Globalization

Partial Public Class PDFNFSeNacional

    ''' <summary>
    ''' Returns vpdfptRetorno5, a one-column table holding the whole block. Missing XML data never
    ''' raises an error here, because each read is guarded by Nothing, column and DBNull checks.
    ''' Only the incidence conversion and the database lookup can fail at run time.
    ''' </summary>
    Public Function DadosTributacaoIBSCBS() As iTextSharp.text.pdf.PdfPTable
        Dim vpdfptDadosCabecalho As iTextSharp.text.pdf.PdfPTable = Nothing
        Dim vpdfptRetorno1 As iTextSharp.text.pdf.PdfPTable = Nothing
        Dim vpdfptRetorno2 As iTextSharp.text.pdf.PdfPTable = Nothing
        Dim vpdfptRetorno3 As iTextSharp.text.pdf.PdfPTable = Nothing
        Dim vpdfptRetorno4 As iTextSharp.text.pdf.PdfPTable = Nothing
        Dim vpdfptRetorno5 As iTextSharp.text.pdf.PdfPTable = Nothing
        Dim vpdfptCelula As iTextSharp.text.pdf.PdfPCell = Nothing
        Dim vparTitulo As iTextSharp.text.Paragraph = Nothing
        Dim vTexto As String = ""
        Dim vTextoAux As String = ""
        ' Used only for the UF lookup in the incidence cell, where it is opened and closed within
        ' the same block.
        Dim rs As New CentralDranolix.Net.Recordset
        Dim row As DataRow = Nothing
        Dim row_infDPS As DataRow = Nothing
        Dim row_infNFSe As DataRow = Nothing
        Dim row_vDescCondIncond As DataRow = Nothing
        Dim row_valores As DataRow = Nothing
        Dim row_valores_infDPS As DataRow = Nothing
        Dim row_Valores_vCalcReeRepRes As DataRow = Nothing
        Dim row_Valores_mun As DataRow = Nothing
        Dim row_Valores_fed As DataRow = Nothing
        Dim row_Valores_uf As DataRow = Nothing
        Dim row_PisCofins As DataRow = Nothing
        Dim row_Total_IBS_Mun As DataRow = Nothing
        Dim row_Total_IBS_Estadual As DataRow = Nothing
        Dim row_Total_IBS As DataRow = Nothing
        Dim row_Total_CBS As DataRow = Nothing

        ' Any of these lookups may return Nothing when that node is absent from fDS. Each later
        ' read therefore checks the row for Nothing, checks the column with Columns.Contains, and
        ' checks the value with IsDBNull before using it, and falls back to "-" or zero.
        row = PDFNComFuncoes.PegarRowFilho("trib", "gIBSCBS", fDS)
        row_infDPS = PDFNComFuncoes.PegarRowFilho("infDPS", "IBSCBS", fDS)
        row_infNFSe = PDFNComFuncoes.PegarRowFilho("infNFSe", "IBSCBS", fDS)
        row_vDescCondIncond = PDFNComFuncoes.PegarRowFilho("valores", "vDescCondIncond", fDS)
        row_valores = PDFNComFuncoes.PegarRowFilho("infNFSe", "valores", fDS)
        row_valores_infDPS = PDFNComFuncoes.PegarRowFilho("infDPS", "valores", fDS)
        ' PegarRowNeto is called with three table names instead of two. The row it returns
        ' supplies both vCalcReeRepRes for the exclusions total and vBC for the base after
        ' exclusions.
        row_Valores_vCalcReeRepRes = PDFNComFuncoes.PegarRowNeto("infNFSe", "IBSCBS", "valores", fDS)
        row_Valores_mun = PDFNComFuncoes.PegarRowFilho("valores", "mun", fDS)
        row_Valores_fed = PDFNComFuncoes.PegarRowFilho("valores", "fed", fDS)
        row_Valores_uf = PDFNComFuncoes.PegarRowFilho("valores", "uf", fDS)
        row_PisCofins = PDFNComFuncoes.PegarRowFilho("tribFed", "pisCofins", fDS)
        ' The three totals rows under totCIBS feed the apurado (assessed) amounts: gIBSMunTot for
        ' municipal IBS, gIBSUFTot for state IBS, gIBS for total IBS, and gCBS for CBS.
        row_Total_IBS_Mun = PDFNComFuncoes.PegarRowNeto("totCIBS", "gIBS", "gIBSMunTot", fDS)
        row_Total_IBS_Estadual = PDFNComFuncoes.PegarRowNeto("totCIBS", "gIBS", "gIBSUFTot", fDS)
        row_Total_IBS = PDFNComFuncoes.PegarRowFilho("totCIBS", "gIBS", fDS)
        row_Total_CBS = PDFNComFuncoes.PegarRowFilho("totCIBS", "gCBS", fDS)

        'Monta Tabelas
        PDFNComFuncoes.MontaTabela(vpdfptDadosCabecalho, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)
        ' The column widths are one, one and two column units. The title, CST and incidence cells
        ' are added in that order below.
        PDFNComFuncoes.MontaTabela(vpdfptRetorno1, fTotalPaginaMenosMargens, New Single() {fUmaColuna, fUmaColuna, fDuasColunas}, 0)
        '''''''''''''''''''''CABEÇALHO'''''''''''''''''''''-----fTotalPaginaMenosMargens
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 2, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("TRIBUTAÇÃO IBS / CBS", fFontArial7Bold))
        vpdfptCelula.AddElement(vparTitulo)
        ' Only the title cell gets the gray background (RGB 230, 230, 230). The value cells keep
        ' whatever CriarCelulaLimpa sets.
        vpdfptCelula.BackgroundColor = New iTextSharp.text.BaseColor(230, 230, 230) 'Cinza
        vpdfptRetorno1.AddCell(vpdfptCelula)
        '''''''''''''''''''CST / cClassTrib'''''''''''''''''''''-----fUmaColuna
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 2, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("CST / cClassTrib", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        ' If neither code is present, this default is what prints.
        vTexto = "-"

        Dim vCST As String = ""
        Dim vcClassTrib As String = ""
        If row IsNot Nothing AndAlso row.Table.Columns.Contains("CST") AndAlso Not IsDBNull(row("CST")) Then
            vCST = row("CST").ToString.Trim
        End If
        If row IsNot Nothing AndAlso row.Table.Columns.Contains("cClassTrib") AndAlso Not IsDBNull(row("cClassTrib")) Then
            vcClassTrib = row("cClassTrib").ToString.Trim
        End If

        ' A missing half is shown as "-" only when the other half exists. For example, CST "000"
        ' with no cClassTrib gives "000 / -", and both empty leave the plain "-".
        If vCST <> "" Or vcClassTrib <> "" Then
            vTexto = String.Format("{0} / {1}", If(vCST <> "", vCST, "-"), If(vcClassTrib <> "", vcClassTrib, "-"))
        End If

        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno1.AddCell(vpdfptCelula)
        '''''''''''''''''''Indicador de Operação / Código IBGE Incidência / Município Incidência / Sigla UF'''''''''''''''''''''-----fUmaColuna
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 2, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Indicador de Operação / Código IBGE Incidência / Município Incidência / Sigla UF", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        ' vTextoAux stays empty unless an incidence municipality code exists. That emptiness is
        ' what decides, further down, whether the database is queried.
        vTexto = ""
        vTextoAux = ""
        ' Each field found is appended with a trailing " / ", so the fields appear in the order
        ' operation indicator, IBGE code, municipality name. The UF from the database is appended
        ' last, without a separator.
        If row_infDPS IsNot Nothing AndAlso row_infDPS.Table.Columns.Contains("cIndOP") AndAlso Not IsDBNull(row_infDPS("cIndOP")) Then
            vTexto = vTexto & row_infDPS("cIndOP").ToString & " / "
        End If
        If row_infNFSe IsNot Nothing AndAlso row_infNFSe.Table.Columns.Contains("cLocalidadeIncid") AndAlso Not IsDBNull(row_infNFSe("cLocalidadeIncid")) Then
            vTexto = vTexto & row_infNFSe("cLocalidadeIncid").ToString & " / "
            ' The code is converted to an integer before it goes into the query text. A
            ' non-numeric value throws here, before any query is formed. A value such as "0123"
            ' becomes 123 in the WHERE clause.
            vTextoAux = String.Concat("SELECT UF FROM Cidade WHERE CodigoMunicipioFOL = ", CStr(Convert.ToInt32(row_infNFSe("cLocalidadeIncid"))))
        End If
        If row_infNFSe IsNot Nothing AndAlso row_infNFSe.Table.Columns.Contains("xLocalidadeIncid") AndAlso Not IsDBNull(row_infNFSe("xLocalidadeIncid")) Then
            vTexto = vTexto & row_infNFSe("xLocalidadeIncid").ToString & " / "
        End If
        'Monta String para abrir SQL
        If vTextoAux <> "" Then
            ' Only the first returned row is read. UF is appended only when a row exists and its
            ' UF field is not null; otherwise the text keeps its trailing " / ".
            rs.Open(vTextoAux, fdbNFSeNac, True, 0, 10, 0, "")
            If Not rs.EOF Then
                If Not IsDBNull(rs.Fields("UF")) Then
                    vTexto = vTexto & rs.Fields("UF").ToString
                End If
            End If
            ' The Recordset is closed right after the single read, so it is not left open for the
            ' rest of the PDF build.
            rs.Close()
        End If
        'Retira a / do final, caso seja a última informação preenchida, pois fica feio no PDF
        vTexto = vTexto.Trim
        If vTexto.EndsWith("/") Then
            vTexto = vTexto.Substring(0, vTexto.Length - 1).Trim()
        End If
        ' When none of the four parts is present, the cell prints "-" instead of an empty line.
        If vTexto = "" Then vTexto = "-"
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno1.AddCell(vpdfptCelula)
        '''''''''''''''''''Exclusões e Reduções da Base de Cálculo'''''''''''''''''''''-----
        PDFNComFuncoes.MontaTabela(vpdfptRetorno2, fTotalPaginaMenosMargens, New Single() {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)

        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 2, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Exclusões e Reduções da Base de Cálculo", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        ' The exclusions total is the sum of vDescIncond, vCalcReeRepRes, vISSQN, vPis and
        ' vCofins, and any absent value counts as zero. Unlike the other cells, this one never
        ' shows "-": with no data it prints "R$ 0,00" or the equivalent in the current culture.
        Dim vTotalExclusoes As Decimal = 0
        If row_vDescCondIncond IsNot Nothing AndAlso row_vDescCondIncond.Table.Columns.Contains("vDescIncond") AndAlso Not IsDBNull(row_vDescCondIncond("vDescIncond")) Then
            ' InvariantCulture controls parsing. A string value such as "1234.5" is read with a
            ' dot as the decimal separator, giving 1234.5.
            vTotalExclusoes = vTotalExclusoes + Convert.ToDecimal(row_vDescCondIncond("vDescIncond"), CultureInfo.InvariantCulture)
        End If
        If row_Valores_vCalcReeRepRes IsNot Nothing AndAlso row_Valores_vCalcReeRepRes.Table.Columns.Contains("vCalcReeRepRes") AndAlso Not IsDBNull(row_Valores_vCalcReeRepRes("vCalcReeRepRes")) Then
            vTotalExclusoes = vTotalExclusoes + Convert.ToDecimal(row_Valores_vCalcReeRepRes("vCalcReeRepRes"), CultureInfo.InvariantCulture)
        End If
        If row_valores IsNot Nothing AndAlso row_valores.Table.Columns.Contains("vISSQN") AndAlso Not IsDBNull(row_valores("vISSQN")) Then
            vTotalExclusoes = vTotalExclusoes + Convert.ToDecimal(row_valores("vISSQN"), CultureInfo.InvariantCulture)
        End If
        If row_PisCofins IsNot Nothing AndAlso row_PisCofins.Table.Columns.Contains("vPis") AndAlso Not IsDBNull(row_PisCofins("vPis")) Then
            vTotalExclusoes = vTotalExclusoes + Convert.ToDecimal(row_PisCofins("vPis"), CultureInfo.InvariantCulture)
        End If
        If row_PisCofins IsNot Nothing AndAlso row_PisCofins.Table.Columns.Contains("vCofins") AndAlso Not IsDBNull(row_PisCofins("vCofins")) Then
            vTotalExclusoes = vTotalExclusoes + Convert.ToDecimal(row_PisCofins("vCofins"), CultureInfo.InvariantCulture)
        End If
        ' N2 formats with the current thread culture. Under pt-BR, 1234.5 prints as "R$ 1.234,50",
        ' so output separators follow the machine while input parsing stays invariant.
        vTexto = String.Concat("R$ ", vTotalExclusoes.ToString("N2"))

        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7)) 'R$ 0,00
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno2.AddCell(vpdfptCelula)

        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 2, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Base de Cálculo Após Exclusões e Reduções", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        vTexto = "-"
        ' vBC is read from the same row as vCalcReeRepRes. It is shown as given, not computed from
        ' the exclusions total above.
        If row_Valores_vCalcReeRepRes IsNot Nothing AndAlso row_Valores_vCalcReeRepRes.Table.Columns.Contains("vBC") AndAlso Not IsDBNull(row_Valores_vCalcReeRepRes("vBC")) Then
            vTexto = String.Concat("R$ ", Convert.ToDecimal(row_Valores_vCalcReeRepRes("vBC"), CultureInfo.InvariantCulture).ToString("N2"))
        End If
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno2.AddCell(vpdfptCelula)

        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 2, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Red. Alíquota IBS / Red. Alíquota CBS", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        vTexto = "-"
        ' Each flag records whether its reduction percentage is present. If at least one is, all
        ' three are printed, in the order state IBS / municipal IBS / CBS. A missing one prints as
        ' the fixed literal "0,00 %", which always uses a comma, whereas real values follow the
        ' current culture.
        Dim vPercReducaoIBSEstadual As Boolean = If(row_Valores_uf IsNot Nothing AndAlso row_Valores_uf.Table.Columns.Contains("pRedAliqUF") AndAlso Not IsDBNull(row_Valores_uf("pRedAliqUF")), True, False)
        Dim vPercReducaoIBSMunicipal As Boolean = If(row_Valores_mun IsNot Nothing AndAlso row_Valores_mun.Table.Columns.Contains("pRedAliqMun") AndAlso Not IsDBNull(row_Valores_mun("pRedAliqMun")), True, False)
        Dim vPercReducaoCBS As Boolean = If(row_Valores_fed IsNot Nothing AndAlso row_Valores_fed.Table.Columns.Contains("pRedAliqCBS") AndAlso Not IsDBNull(row_Valores_fed("pRedAliqCBS")), True, False)
        If vPercReducaoIBSEstadual Or vPercReducaoIBSMunicipal Or vPercReducaoCBS Then
            ' Example under pt-BR: with only pRedAliqUF = "10", the cell reads "10,00 % / 0,00 % /
            ' 0,00 %". With none of the three present, it stays "-".
            Dim vtextoPercReducaoIBSEstadual As String = If(vPercReducaoIBSEstadual, String.Concat(Convert.ToDecimal(row_Valores_uf("pRedAliqUF"), CultureInfo.InvariantCulture).ToString("N2"), " %"), "0,00 %")
            Dim vtextoPercReducaoIBSMunicipal As String = If(vPercReducaoIBSMunicipal, String.Concat(Convert.ToDecimal(row_Valores_mun("pRedAliqMun"), CultureInfo.InvariantCulture).ToString("N2"), " %"), "0,00 %")
            Dim vtextoPercReducaoCBS As String = If(vPercReducaoCBS, String.Concat(Convert.ToDecimal(row_Valores_fed("pRedAliqCBS"), CultureInfo.InvariantCulture).ToString("N2"), " %"), "0,00 %")
            vTexto = String.Format("{0} / {1} / {2}", vtextoPercReducaoIBSEstadual, vtextoPercReducaoIBSMunicipal, vtextoPercReducaoCBS)
        End If
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno2.AddCell(vpdfptCelula)

        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 2, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Alíquota - IBS UF / IBS Mun", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        vTexto = "-"
        ' This uses the same scheme as the reductions cell, with two parts, state then municipal.
        ' For example, pIBSUF = "0.1" alone gives "0,10 % / 0,00 %" under pt-BR.
        Dim vAliquotaIBSEstadual As Boolean = If(row_Valores_uf IsNot Nothing AndAlso row_Valores_uf.Table.Columns.Contains("pIBSUF") AndAlso Not IsDBNull(row_Valores_uf("pIBSUF")), True, False)
        Dim vAliquotaIBSMunicipal As Boolean = If(row_Valores_mun IsNot Nothing AndAlso row_Valores_mun.Table.Columns.Contains("pIBSMun") AndAlso Not IsDBNull(row_Valores_mun("pIBSMun")), True, False)
        If vAliquotaIBSEstadual Or vAliquotaIBSMunicipal Then
            ' Percentages are printed as stored, only formatted to two decimals, without scaling
            ' by 100.
            Dim vtextoAliquotaIBSEstadual As String = If(vAliquotaIBSEstadual, String.Concat(Convert.ToDecimal(row_Valores_uf("pIBSUF"), CultureInfo.InvariantCulture).ToString("N2"), " %"), "0,00 %")
            Dim vtextoAliquotaIBSMunicipal As String = If(vAliquotaIBSMunicipal, String.Concat(Convert.ToDecimal(row_Valores_mun("pIBSMun"), CultureInfo.InvariantCulture).ToString("N2"), " %"), "0,00 %")
            vTexto = String.Format("{0} / {1}", vtextoAliquotaIBSEstadual, vtextoAliquotaIBSMunicipal)
        End If
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno2.AddCell(vpdfptCelula)

        '''''''''''''''''''IBS UF'''''''''''''''''''''-----
        PDFNComFuncoes.MontaTabela(vpdfptRetorno3, fTotalPaginaMenosMargens, New Single() {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)
        '''''''''''''''''''Alíq. Efetiva Municipal - IBS'''''''''''''''''''-----
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 2, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Alíq. Efetiva Municipal - IBS", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        vTexto = "-"
        ' The municipal effective rate comes from the mun row under valores. The amount next to it
        ' comes from the totals row under totCIBS, so the two can be present independently.
        If row_Valores_mun IsNot Nothing AndAlso row_Valores_mun.Table.Columns.Contains("pAliqEfetMun") AndAlso Not IsDBNull(row_Valores_mun("pAliqEfetMun")) Then
            vTexto = String.Concat(Convert.ToDecimal(row_Valores_mun("pAliqEfetMun"), CultureInfo.InvariantCulture).ToString("N2"), " %")
        End If
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno3.AddCell(vpdfptCelula)
        '''''''''''''''''''Valor Apurado Municipal - IBS '''''''''''''''''''''-----
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 2, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Valor Apurado Municipal - IBS", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        vTexto = "-"
        ' The amount is read from gIBSMunTot, reached through totCIBS and gIBS, and printed as
        ' currency with two decimals.
        If row_Total_IBS_Mun IsNot Nothing AndAlso row_Total_IBS_Mun.Table.Columns.Contains("vIBSMun") AndAlso Not IsDBNull(row_Total_IBS_Mun("vIBSMun")) Then
            vTexto = String.Concat("R$ ", Convert.ToDecimal(row_Total_IBS_Mun("vIBSMun"), CultureInfo.InvariantCulture).ToString("N2"))
        End If
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno3.AddCell(vpdfptCelula)
        '''''''''''''''''''Alíq. Efetiva Estadual - IBS '''''''''''''''''''''-----
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 2, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Alíq. Efetiva Estadual - IBS", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        vTexto = "-"
        ' The state effective rate is read from the uf row, the same row that supplied pIBSUF and
        ' pRedAliqUF above.
        If row_Valores_uf IsNot Nothing AndAlso row_Valores_uf.Table.Columns.Contains("pAliqEfetUF") AndAlso Not IsDBNull(row_Valores_uf("pAliqEfetUF")) Then
            vTexto = String.Concat(Convert.ToDecimal(row_Valores_uf("pAliqEfetUF"), CultureInfo.InvariantCulture).ToString("N2"), " %")
        End If
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno3.AddCell(vpdfptCelula)
        '''''''''''''''''''Valor Apurado Estadual - IBS'''''''''''''''''''''-----
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 2, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Valor Apurado Estadual - IBS", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        vTexto = "-"
        ' The amount is read from gIBSUFTot, reached through totCIBS and gIBS. It prints "-" when
        ' the totals group is absent, even if the state rate cell shows a value.
        If row_Total_IBS_Estadual IsNot Nothing AndAlso row_Total_IBS_Estadual.Table.Columns.Contains("vIBSUF") AndAlso Not IsDBNull(row_Total_IBS_Estadual("vIBSUF")) Then
            vTexto = String.Concat("R$ ", Convert.ToDecimal(row_Total_IBS_Estadual("vIBSUF"), CultureInfo.InvariantCulture).ToString("N2"))
        End If
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno3.AddCell(vpdfptCelula)
        '''''''''''''''''''CBS'''''''''''''''''''''-----
        PDFNComFuncoes.MontaTabela(vpdfptRetorno4, fTotalPaginaMenosMargens, New Single() {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)
        '''''''''''''''''''Valor Total Apurado - IBS'''''''''''''''''''''-----
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 5, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Valor Total Apurado - IBS", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        vTexto = "-"
        ' vIBSTot is read directly from the gIBS totals row. It is not summed from the municipal
        ' and state amounts shown above.
        If row_Total_IBS IsNot Nothing AndAlso row_Total_IBS.Table.Columns.Contains("vIBSTot") AndAlso Not IsDBNull(row_Total_IBS("vIBSTot")) Then
            vTexto = String.Concat("R$ ", Convert.ToDecimal(row_Total_IBS("vIBSTot"), CultureInfo.InvariantCulture).ToString("N2"))
        End If
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno4.AddCell(vpdfptCelula)
        '''''''''''''''''''Alíquota - CBS'''''''''''''''''''''-----
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 5, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Alíquota - CBS", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        vTexto = "-"
        ' Both CBS rates come from the fed row under valores. A missing pCBS does not affect
        ' pAliqEfetCBS, and the reverse also holds.
        If row_Valores_fed IsNot Nothing AndAlso row_Valores_fed.Table.Columns.Contains("pCBS") AndAlso Not IsDBNull(row_Valores_fed("pCBS")) Then
            vTexto = String.Concat(Convert.ToDecimal(row_Valores_fed("pCBS"), CultureInfo.InvariantCulture).ToString("N2"), " %")
        End If
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno4.AddCell(vpdfptCelula)
        '''''''''''''''''''Alíquota Efetíva - CBS'''''''''''''''''''''-----
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 5, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Alíquota Efetíva - CBS", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        vTexto = "-"
        If row_Valores_fed IsNot Nothing AndAlso row_Valores_fed.Table.Columns.Contains("pAliqEfetCBS") AndAlso Not IsDBNull(row_Valores_fed("pAliqEfetCBS")) Then
            vTexto = String.Concat(Convert.ToDecimal(row_Valores_fed("pAliqEfetCBS"), CultureInfo.InvariantCulture).ToString("N2"), " %")
        End If
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno4.AddCell(vpdfptCelula)
        '''''''''''''''''''Valor Total Apurado - CBS'''''''''''''''''''''-----
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 5, 0, 5, 4, 0)
        vparTitulo = New iTextSharp.text.Paragraph(7)
        vparTitulo.Add(New iTextSharp.text.Chunk("Valor Total Apurado - CBS", fFontArial6Bold))
        vpdfptCelula.AddElement(vparTitulo)
        vparTitulo = New iTextSharp.text.Paragraph(9)
        vTexto = "-"
        ' The CBS amount comes from the gCBS totals row and prints as currency, or "-" when
        ' absent.
        If row_Total_CBS IsNot Nothing AndAlso row_Total_CBS.Table.Columns.Contains("vCBS") AndAlso Not IsDBNull(row_Total_CBS("vCBS")) Then
            vTexto = String.Concat("R$ ", Convert.ToDecimal(row_Total_CBS("vCBS"), CultureInfo.InvariantCulture).ToString("N2"))
        End If
        vparTitulo.Add(New iTextSharp.text.Chunk(vTexto, fFontArial7))
        vpdfptCelula.AddElement(vparTitulo)
        vpdfptRetorno4.AddCell(vpdfptCelula)

        ' A new cell stacks the four tables vertically as separate elements, so each keeps its own
        ' column layout. The cell is then placed in the one-column vpdfptDadosCabecalho.
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 0, 0, 0, 0, 0, 4, 0)
        vpdfptCelula.AddElement(vpdfptRetorno1)
        vpdfptCelula.AddElement(vpdfptRetorno2)
        vpdfptCelula.AddElement(vpdfptRetorno3)
        vpdfptCelula.AddElement(vpdfptRetorno4)
        vpdfptDadosCabecalho.AddCell(vpdfptCelula)

        ' vpdfptCelula is reused for the outer wrapper cell, which holds vpdfptDadosCabecalho. Its
        ' first argument is 13, where the inner cells use 0.
        PDFNComFuncoes.CriarCelulaLimpa(vpdfptCelula, 13, 0, 0, 0, 0, 4, 0)
        vpdfptCelula.AddElement(vpdfptDadosCabecalho)

        ' vpdfptRetorno5 is a full-width, one-column table holding the wrapper cell. It is the
        ' only object callers receive, and the other tables reach the page only through it.
        PDFNComFuncoes.MontaTabela(vpdfptRetorno5, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)
        vpdfptRetorno5.AddCell(vpdfptCelula)

        Return vpdfptRetorno5

    End Function

End Class
