' Builds the provider ("prestador / fornecedor") block of the national NFS-e PDF as an iTextSharp
' table from invoice data already loaded into the class's fDS DataSet. DadosPrestadorFornecedor
' fetches the XML rows it needs once, then fills four single-row tables with label-over-value
' cells. The first holds the document number, municipal registration and phone, the second name,
' city and codes, the third address and e-mail, and the fourth the Simples Nacional status. It
' stacks these tables in one cell of a one-column table and wraps that table in another one-column
' table, which it returns. Fields other than the Simples Nacional option start as "-" and keep it
' when the row or column they need is missing. The city name is the only value looked up in a
' database, through fdbNFSeNac.
Option Compare Text
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports iTextSharp.text.html
Imports CentralDranolix.Net
Partial Public Class PDFNFSeNacional

    ''' <summary>
    ''' Expects fDS to be loaded and to contain a regTrib table with at least one row, because the
    ''' Simples Nacional option is read from it without any checks. fdbNFSeNac must be open whenever
    ''' a city lookup is needed.
    ''' </summary>
    Public Function DadosPrestadorFornecedor() As PdfPTable


        Dim MyTabelaPrincipal As PdfPTable = Nothing
        Dim MyTabelaPrincipal1Coluna As PdfPTable = Nothing
        Dim MyTabela1 As PdfPTable = Nothing
        Dim MyTabela2 As PdfPTable = Nothing
        Dim MyTabela3 As PdfPTable = Nothing
        Dim MyTabela4 As PdfPTable = Nothing


        Dim MyCelula As PdfPCell = Nothing
        Dim MyParagrafo As Paragraph = Nothing

        Dim StrTemp As String = ""
        Dim StrSQL As String = ""

        Dim Rst_Cidade As New Recordset

        Dim Row_infNFSe As DataRow = Nothing
        Dim Row_infDPS As DataRow = Nothing
        Dim Row_infDPSprestPrest As DataRow = Nothing
        Dim Row_infDPSprestPrestEnderInfo As DataRow = Nothing
        Dim Row_prestNac As DataRow = Nothing
        Dim Row_emitEnderNac As DataRow = Nothing
        Dim Row_prestregTrib As DataRow = Nothing
        Dim Row_emit As DataRow = Nothing

        ' Every row below is tested for Nothing before use. Most fields come from one of two
        ' sources: the DPS provider (prest, with its End/endNac address) or the issuer (emit under
        ' infNFSe, with enderNac). The tpEmit tests further down choose between them.
        Row_infNFSe = PegarRowFilho("NFSe", "infNFSe", fDS)
        Row_infDPS = PegarRowFilho("DPS", "infDPS", fDS)
        Row_infDPSprestPrest = PegarRowFilho("infDPS", "prest", fDS)
        Row_infDPSprestPrestEnderInfo = PegarRowFilho("prest", "End", fDS)
        Row_prestNac = PegarRowNeto("prest", "End", "endNac", fDS)
        Row_emitEnderNac = PegarRowFilho("emit", "enderNac", fDS)
        Row_prestregTrib = PegarRowFilho("prest", "regTrib", fDS)
        Row_emit = PegarRowFilho("infNFSe", "emit", fDS)

        ' MontaTabela assigns the new table to the variable passed in, since these variables start
        ' as Nothing. Column widths are given as multiples of the
        ' fUmaColuna/fDuasColunas/fTresColunas values.
        MontaTabela(MyTabelaPrincipal, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)
        ' iTextSharp does not render an incomplete row, so each row table must receive exactly as
        ' many cells as it has columns. Here that is 4 (title plus three fields), then 3, 2 and 2
        ' for the next tables.
        MontaTabela(MyTabela1, fTotalPaginaMenosMargens, {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)

        '##################################################################
        '############################### 1ª Linha #########################
        '##################################################################
        ' ESSENCIA = Prestador x Tomador
        CriarCelulaLimpa(MyCelula, 0, 0, 5, 0, 2, 4, 0)
        ' Each cell follows the same pattern: a label paragraph with 7-point leading, then a value
        ' paragraph in 7pt regular with 9-point leading. Only this title cell uses the 7pt bold
        ' font for its label.
        MyParagrafo = New Paragraph(7)
        MyParagrafo.Add(New Chunk("PRESTADOR / FORNECEDOR", fFontArial7Bold))
        MyCelula.AddElement(MyParagrafo)
        ' The light grey fill (230 on each channel) sets the section title apart from the data
        ' cells.
        MyCelula.BackgroundColor = New BaseColor(230, 230, 230)
        MyTabela1.AddCell(MyCelula)

        ' CNPJ/CPF/NIF
        CriarCelulaLimpa(MyCelula, 0, 0, 5, 0, 2, 4, 0)
        MyParagrafo = New Paragraph(7)
        MyParagrafo.Add(New Chunk("CNPJ / CPF / NIF", fFontArial6Bold))
        MyCelula.AddElement(MyParagrafo)

        ' "-" survives only when the provider row itself is missing. A provider row without any
        ' filled document column shows "Documento não informado" instead.
        StrTemp = "-"
        If Not Row_infDPSprestPrest Is Nothing Then
            ' Select Case True runs the first case that is true, so CNPJ takes precedence over
            ' CPF, and CPF over NIF, when several are filled.
            Select Case True
                Case (Row_infDPSprestPrest.Table.Columns.Contains("CNPJ") AndAlso Not IsDBNull(Row_infDPSprestPrest("CNPJ")))
                    ' Splits the 14-character CNPJ into 2-3-3-4-2 groups. For example,
                    ' 12345678000195 becomes 12.345.678/0001-95. A shorter value makes Substring
                    ' throw.
                    StrTemp = String.Format("{0}.{1}.{2}/{3}-{4}", Row_infDPSprestPrest("CNPJ").Substring(0, 2), Row_infDPSprestPrest("CNPJ").Substring(2, 3), Row_infDPSprestPrest("CNPJ").Substring(5, 3), Row_infDPSprestPrest("CNPJ").Substring(8, 4), Row_infDPSprestPrest("CNPJ").Substring(12, 2))
                Case (Row_infDPSprestPrest.Table.Columns.Contains("CPF") AndAlso Not IsDBNull(Row_infDPSprestPrest("CPF")))
                    ' Converting through Double drops leading zeros, and the zero-padded mask
                    ' restores them. For example, 01234567890 becomes 1234567890 and is printed as
                    ' 012.345.678-90. A non-numeric CPF makes CDbl throw.
                    StrTemp = Format(CDbl(Row_infDPSprestPrest("CPF")), "000\.000\.000\-00")
                Case (Row_infDPSprestPrest.Table.Columns.Contains("NIF") AndAlso Not IsDBNull(Row_infDPSprestPrest("NIF")))
                    ' The NIF is printed exactly as stored, with no mask.
                    StrTemp = Row_infDPSprestPrest("NIF")
                Case Else
                    StrTemp = "Documento não informado"
                End Select
        End If

        MyParagrafo = New Paragraph(9)
        MyParagrafo.Add(New Chunk(StrTemp, fFontArial7))
        MyCelula.AddElement(MyParagrafo)
        MyTabela1.AddCell(MyCelula)

        CriarCelulaLimpa(MyCelula, 0, 0, 5, 0, 2, 4, 0)
        MyParagrafo = New Paragraph(7)
        MyParagrafo.Add(New Chunk("Indicador Municipal (Inscrição)", fFontArial6Bold))
        MyCelula.AddElement(MyParagrafo)
        MyParagrafo = New Paragraph(9)
        StrTemp = "-"
        ' Both the presence of the IM column and a non-null value are checked here.
        If Not Row_infDPSprestPrest Is Nothing AndAlso Row_infDPSprestPrest.Table.Columns.Contains("IM") AndAlso Not IsDBNull(Row_infDPSprestPrest("IM")) Then
            StrTemp = Row_infDPSprestPrest("IM")
        End If
        MyParagrafo.Add(New Chunk(StrTemp, fFontArial7))
        MyCelula.AddElement(MyParagrafo)
        MyTabela1.AddCell(MyCelula)

        CriarCelulaLimpa(MyCelula, 0, 0, 5, 0, 2, 4, 0)
        MyParagrafo = New Paragraph(7)
        MyParagrafo.Add(New Chunk("Telefone", fFontArial6Bold))
        MyCelula.AddElement(MyParagrafo)
        MyParagrafo = New Paragraph(9)
        StrTemp = "-"
        ' Only the presence of the fone column is checked, not DBNull. The digit count selects the
        ' mask: 1133334444 gives (11) 3333-4444, 11987654321 gives (11) 9 8765-4321, 551133334444
        ' gives +55 (11) 3333-4444, and 5511987654321 gives +55 (11) 9 8765-4321. Any other length
        ' is printed unchanged.
        If Not Row_infDPSprestPrest Is Nothing AndAlso Row_infDPSprestPrest.Table.Columns.Contains("fone") Then
            Select Case Len(Row_infDPSprestPrest("fone"))
                Case 10 ' DDD + 8 dígitos
                    StrTemp = String.Format("({0}) {1}-{2}", Row_infDPSprestPrest("fone").Substring(0, 2), Row_infDPSprestPrest("fone").Substring(2, 4), Row_infDPSprestPrest("fone").Substring(6))
                Case 11 ' DDD + 9 dígitos
                    StrTemp = String.Format("({0}) {1} {2}-{3}", Row_infDPSprestPrest("fone").Substring(0, 2), Row_infDPSprestPrest("fone").Substring(2, 1), Row_infDPSprestPrest("fone").Substring(3, 4), Row_infDPSprestPrest("fone").Substring(7))
                Case 12 ' País + DDD + 8 dígitos
                    StrTemp = String.Format("+{0} ({1}) {2}-{3}", Row_infDPSprestPrest("fone").Substring(0, 2), Row_infDPSprestPrest("fone").Substring(2, 2), Row_infDPSprestPrest("fone").Substring(4, 4), Row_infDPSprestPrest("fone").Substring(8))
                Case 13 ' País + DDD + 9 dígitos
                    StrTemp = String.Format("+{0} ({1}) {2} {3}-{4}", Row_infDPSprestPrest("fone").Substring(0, 2), Row_infDPSprestPrest("fone").Substring(2, 2), Row_infDPSprestPrest("fone").Substring(4, 1), Row_infDPSprestPrest("fone").Substring(5, 4), Row_infDPSprestPrest("fone").Substring(9))
                Case Else
                    StrTemp = Row_infDPSprestPrest("fone").ToString
            End Select
        End If
        MyParagrafo.Add(New Chunk(StrTemp, fFontArial7))
        MyCelula.AddElement(MyParagrafo)
        MyTabela1.AddCell(MyCelula)

        '##################################################################
        '############################### 2ª Linha #########################
        '##################################################################

        MontaTabela(MyTabela2, fTotalPaginaMenosMargens, {fDuasColunas, fUmaColuna, fUmaColuna}, 0)

        ' The name takes the double-width first column of this row, and the city and the code/CEP
        ' take the two single columns.
        CriarCelulaLimpa(MyCelula, 0, 0, 5, 0, 2, 4, 0)
        MyParagrafo = New Paragraph(7)
        MyParagrafo.Add(New Chunk("Nome / Nome Empresarial", fFontArial6Bold))
        MyCelula.AddElement(MyParagrafo)
        MyParagrafo = New Paragraph(9)
        StrTemp = "-"
        If Not Row_infDPS Is Nothing AndAlso Row_infDPS.Table.Columns.Contains("tpEmit") Then
            ' tpEmit is compared, through late binding, with a Boolean that is True when the
            ' provider row is missing or has no xNome. When the two compare equal, the name comes
            ' from the issuer row (emit); otherwise it comes from the provider row. The city,
            ' code, address and e-mail cells repeat this test with their own column.
            If Row_infDPS("tpEmit") = (Row_infDPSprestPrest Is Nothing OrElse Not Row_infDPSprestPrest.Table.Columns.Contains("xNome")) Then
                If Not Row_emit Is Nothing AndAlso Row_emit.Table.Columns.Contains("xNome") Then
                    StrTemp = Row_emit("xNome")
                End If
            Else
                If Not Row_infDPSprestPrest Is Nothing AndAlso Row_infDPSprestPrest.Table.Columns.Contains("xNome") Then
                    StrTemp = Row_infDPSprestPrest("xNome")
                End If
            End If
        End If
        MyParagrafo.Add(New Chunk(StrTemp, fFontArial7))
        MyCelula.AddElement(MyParagrafo)
        MyTabela2.AddCell(MyCelula)

        CriarCelulaLimpa(MyCelula, 0, 0, 5, 0, 2, 4, 0)
        MyParagrafo = New Paragraph(7)
        MyParagrafo.Add(New Chunk("Município / Sigla UF", fFontArial6Bold))
        MyCelula.AddElement(MyParagrafo)
        MyParagrafo = New Paragraph(9)
        StrSQL = ""
        StrTemp = "-"
        If Not Row_infDPS Is Nothing AndAlso Row_infDPS.Table.Columns.Contains("tpEmit") Then
            ' This test checks for cMun on the provider row itself, while the provider branch
            ' reads the code from the provider's endNac address row.
            If Row_infDPS("tpEmit") = (Row_infDPSprestPrest Is Nothing OrElse Not Row_infDPSprestPrest.Table.Columns.Contains("cMun")) Then
                ' IsNumeric followed by CLng means only a whole number is written into the SQL
                ' text. For example, cMun 1234567 produces the filter CodigoMunicipioFOL =
                ' 1234567.
                If Not Row_emitEnderNac Is Nothing AndAlso Row_emitEnderNac.Table.Columns.Contains("cMun") AndAlso IsNumeric(Row_emitEnderNac("cMun")) Then
                    ' ISNULL turns a missing name or state into an empty string, so the result
                    ' always has the form "Nome - UF".
                    StrSQL = String.Format("SELECT ISNULL(Nome,'') + ' - ' + ISNULL(UF,'') AS Cidade FROM GERAL..Cidade WHERE CodigoMunicipioFOL = {0}", CLng(Row_emitEnderNac("cMun")))
                End If
            Else
                If Not Row_prestNac Is Nothing AndAlso Row_prestNac.Table.Columns.Contains("cMun") AndAlso IsNumeric(Row_prestNac("cMun")) Then
                    StrSQL = String.Format("SELECT ISNULL(Nome,'') + ' - ' + ISNULL(UF,'') AS Cidade FROM GERAL..Cidade WHERE CodigoMunicipioFOL = {0}", CLng(Row_prestNac("cMun")))
                End If
            End If
        End If
        ' StrSQL stays empty when the chosen address row lacks a numeric cMun, and then no query
        ' is sent.
        If Not StrSQL = "" Then
            Rst_Cidade.Open(StrSQL, fdbNFSeNac, , , 10)
        End If
        ' Only the first returned record is used. When no city matches, the cell keeps "-".
        If Not Rst_Cidade.EOF Then
            StrTemp = Rst_Cidade.Fields("Cidade")
        End If
        MyParagrafo.Add(New Chunk(StrTemp, fFontArial7))
        MyCelula.AddElement(MyParagrafo)
        MyTabela2.AddCell(MyCelula)

        CriarCelulaLimpa(MyCelula, 0, 0, 5, 0, 2, 4, 0)
        MyParagrafo = New Paragraph(7)
        MyParagrafo.Add(New Chunk("Código IBGE / CEP", fFontArial6Bold))
        MyCelula.AddElement(MyParagrafo)
        MyParagrafo = New Paragraph(9)
        StrTemp = "-"
        If Not Row_infDPS Is Nothing AndAlso Row_infDPS.Table.Columns.Contains("tpEmit") Then
            If Row_infDPS("tpEmit") = (Row_infDPSprestPrest Is Nothing OrElse Not Row_infDPSprestPrest.Table.Columns.Contains("cMun")) Then
                If Not Row_emitEnderNac Is Nothing Then
                    ' The cell shows the municipality code and then the CEP. For example, cMun
                    ' 1234567 and CEP 12345678 give "1234567 / 12345678".
                    StrTemp = IIf(Row_emitEnderNac.Table.Columns.Contains("cMun"), Row_emitEnderNac("cMun") & " / ", " - ")
                    StrTemp &= IIf(Row_emitEnderNac.Table.Columns.Contains("CEP"), Row_emitEnderNac("CEP"), " - ")
                End If
            Else
                If Not Row_prestNac Is Nothing Then
                    StrTemp = IIf(Row_prestNac.Table.Columns.Contains("cMun"), Row_prestNac("cMun") & " / ", " - ")
                    StrTemp &= IIf(Row_prestNac.Table.Columns.Contains("CEP"), Row_prestNac("CEP"), " - ")
                End If
            End If
        End If
        MyParagrafo.Add(New Chunk(StrTemp, fFontArial7))
        MyCelula.AddElement(MyParagrafo)
        MyTabela2.AddCell(MyCelula)

        '##################################################################
        '############################### 3ª Linha #########################
        '##################################################################

        MontaTabela(MyTabela3, fTotalPaginaMenosMargens, {fDuasColunas, fDuasColunas}, 0)

        ' Address and e-mail split this row into two double-width columns.
        CriarCelulaLimpa(MyCelula, 0, 0, 5, 0, 2, 4, 0)
        MyParagrafo = New Paragraph(7)
        MyParagrafo.Add(New Chunk("Endereço", fFontArial6Bold))
        MyCelula.AddElement(MyParagrafo)
        MyParagrafo = New Paragraph(9)
        StrTemp = "-"
        If Not Row_infDPS Is Nothing AndAlso Row_infDPS.Table.Columns.Contains("tpEmit") Then
            If Row_infDPS("tpEmit") = (Row_infDPSprestPrest Is Nothing OrElse Not Row_infDPSprestPrest.Table.Columns.Contains("xLgr")) Then
                If Not Row_emitEnderNac Is Nothing Then
                    ' The parts are joined as "xLgr, nro, xCpl, xBairro", for example "Rua A, 10,
                    ' Sala 2, Centro". Every part except the district carries its own trailing ",
                    ' ".
                    If Row_emitEnderNac.Table.Columns.Contains("xLgr") Then
                        StrTemp = String.Format("{0}, ", Row_emitEnderNac("xLgr"))
                    End If
                    If Row_emitEnderNac.Table.Columns.Contains("nro") Then
                        StrTemp += String.Format("{0}, ", Row_emitEnderNac("nro"))
                    End If
                    If Row_emitEnderNac.Table.Columns.Contains("xCpl") Then
                        StrTemp += String.Format("{0}, ", Row_emitEnderNac("xCpl"))
                    End If
                    If Row_emitEnderNac.Table.Columns.Contains("xBairro") Then
                        StrTemp += String.Format("{0}", Row_emitEnderNac("xBairro"))
                    End If
                End If
            Else
                If Not Row_prestNac Is Nothing Then
                    ' This branch builds the same address format from the provider's endNac row.
                    If Row_prestNac.Table.Columns.Contains("xLgr") Then
                        StrTemp = String.Format("{0}, ", Row_prestNac("xLgr"))
                    End If
                    If Row_prestNac.Table.Columns.Contains("nro") Then
                        StrTemp += String.Format("{0}, ", Row_prestNac("nro"))
                    End If
                    If Row_prestNac.Table.Columns.Contains("xCpl") Then
                        StrTemp += String.Format("{0}, ", Row_prestNac("xCpl"))
                    End If
                    If Row_prestNac.Table.Columns.Contains("xBairro") Then
                        StrTemp += String.Format("{0}", Row_prestNac("xBairro"))
                    End If
                End If
            End If
        End If
        MyParagrafo.Add(New Chunk(StrTemp, fFontArial7))
        MyCelula.AddElement(MyParagrafo)
        MyTabela3.AddCell(MyCelula)

        CriarCelulaLimpa(MyCelula, 0, 0, 5, 0, 2, 4, 0)
        MyParagrafo = New Paragraph(7)
        MyParagrafo.Add(New Chunk("E-mail", fFontArial6Bold))
        MyCelula.AddElement(MyParagrafo)
        MyParagrafo = New Paragraph(9)
        StrTemp = "-"
        If Not Row_infDPS Is Nothing AndAlso Row_infDPS.Table.Columns.Contains("tpEmit") Then
            ' The e-mail cell uses the same issuer-or-provider test as the name, keyed on the
            ' email column.
            If Row_infDPS("tpEmit") = (Row_infDPSprestPrest Is Nothing OrElse Not Row_infDPSprestPrest.Table.Columns.Contains("email")) Then
                If Not Row_emit Is Nothing AndAlso Row_emit.Table.Columns.Contains("email") Then
                    StrTemp = Row_emit("email")
                End If
            Else
                If Not Row_infDPSprestPrest Is Nothing AndAlso Row_infDPSprestPrest.Table.Columns.Contains("email") Then
                    StrTemp = Row_infDPSprestPrest("email")
                End If
            End If
        End If
        MyParagrafo.Add(New Chunk(StrTemp, fFontArial7))
        MyCelula.AddElement(MyParagrafo)
        MyTabela3.AddCell(MyCelula)

        '##################################################################
        '############################### 4ª Linha #########################
        '##################################################################

        MontaTabela(MyTabela4, fTotalPaginaMenosMargens, {fUmaColuna, fTresColunas}, 0)

        CriarCelulaLimpa(MyCelula, 0, 0, 5, 0, 5, 4, 0)
        MyParagrafo = New Paragraph(7)
        MyParagrafo.Add(New Chunk("Simples Nacional na Data de Competência", fFontArial6Bold))
        MyCelula.AddElement(MyParagrafo)
        MyParagrafo = New Paragraph(9)

        ' This value is read directly from the first row of the regTrib table, not from
        ' Row_prestregTrib, and without any null or column checks. A missing table, an empty table
        ' or an absent opSimpNac column therefore throws.
        Dim OpSimpNac As Object = fDS.Tables("regTrib").Rows(0)("opSimpNac")
        ' Codes 1, 2 and 3 map to their labels, and any other value prints "-".
        If OpSimpNac = 1 Then
            StrTemp = "1 - Não Optante"
        ElseIf OpSimpNac = 2 Then
            StrTemp = "2 - Optante - Microempreendedor Individual (MEI)"
        ElseIf OpSimpNac = 3 Then
            StrTemp = "3 - Optante - Microempresa ou Empresa de Pequeno Porte (Me/EPP)"
        Else
            StrTemp = "-"
        End If

        MyParagrafo.Add(New Chunk(StrTemp, fFontArial7))
        MyCelula.AddElement(MyParagrafo)
        MyTabela4.AddCell(MyCelula)

        CriarCelulaLimpa(MyCelula, 0, 0, 5, 0, 5, 4, 0)
        MyParagrafo = New Paragraph(7)
        MyParagrafo.Add(New Chunk("Regime de Apuração Tributária pelo SN", fFontArial6Bold))
        MyCelula.AddElement(MyParagrafo)
        MyParagrafo = New Paragraph(9)

        StrTemp = "-"
        ' This code, unlike opSimpNac, comes from the regTrib row under prest. The cell keeps "-"
        ' when that row or column is missing or when the code is outside 1 to 3.
        If Not Row_prestregTrib Is Nothing AndAlso Row_prestregTrib.Table.Columns.Contains("regApTribSN") Then
            Dim TempRegApTribSN As Object = Row_prestregTrib("regApTribSN")
            Select Case True
                Case TempRegApTribSN = 1
                    StrTemp = "1 – Regime de apuração dos tributos federais e municipal pelo SN"
                Case TempRegApTribSN = 2
                    StrTemp = "2 – Regime de apuração dos tributos federais pelo SN e o ISSQN pela NFS-e conforme respectiva legislação municipal Do tributo"
                Case TempRegApTribSN = 3
                    StrTemp = "3 – Regime de apuração dos tributos federais e municipal pela NFS-e conforme respectivas legislações federal e municipal de cada tributo"
                Case Else
                    StrTemp = "-"
            End Select
        End If
        MyParagrafo.Add(New Chunk(StrTemp, fFontArial7))
        MyCelula.AddElement(MyParagrafo)
        MyTabela4.AddCell(MyCelula)

        ' The four row tables are stacked in a single cell so they print as one block inside the
        ' outer table.
        CriarCelulaLimpa(MyCelula, 0, 0, 0, 0, 0, 4, 0)
        MyCelula.AddElement(MyTabela1)
        MyCelula.AddElement(MyTabela2)
        MyCelula.AddElement(MyTabela3)
        MyCelula.AddElement(MyTabela4)
        MyTabelaPrincipal.AddCell(MyCelula)

        ' Joga a Caixa1 e os Dados do Prestador para uma caixa2, tipo uma imagem transparente para posicionar a tabela dentro da caixa 1...
        CriarCelulaLimpa(MyCelula, 13, 0, 0, 0, 0, 4, 0)
        MyCelula.AddElement(MyTabelaPrincipal)

        ' The table returned to the caller is this one-column wrapper, which holds the main table
        ' through the cell prepared above.
        MontaTabela(MyTabelaPrincipal1Coluna, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)
        MyTabelaPrincipal1Coluna.AddCell(MyCelula)

        Return MyTabelaPrincipal1Coluna
    End Function

End Class
