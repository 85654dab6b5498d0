' Builds the ISSQN municipal-tax block of the national NFS-e PDF as one iTextSharp table, reading
' values from the class dataset fDS and, for the state code, from the Cidade table in fdbNFSeNac.
' DadosTributacaoMunicipal fetches every source row up front, then fills four row tables in fixed
' order: one with three columns and three with four columns. Each column holds a bold caption plus
' a value that falls back to "-" when its row, column or value is missing. Finally it nests the
' four row tables, top to bottom, inside two wrapper tables and returns the outer one to the
' caller.
Imports System.Globalization
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class PDFNFSeNacional

#Region "Funções Públicas"
    ''' <summary>
    ''' Returns a one-column table whose single cell wraps the municipal-tax block, so the caller
    ''' can add it like any other section. Rows and values are read fresh on each call, and a
    ''' database lookup runs when the incidence code parses as a number.
    ''' </summary>
    Public Function DadosTributacaoMunicipal() As iTextSharp.text.pdf.PdfPTable
        ' These tables start as Nothing and get created only through PDFNComFuncoes.MontaTabela,
        ' so that call must come before any AddCell on them.
        Dim oPdfTableTributacaoMunicipal, oPdfTableLinhaUnica, oPdfTableDuasLinhas, oPdfTableQuatroLinhas, oPdfTableQuartaLinha As iTextSharp.text.pdf.PdfPTable
        Dim oPdfCell As iTextSharp.text.pdf.PdfPCell
        Dim oParagraph As iTextSharp.text.Paragraph

        ' Reused for every column's value text and reset to "-" before each one, so a column never
        ' shows the previous column's text.
        Dim sConteudo As String = ""
        Dim Sql As String = ""

        ' A single recordset serves the one UF lookup in the first row's third column.
        Dim RsBanco As New CentralDranolix.Net.Recordset

        Dim rowinfNfse As DataRow = Nothing
        Dim rowinfDPS_trib_tribMun As DataRow = Nothing
        Dim rowinfDPS_prest As DataRow = Nothing
        Dim rowinfDPS_trib_tribMun_exigSusp As DataRow = Nothing
        Dim rowinfDPS_valores As DataRow = Nothing
        Dim rowinfNFSe_IBSCBS_valores As DataRow = Nothing
        Dim rowinfDPS_tributado_BM As DataRow = Nothing
        Dim rowinfDPS_DR As DataRow = Nothing
        Dim rowinfDPS_DescIncond As DataRow = Nothing

        ' Each lookup may return Nothing, and each block below checks for that before touching its
        ' row, so a note without a given group simply prints "-" for the related fields.
        rowinfNfse = PDFNComFuncoes.PegarRowFilho("nfse", "infNfse", fDS)
        rowinfDPS_trib_tribMun = PDFNComFuncoes.PegarRowFilho("trib", "tribMun", fDS)
        rowinfDPS_prest = PDFNComFuncoes.PegarRowFilho("prest", "regTrib", fDS)
        rowinfDPS_trib_tribMun_exigSusp = PDFNComFuncoes.PegarRowFilho("tribMun", "exigSusp", fDS)
        ' The valores row comes from the infNFSe group, while the deduction and discount rows
        ' below are taken under infDPS/valores. The fields read from each row depend on that
        ' choice.
        rowinfDPS_valores = PDFNComFuncoes.PegarRowFilho("infNFSe", "valores", fDS)
        rowinfNFSe_IBSCBS_valores = PDFNComFuncoes.PegarRowNeto("infNFSe", "IBSCBS", "valores", fDS)
        rowinfDPS_tributado_BM = PDFNComFuncoes.PegarRowFilho("tribMun", "BM", fDS)
        ' PegarRowNeto reaches one level deeper than PegarRowFilho, taking a grandchild group
        ' under the first two names given.
        rowinfDPS_DR = PDFNComFuncoes.PegarRowNeto("infDPS", "valores", "vDedRed", fDS)
        rowinfDPS_DescIncond = PDFNComFuncoes.PegarRowNeto("infDPS", "valores", "vDescCondIncond", fDS)

        'Construção da tabela inicial
        PDFNComFuncoes.MontaTabela(oPdfTableTributacaoMunicipal, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)

        'Montagem da primeira LINHA, dividido em 3 colunas
        '1- Tituto da linhagem
        '2- Tipo de Tributação do ISSQN
        '3- Município / Sigla UF / País de incidência do ISSQN
        PDFNComFuncoes.MontaTabela(oPdfTableLinhaUnica, fTotalPaginaMenosMargens, {fUmaColuna, fUmaColuna, fDuasColunas}, 0)

        'Primeira coluna com Nome da Linhagem
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 2, 4, 0)
        ' A Paragraph built with 7 sets a 7-point leading for the caption line; value lines below
        ' use 9 for a taller line.
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("TRIBUTAÇÃO MUNICIPAL (ISSQN)", fFontArial7Bold))
        oPdfCell.AddElement(oParagraph)
        ' Only the section title cell gets the light grey fill; every other caption cell keeps the
        ' default background.
        oPdfCell.BackgroundColor = New BaseColor(230, 230, 230)
        oPdfTableLinhaUnica.AddCell(oPdfCell)

        'Segunda coluna com Tipo de Tributação do ISSQN
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 2, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Tipo de Tributação do ISSQN", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        ' The pattern used for every coded field starts here: default "-", then replace it only
        ' when the row exists, has the column and holds a non-null value.
        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' Codes outside 1 to 4 match no Case and leave "-". A stored value that Convert.ToInt32
        ' cannot convert raises an exception out of this method.
        If rowinfDPS_trib_tribMun IsNot Nothing Then
            If rowinfDPS_trib_tribMun.Table.Columns.Contains("tribISSQN") Then
                If Not IsDBNull(rowinfDPS_trib_tribMun("tribISSQN")) Then
                    ' Example: a stored "3" converts to 3 and prints "3 - Exportação de serviço".
                    Select Case Convert.ToInt32(rowinfDPS_trib_tribMun("tribISSQN"))
                        Case 1
                            sConteudo = "1 - Operação tributável"
                        Case 2
                            sConteudo = "2 - Imunidade"
                        Case 3
                            sConteudo = "3 - Exportação de serviço"
                        Case 4
                            sConteudo = "4 - Não Incidência"
                    End Select
                End If
            End If
        End If
        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableLinhaUnica.AddCell(oPdfCell)

        'Terceira coluna com Município / Sigla UF / País de incidência do ISSQN
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 2, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Município / Sigla UF / País de incidência do ISSQN", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"
        ' The three parts default separately, so with nothing found the cell reads "- / - / BR",
        ' because the country falls back to "BR" rather than "-".
        Dim code_Municipio As String = "-"
        Dim sigla_UF As String = "-"
        Dim sigla_Pais As String = "-"

        ' The municipality name comes straight from xLocIncid, but the UF is not in the note data,
        ' so it is looked up from the numeric cLocIncid code.
        If rowinfNfse IsNot Nothing Then
            If rowinfNfse.Table.Columns.Contains("xLocIncid") Then
                If Not IsDBNull(rowinfNfse("xLocIncid")) Then
                    code_Municipio = rowinfNfse("xLocIncid").ToString.Trim
                End If
            End If
            If rowinfNfse.Table.Columns.Contains("cLocIncid") Then
                If Not IsDBNull(rowinfNfse("cLocIncid")) Then
                    Dim lCodigoMunicipio As Long
                    ' TryParse protects the query: only a value that parses as Long is
                    ' concatenated into the SQL, so non-numeric text skips the lookup and leaves
                    ' the UF as "-".
                    If Long.TryParse(rowinfNfse("cLocIncid").ToString.Trim, lCodigoMunicipio) Then
                        ' Example: cLocIncid "3550308" becomes the Long 3550308 and yields the
                        ' query WHERE CodigoMunicipioFOL = 3550308.
                        Sql = "SELECT UF FROM Cidade WHERE CodigoMunicipioFOL = " & lCodigoMunicipio
                        RsBanco.Open(Sql, fdbNFSeNac, True, 0, 10, 0, "")
                        ' Only the first returned row is read. When no city matches, EOF is true
                        ' and the UF stays "-".
                        If Not (RsBanco.EOF) Then
                            sigla_UF = CStr(RsBanco.Fields("UF"))
                        End If
                    End If
                End If
            End If
        End If

        ' Any of the three conditions failing selects "BR", so a missing tribMun row and a null
        ' cPaisResul both print "BR". A present value prints as stored after trimming.
        If rowinfDPS_trib_tribMun IsNot Nothing AndAlso rowinfDPS_trib_tribMun.Table.Columns.Contains("cPaisResul") AndAlso Not IsDBNull(rowinfDPS_trib_tribMun("cPaisResul")) Then
            sigla_Pais = rowinfDPS_trib_tribMun("cPaisResul").ToString.Trim
        Else
            sigla_Pais = "BR"
        End If

        ' Example: xLocIncid "Campinas", a UF lookup returning "SP" and no cPaisResul give
        ' "Campinas / SP / BR".
        sConteudo = code_Municipio & " / " & sigla_UF & " / " & sigla_Pais
        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableLinhaUnica.AddCell(oPdfCell)


        'Montagem da segunda LINHA, dividido em 4 colunas
        '1- Regime Especial de Tributação do ISSQN
        '2- Tipo de Imunidade do ISSQN
        '3- Suspensão da Exigibilidade do ISSQN
        '4- Número Processo Suspensão 
        PDFNComFuncoes.MontaTabela(oPdfTableDuasLinhas, fTotalPaginaMenosMargens, {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)

        'Primeira coluna com Regime Especial de Tributação do ISSQN
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 2, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Regime Especial de Tributação do ISSQN", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' The regime code is read from the regTrib child of the prest group, not from tribMun like
        ' the neighbouring fields.
        If rowinfDPS_prest IsNot Nothing Then
            If rowinfDPS_prest.Table.Columns.Contains("regEspTrib") Then
                If Not IsDBNull(rowinfDPS_prest("regEspTrib")) Then
                    ' Code 0 is a real value here, printed as "0 - Nenhum". Codes 7 and 8, or any
                    ' code above 9, match nothing and print "-".
                    Select Case Convert.ToInt32(rowinfDPS_prest("regEspTrib"))
                        Case 0
                            sConteudo = "0 - Nenhum"
                        Case 1
                            sConteudo = "1 - Ato Cooperado (Cooperativa)"
                        Case 2
                            sConteudo = "2 - Estimativa"
                        Case 3
                            sConteudo = "3 - Microempresa Municipal"
                        Case 4
                            sConteudo = "4 - Notário ou Registrador"
                        Case 5
                            sConteudo = "5 - Profissional Autônomo"
                        Case 6
                            sConteudo = "6 - Sociedade de Profissionais"
                        Case 9
                            sConteudo = "9 - Outros"
                    End Select
                End If
            End If
        End If
        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableDuasLinhas.AddCell(oPdfCell)

        'Segunda coluna com Tipo de Imunidade do ISSQN
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 2, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Tipo de Imunidade do ISSQN", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' Unlike tribISSQN, this field accepts 0, which prints as unspecified immunity. Values
        ' above 5 print "-".
        If rowinfDPS_trib_tribMun IsNot Nothing Then
            If rowinfDPS_trib_tribMun.Table.Columns.Contains("tpImunidade") Then
                If Not IsDBNull(rowinfDPS_trib_tribMun("tpImunidade")) Then
                    Select Case Convert.ToInt32(rowinfDPS_trib_tribMun("tpImunidade"))
                        Case 0
                            sConteudo = "0 - Imunidade (não especificada)"
                        Case 1
                            sConteudo = "1 - Patrimônio, renda ou serviços mútuos (Art 150, VI, a)"
                        Case 2
                            sConteudo = "2 - Templos de qualquer culto (Art 150, VI, b)"
                        Case 3
                            sConteudo = "3 - Partidos, Sindicatos, Educ. e Assist. sem fins lucrativos (Art 150, VI, c)"
                        Case 4
                            sConteudo = "4 - Livros, jornais, periódicos e papel (Art 150, VI, d)"
                        Case 5
                            sConteudo = "5 - Fonogramas e videofonogramas nacionais (Art 150, VI, e)"
                    End Select
                End If
            End If
        End If
        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableDuasLinhas.AddCell(oPdfCell)

        'Terceira coluna com Suspensão da Exigibilidade do ISSQN
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 2, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Suspensão da Exigibilidade do ISSQN", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' The suspension type and the process number in the next column both depend on the
        ' exigSusp row, so without it both columns print "-".
        If rowinfDPS_trib_tribMun_exigSusp IsNot Nothing Then
            If rowinfDPS_trib_tribMun_exigSusp.Table.Columns.Contains("tpSusp") Then
                If Not IsDBNull(rowinfDPS_trib_tribMun_exigSusp("tpSusp")) Then
                    Select Case Convert.ToInt32(rowinfDPS_trib_tribMun_exigSusp("tpSusp"))
                        Case 1
                            sConteudo = "1 - Suspensa por Decisão Judicial"
                        Case 2
                            sConteudo = "2 - Suspensa por Proc. Administrativo"
                    End Select
                End If
            End If
        End If
        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableDuasLinhas.AddCell(oPdfCell)

        'Quarta coluna com Número Processo Suspensão
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 2, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Número Processo Suspensão", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' The process number prints as the stored text with no trimming or formatting.
        If rowinfDPS_trib_tribMun_exigSusp IsNot Nothing Then
            If rowinfDPS_trib_tribMun_exigSusp.Table.Columns.Contains("nProcesso") Then
                If Not IsDBNull(rowinfDPS_trib_tribMun_exigSusp("nProcesso")) Then
                    sConteudo = rowinfDPS_trib_tribMun_exigSusp("nProcesso").ToString
                End If
            End If
        End If

        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableDuasLinhas.AddCell(oPdfCell)


        'Montagem da terceira LINHA, dividido em 4 colunas
        '1- Benefício Municipal
        '2- Cálculo do BM
        '3- Total Deduções / Reduções
        '4- Desconto Incondicionado 
        PDFNComFuncoes.MontaTabela(oPdfTableQuatroLinhas, fTotalPaginaMenosMargens, {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)

        'Primeira coluna com Benefício Municipal
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 2, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Benefício Municipal", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' tpBM picks the benefit wording. Cases 2 to 4 each pull their figure from the BM row and
        ' print "Parametrizado" when that row or value is missing. Other codes print "-".
        If rowinfDPS_valores IsNot Nothing Then
            If rowinfDPS_valores.Table.Columns.Contains("tpBM") Then
                If Not IsDBNull(rowinfDPS_valores("tpBM")) Then
                    Select Case Convert.ToInt32(rowinfDPS_valores("tpBM"))
                        Case 1
                            sConteudo = "Isenção"
                        Case 2
                            ' The percentage prints as stored text, not reformatted, so "5.00"
                            ' appears as "Redução da BC em 5.00 %".
                            Dim sConteudoTrib As String = "Parametrizado"
                            If rowinfDPS_tributado_BM IsNot Nothing Then
                                If rowinfDPS_tributado_BM.Table.Columns.Contains("pRedBCBM") Then
                                    If Not IsDBNull(rowinfDPS_tributado_BM("pRedBCBM")) Then
                                        sConteudoTrib = rowinfDPS_tributado_BM("pRedBCBM").ToString
                                    End If
                                End If
                            End If
                            sConteudo = String.Format("Redução da BC em {0} %", sConteudoTrib)
                        Case 3
                            ' Reduction by amount is the one benefit figure reformatted. It is
                            ' parsed with the invariant culture and shown with two decimals.
                            Dim sConteudoTrib As String = "Parametrizado"
                            If rowinfDPS_tributado_BM IsNot Nothing Then
                                If rowinfDPS_tributado_BM.Table.Columns.Contains("vRedBCBM") Then
                                    If Not IsDBNull(rowinfDPS_tributado_BM("vRedBCBM")) Then
                                        ' Parsing uses the invariant culture, with "." as the
                                        ' decimal point, while ToString("N2") uses the current
                                        ' culture. So "150.5" prints as "150.50" in en-US and
                                        ' "150,50" in pt-BR.
                                        sConteudoTrib = Convert.ToDecimal(rowinfDPS_tributado_BM("vRedBCBM"), CultureInfo.InvariantCulture).ToString("N2")
                                    End If
                                End If
                            End If
                            sConteudo = String.Format("Redução da BC em R$ {0}", sConteudoTrib)
                        Case 4
                            Dim sConteudoTrib As String = "Parametrizado"
                            If rowinfDPS_tributado_BM IsNot Nothing Then
                                If rowinfDPS_tributado_BM.Table.Columns.Contains("pAliq") Then
                                    If Not IsDBNull(rowinfDPS_tributado_BM("pAliq")) Then
                                        ' The rate, like pRedBCBM, is printed as raw stored text
                                        ' with no decimal formatting.
                                        sConteudoTrib = rowinfDPS_tributado_BM("pAliq").ToString
                                    End If
                                End If
                            End If
                            sConteudo = String.Format("Alíquota Diferenciada de {0} %", sConteudoTrib)
                    End Select
                End If
            End If
        End If
        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableQuatroLinhas.AddCell(oPdfCell)

        'Segunda coluna com Cálculo do BM
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 2, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Cálculo do BM", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' The computed benefit value vCalcBM takes priority. vRedBM from the BM row is used only
        ' when vCalcBM is unavailable.
        If rowinfDPS_valores IsNot Nothing AndAlso rowinfDPS_valores.Table.Columns.Contains("vCalcBM") AndAlso Not IsDBNull(rowinfDPS_valores("vCalcBM")) Then
            sConteudo = Convert.ToDecimal(rowinfDPS_valores("vCalcBM"), CultureInfo.InvariantCulture).ToString("N2")
        ElseIf rowinfDPS_tributado_BM IsNot Nothing Then
            If rowinfDPS_tributado_BM.Table.Columns.Contains("vRedBM") Then
                If Not IsDBNull(rowinfDPS_tributado_BM("vRedBM")) Then
                    sConteudo = Convert.ToDecimal(rowinfDPS_tributado_BM("vRedBM"), CultureInfo.InvariantCulture).ToString("N2")
                End If
            End If
        End If
        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableQuatroLinhas.AddCell(oPdfCell)

        'Terceira coluna com Total Deduções / Reduções
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 2, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Total Deduções / Reduções", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' An explicit vDR total wins. Otherwise the column is the sum of the components found in
        ' the Else branch.
        If rowinfDPS_DR IsNot Nothing AndAlso rowinfDPS_DR.Table.Columns.Contains("vDR") AndAlso Not IsDBNull(rowinfDPS_DR("vDR")) Then
            sConteudo = Convert.ToDecimal(rowinfDPS_DR("vDR"), CultureInfo.InvariantCulture).ToString("N2")
        Else
            ' blnTemValor separates "no component present", which prints "-", from a real sum of
            ' zero, which prints "0.00".
            Dim dValor As Decimal = 0
            Dim blnTemValor As Boolean = False

            If rowinfDPS_valores IsNot Nothing Then
                If rowinfDPS_valores.Table.Columns.Contains("vCalcDR") Then
                    If Not IsDBNull(rowinfDPS_valores("vCalcDR")) Then
                        dValor += Convert.ToDecimal(rowinfDPS_valores("vCalcDR"), CultureInfo.InvariantCulture)
                        blnTemValor = True
                    End If
                End If
            End If

            ' Example: vCalcDR "100" and vCalcReeRepRes "20.5" add to 120.5 and print "120.50". If
            ' only one of them exists, only that one is shown.
            If rowinfNFSe_IBSCBS_valores IsNot Nothing Then
                If rowinfNFSe_IBSCBS_valores.Table.Columns.Contains("vCalcReeRepRes") Then
                    If Not IsDBNull(rowinfNFSe_IBSCBS_valores("vCalcReeRepRes")) Then
                        dValor += Convert.ToDecimal(rowinfNFSe_IBSCBS_valores("vCalcReeRepRes"), CultureInfo.InvariantCulture)
                        blnTemValor = True
                    End If
                End If
            End If

            ' The sum is formatted with the current culture, like the other N2 values.
            If blnTemValor Then
                sConteudo = dValor.ToString("N2")
            End If

        End If
        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableQuatroLinhas.AddCell(oPdfCell)

        'Quarta coluna com Desconto Incondicionado 
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 2, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Desconto Incondicionado", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' The unconditional discount comes from vDescIncond inside the vDescCondIncond group and
        ' shows two decimals with no currency prefix.
        If rowinfDPS_DescIncond IsNot Nothing Then
            If rowinfDPS_DescIncond.Table.Columns.Contains("vDescIncond") Then
                If Not IsDBNull(rowinfDPS_DescIncond("vDescIncond")) Then
                    sConteudo = Convert.ToDecimal(rowinfDPS_DescIncond("vDescIncond"), CultureInfo.InvariantCulture).ToString("N2")
                End If
            End If
        End If

        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableQuatroLinhas.AddCell(oPdfCell)


        'Montagem da quarta LINHA, dividido em 4 colunas
        '1- BC ISSQN
        '2- Alíquota Aplicada
        '3- Retenção do ISSQN
        '4- ISSQN Apurado
        PDFNComFuncoes.MontaTabela(oPdfTableQuartaLinha, fTotalPaginaMenosMargens, {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)

        'Primeira coluna com BC ISSQN
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 5, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("BC ISSQN", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' The tax base and the ISSQN amount in this last row are the only values prefixed with "R$
        ' ". Deductions and discount show bare numbers.
        If rowinfDPS_valores IsNot Nothing Then
            If rowinfDPS_valores.Table.Columns.Contains("vBC") Then
                If Not IsDBNull(rowinfDPS_valores("vBC")) Then
                    ' Example: vBC "1000" prints "R$ 1,000.00" under en-US, or "R$ 1.000,00" under
                    ' pt-BR.
                    sConteudo = "R$ " & Convert.ToDecimal(rowinfDPS_valores("vBC"), CultureInfo.InvariantCulture).ToString("N2")
                End If
            End If
        End If

        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableQuartaLinha.AddCell(oPdfCell)

        'Segunda coluna com Alíquota Aplicada
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 5, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Alíquota Aplicada", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        If rowinfDPS_valores IsNot Nothing Then
            If rowinfDPS_valores.Table.Columns.Contains("pAliqAplic") Then
                If Not IsDBNull(rowinfDPS_valores("pAliqAplic")) Then
                    ' The applied rate is reformatted to two decimals with " %" appended, so "2"
                    ' prints "2.00 %" under en-US.
                    sConteudo = Convert.ToDecimal(rowinfDPS_valores("pAliqAplic"), CultureInfo.InvariantCulture).ToString("N2") & " %"
                End If
            End If
        End If

        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableQuartaLinha.AddCell(oPdfCell)

        'Terceira coluna com Retenção do ISSQN
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 5, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("Retenção do ISSQN", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' Codes 1 to 3 are mapped. Any other code prints "-".
        If rowinfDPS_trib_tribMun IsNot Nothing Then
            If rowinfDPS_trib_tribMun.Table.Columns.Contains("tpRetISSQN") Then
                If Not IsDBNull(rowinfDPS_trib_tribMun("tpRetISSQN")) Then
                    Select Case Convert.ToInt32(rowinfDPS_trib_tribMun("tpRetISSQN"))
                        Case 1
                            sConteudo = "1 - Não Retido"
                        Case 2
                            sConteudo = "2 - Retido pelo Tomador"
                        Case 3
                            sConteudo = "3 - Retido pelo Intermediário"
                    End Select
                End If
            End If
        End If

        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableQuartaLinha.AddCell(oPdfCell)

        'Quarta coluna com ISSQN Apurado
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 5, 0, 5, 4, 0)
        oParagraph = New iTextSharp.text.Paragraph(7)
        oParagraph.Add(New iTextSharp.text.Chunk("ISSQN Apurado", fFontArial6Bold))
        oPdfCell.AddElement(oParagraph)

        oParagraph = New iTextSharp.text.Paragraph(9)
        sConteudo = "-"

        ' The assessed ISSQN is read from the same valores row as the tax base.
        If rowinfDPS_valores IsNot Nothing Then
            If rowinfDPS_valores.Table.Columns.Contains("vISSQN") Then
                If Not IsDBNull(rowinfDPS_valores("vISSQN")) Then
                    sConteudo = "R$ " & Convert.ToDecimal(rowinfDPS_valores("vISSQN"), CultureInfo.InvariantCulture).ToString("N2")
                End If
            End If
        End If

        oParagraph.Add(New iTextSharp.text.Chunk(sConteudo, fFontArial7))
        oPdfCell.AddElement(oParagraph)
        oPdfTableQuartaLinha.AddCell(oPdfCell)


        ' A fresh cell acts as the container for the four row tables. The order of the AddElement
        ' calls below fixes their order down the page.
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 0, 0, 0, 0, 0, 4, 0)

        ' Each row table has its own column widths, which is why the rows are kept as separate
        ' tables stacked in one cell rather than merged into one grid.
        oPdfCell.AddElement(oPdfTableLinhaUnica)
        oPdfCell.AddElement(oPdfTableDuasLinhas)
        oPdfCell.AddElement(oPdfTableQuatroLinhas)
        oPdfCell.AddElement(oPdfTableQuartaLinha)
        oPdfTableTributacaoMunicipal.AddCell(oPdfCell)

        ' A second cell, built with different arguments from the inner container, wraps the
        ' assembled section table.
        PDFNComFuncoes.CriarCelulaLimpa(oPdfCell, 13, 0, 0, 0, 0, 4, 0)

        oPdfCell.AddElement(oPdfTableTributacaoMunicipal)

        Dim oTabela_DadosTributacaoMunicipal As PdfPTable

        ' The outer table has one full-width column, so its single cell spans the usable page
        ' width.
        PDFNComFuncoes.MontaTabela(oTabela_DadosTributacaoMunicipal, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)
        oTabela_DadosTributacaoMunicipal.AddCell(oPdfCell)

        ' The caller receives only this outer table. The inner tables and cells are reachable only
        ' through it.
        Return oTabela_DadosTributacaoMunicipal
    End Function
#End Region
End Class
