' Builds two blocks of the national NFS-e PDF as iTextSharp tables: the intermediary block and the
' service-rendered block. Both methods read the shared DataSet fDS, whose tables and rows carry
' the document sections (interm, serv, NFSe, DPS). Each field becomes a small label above a value,
' and the value falls back to "-" when the source is missing or null. City and UF text comes from
' Recordset queries against fdbNFSeNac. Each method stacks its inner row tables in one cell of a
' single-column table, then wraps that in a padded cell inside a final single-column table that it
' returns.
Option Compare Text

Imports System.Collections.Generic
Imports System.Data
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports CentralDranolix.Net

Partial Public Class PDFNFSeNacional

    ''' <summary>
    ''' Returns the intermediary block. When fDS has no "interm" table, it returns a one-line notice
    ''' instead of the field grid. In both cases the block is wrapped the same way, so the caller
    ''' can place either result in the same spot.
    ''' </summary>
    Public Function DadosIntermediario() As PdfPTable

        Dim fTable1Col As PdfPTable = Nothing
        Dim fTable2COl As PdfPTable = Nothing
        Dim fTable3Col As PdfPTable = Nothing
        Dim fTable4Col As PdfPTable = Nothing
        Dim ftb As PdfPTable = Nothing

        Dim ftbInterm As DataTable = Nothing
        Dim frowInterm As DataRow = Nothing
        Dim frowEndereco As DataRow = Nothing

        Dim fCelula As PdfPCell = Nothing

        Dim fTexto As Paragraph = Nothing

        Dim fValor As String = ""
        Dim fSQL As String = ""

        Dim frs As New Recordset

        ' The presence of the "interm" table alone decides which layout is built. The address rows
        ' below can still be Nothing even when the table exists.
        If fDS.Tables.Contains("interm") Then
            ftbInterm = fDS.Tables("interm")
        End If
        ' frowInterm is the "end" child row and supplies the street parts. frowEndereco is its
        ' "endNac" grandchild and supplies the municipality code and CEP.
        frowInterm = PegarRowFilho("interm", "end", fDS)
        frowEndereco = PegarRowNeto("interm", "end", "endNac", fDS)

        MontaTabela(ftb, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)

        ' No intermediary section means a single centered message, with no labels and no lookups.
        If ftbInterm Is Nothing Then

            MontaTabela(fTable2COl, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)

            CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
            fTexto = New Paragraph("INTERMEDIÁRIO DA OPERAÇÃO NÃO IDENTIFICADO NA NFS-e", fFontArial8)
            fTexto.Alignment = Element.ALIGN_CENTER
            fCelula.AddElement(fTexto)
            fTable2COl.AddCell(fCelula)

            CriarCelulaLimpa(fCelula, 0, -4, 0, 0, 0, 4, 0)
            fCelula.AddElement(fTable2COl)
            ftb.AddCell(fCelula)

            CriarCelulaLimpa(fCelula, 13, 0, 0, 0, 0, 4, 0)
            fCelula.AddElement(ftb)

            MontaTabela(fTable1Col, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)
            fTable1Col.AddCell(fCelula)

            Return fTable1Col

        Else

            ' The first row has four equal columns: the shaded section title plus three fields
            ' (document number, municipal registration, phone).
            MontaTabela(fTable2COl, fTotalPaginaMenosMargens, {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)

            CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
            fTexto = New Paragraph(7)
            fTexto.Add(New Chunk("INTERMEDIÁRIO DA OPERAÇÃO", fFontArial7Bold))
            fCelula.AddElement(fTexto)
            fCelula.BackgroundColor = New BaseColor(230, 230, 230)
            fTable2COl.AddCell(fCelula)

            CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
            fTexto = New Paragraph(7)
            fTexto.Add(New Chunk("CNPJ / CPF / NIF", fFontArial6Bold))
            fCelula.AddElement(fTexto)
            fTexto = New Paragraph(9)
            fValor = "-"
            If Not ftbInterm Is Nothing Then
                ' Select Case True takes the first branch whose column exists with a non-null
                ' value, so CNPJ wins over CPF, and CPF wins over NIF. If none match, fValor stays
                ' "-".
                Select Case True
                    Case ftbInterm.Columns.Contains("CNPJ") AndAlso Not IsDBNull(ftbInterm.Rows(0).Item("CNPJ"))
                        ' The value is sliced into the usual mask by position. For example,
                        ' "12345678000199" becomes "12.345.678/0001-99".
                        fValor = String.Format("{0}.{1}.{2}/{3}-{4}", ftbInterm.Rows(0).Item("CNPJ").Substring(0, 2), ftbInterm.Rows(0).Item("CNPJ").Substring(2, 3), ftbInterm.Rows(0).Item("CNPJ").Substring(5, 3), ftbInterm.Rows(0).Item("CNPJ").Substring(8, 4), ftbInterm.Rows(0).Item("CNPJ").Substring(12, 2))
                    Case ftbInterm.Columns.Contains("CPF") AndAlso Not IsDBNull(ftbInterm.Rows(0).Item("CPF"))
                        ' Converting to a number and back through the 11-digit mask restores any
                        ' leading zeros. For example, "01234567890" becomes 1234567890 and then
                        ' "012.345.678-90".
                        fValor = Format(CDbl(ftbInterm.Rows(0).Item("CPF")), "000\.000\.000\-00")
                    Case ftbInterm.Columns.Contains("NIF") AndAlso Not IsDBNull(ftbInterm.Rows(0).Item("NIF"))
                        fValor = ftbInterm.Rows(0).Item("NIF").ToString
                End Select
            End If
            fTexto.Add(New Chunk(fValor, fFontArial7))
            fCelula.AddElement(fTexto)
            fTable2COl.AddCell(fCelula)

            CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
            fTexto = New Paragraph(7)
            fTexto.Add(New Chunk("Indicador Municipal (Inscrição)", fFontArial6Bold))
            fCelula.AddElement(fTexto)
            fTexto = New Paragraph(9)
            fValor = "-"
            If Not ftbInterm Is Nothing AndAlso ftbInterm.Columns.Contains("IM") AndAlso Not IsDBNull(ftbInterm.Rows(0).Item("IM")) Then
                fValor = ftbInterm.Rows(0).Item("IM").ToString
            End If
            fTexto.Add(New Chunk(fValor, fFontArial7))
            fCelula.AddElement(fTexto)
            fTable2COl.AddCell(fCelula)

            CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
            fTexto = New Paragraph(7)
            fTexto.Add(New Chunk("Telefone", fFontArial6Bold))
            fCelula.AddElement(fTexto)
            fTexto = New Paragraph(9)
            fValor = "-"
            ' Only the column's presence is checked here. A null phone becomes an empty string,
            ' falls to Case Else, and leaves the cell blank instead of "-".
            If Not ftbInterm Is Nothing AndAlso ftbInterm.Columns.Contains("fone") Then
                Dim fFone As String = ftbInterm.Rows(0).Item("fone").ToString
                ' The layout is chosen by digit count. 10 digits: "1133334444" becomes "(11)
                ' 3333-4444". 11 digits: "11999998888" becomes "(11) 9 9999-8888". 12 and 13
                ' digits add a leading two-digit country code, so "551133334444" becomes "+55 (11)
                ' 3333-4444". Any other length is printed unchanged.
                Select Case Len(fFone)
                    Case 10
                        fValor = String.Format("({0}) {1}-{2}", fFone.Substring(0, 2), fFone.Substring(2, 4), fFone.Substring(6))
                    Case 11
                        fValor = String.Format("({0}) {1} {2}-{3}", fFone.Substring(0, 2), fFone.Substring(2, 1), fFone.Substring(3, 4), fFone.Substring(7))
                    Case 12
                        fValor = String.Format("+{0} ({1}) {2}-{3}", fFone.Substring(0, 2), fFone.Substring(2, 2), fFone.Substring(4, 4), fFone.Substring(8))
                    Case 13
                        fValor = String.Format("+{0} ({1}) {2} {3}-{4}", fFone.Substring(0, 2), fFone.Substring(2, 2), fFone.Substring(4, 1), fFone.Substring(5, 4), fFone.Substring(9))
                    Case Else
                        fValor = fFone
                End Select
            End If
            fTexto.Add(New Chunk(fValor, fFontArial7))
            fCelula.AddElement(fTexto)
            fTable2COl.AddCell(fCelula)

            ' The second row gives the name a double-width column, followed by the municipality
            ' and code/CEP columns.
            MontaTabela(fTable3Col, fTotalPaginaMenosMargens, {fDuasColunas, fUmaColuna, fUmaColuna}, 0)

            CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
            fTexto = New Paragraph(7)
            fTexto.Add(New Chunk("Nome / Nome Empresarial", fFontArial6Bold))
            fCelula.AddElement(fTexto)
            fTexto = New Paragraph(9)
            fValor = "-"
            If Not ftbInterm Is Nothing AndAlso ftbInterm.Columns.Contains("xNome") AndAlso Not IsDBNull(ftbInterm.Rows(0).Item("xNome")) Then
                fValor = ftbInterm.Rows(0).Item("xNome").ToString
            End If
            fTexto.Add(New Chunk(fValor, fFontArial7))
            fCelula.AddElement(fTexto)
            fTable3Col.AddCell(fCelula)

            CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
            fTexto = New Paragraph(7)
            fTexto.Add(New Chunk("Município / Sigla UF", fFontArial6Bold))
            fCelula.AddElement(fTexto)
            fTexto = New Paragraph(9)
            ' fSQL is reset so that a query is only run when the endNac row exists.
            fSQL = ""
            fValor = "-"
            If Not frowEndereco Is Nothing Then
                ' Val followed by CLng turns the municipality code into a whole number, and
                ' non-numeric text becomes 0. The query returns the city name and UF joined as
                ' "Name - UF", with NULLs replaced by empty text.
                fSQL = String.Format("Select ISNULL(Nome,'') + ' - ' + ISNULL(UF,'') AS Cidade FROM GERAL..Cidade WHERE CodigoMunicipioFOL = {0}", CLng(Val(frowEndereco("cMun").ToString)))
            End If
            If fSQL <> "" Then frs.Open(fSQL, fdbNFSeNac, True, 0, 10, 0, "")
            If Not frs.EOF Then fValor = frs.Fields("Cidade")
            ' The recordset is closed only when State is 1, which is the state an Open call leaves
            ' it in.
            If frs.State = 1 Then frs.Close()
            fTexto.Add(New Chunk(fValor, fFontArial7))
            fCelula.AddElement(fTexto)
            fTable3Col.AddCell(fCelula)

            CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
            fTexto = New Paragraph(7)
            fTexto.Add(New Chunk("Código IBGE / CEP", fFontArial6Bold))
            fCelula.AddElement(fTexto)
            fTexto = New Paragraph(9)
            fValor = "-"
            ' Municipality code and CEP are printed exactly as stored, joined by " - ".
            If Not frowEndereco Is Nothing Then fValor = String.Format("{0} - {1}", frowEndereco("cMun"), frowEndereco("CEP"))
            fTexto.Add(New Chunk(fValor, fFontArial7))
            fCelula.AddElement(fTexto)
            fTable3Col.AddCell(fCelula)

            ' The last row has two double-width columns, for the address and the e-mail.
            MontaTabela(fTable4Col, fTotalPaginaMenosMargens, {fDuasColunas, fDuasColunas}, 0)

            CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 5, 4, 0)
            fTexto = New Paragraph(7)
            fTexto.Add(New Chunk("Endereço", fFontArial6Bold))
            fCelula.AddElement(fTexto)
            fTexto = New Paragraph(9)

            fValor = ""

            ' The address is built from the "end" row. Each of street, number, complement and
            ' district is added only if its column exists and is not null. The parts are joined by
            ' " - ", so "Rua A", "10" and "Centro" give "Rua A - 10 - Centro". With no parts, the
            ' cell shows "-".
            If Not frowInterm Is Nothing Then
                Dim fPartesEndereco As New List(Of String)

                If frowInterm.Table.Columns.Contains("xLgr") AndAlso Not IsDBNull(frowInterm.Item("xLgr")) Then
                    fPartesEndereco.Add(frowInterm.Item("xLgr").ToString)
                End If

                If frowInterm.Table.Columns.Contains("nro") AndAlso Not IsDBNull(frowInterm.Item("nro")) Then
                    fPartesEndereco.Add(frowInterm.Item("nro").ToString)
                End If

                If frowInterm.Table.Columns.Contains("xCpl") AndAlso Not IsDBNull(frowInterm.Item("xCpl")) Then
                    fPartesEndereco.Add(frowInterm.Item("xCpl").ToString)
                End If

                If frowInterm.Table.Columns.Contains("xBairro") AndAlso Not IsDBNull(frowInterm.Item("xBairro")) Then
                    fPartesEndereco.Add(frowInterm.Item("xBairro").ToString)
                End If

                If fPartesEndereco.Count > 0 Then
                    fValor = String.Join(" - ", fPartesEndereco)
                Else
                    fValor = "-"
                End If

            Else
                fValor = "-"
            End If

            fTexto.Add(New Chunk(fValor, fFontArial7))
            fCelula.AddElement(fTexto)
            fTable4Col.AddCell(fCelula)

            CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 5, 4, 0)
            fTexto = New Paragraph(7)
            fTexto.Add(New Chunk("E-mail", fFontArial6Bold))
            fCelula.AddElement(fTexto)
            fTexto = New Paragraph(9)
            fValor = "-"
            If Not ftbInterm Is Nothing AndAlso ftbInterm.Columns.Contains("email") AndAlso Not IsDBNull(ftbInterm.Rows(0).Item("email")) Then
                fValor = ftbInterm.Rows(0).Item("email").ToString
            End If
            fTexto.Add(New Chunk(fValor, fFontArial7))
            fCelula.AddElement(fTexto)
            fTable4Col.AddCell(fCelula)

            ' The three row tables are stacked inside one cell, so they share a single outer
            ' border and width.
            CriarCelulaLimpa(fCelula, 0, 0, 0, 0, 0, 4, 0)
            fCelula.AddElement(fTable2COl)
            fCelula.AddElement(fTable3Col)
            fCelula.AddElement(fTable4Col)
            ftb.AddCell(fCelula)

            ' This wrapping matches the no-intermediary branch, so both layouts come back with the
            ' same outer structure.
            CriarCelulaLimpa(fCelula, 13, 0, 0, 0, 0, 4, 0)
            fCelula.AddElement(ftb)

            MontaTabela(fTable1Col, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)
            fTable1Col.AddCell(fCelula)

            Return fTable1Col

        End If

    End Function

    ''' <summary>
    ''' Returns the service-rendered block. It has a four-column code row, a single
    ''' description-of-tax line, and the free-text service description, wrapped like the
    ''' intermediary block but with a minimum height.
    ''' </summary>
    Public Function DadosServicoPrestado() As PdfPTable

        Dim ftb1 As PdfPTable = Nothing
        Dim ftb2 As PdfPTable = Nothing
        Dim ftb3 As PdfPTable = Nothing
        Dim ftb4 As PdfPTable = Nothing
        Dim ftb5 As PdfPTable = Nothing

        Dim ftbServ As DataTable = Nothing
        Dim frowServ As DataRow = Nothing
        Dim frowinfNFSe As DataRow = Nothing
        Dim frowinfDPS As DataRow = Nothing
        Dim frowLocalPrest As DataRow = Nothing

        Dim fCelula As PdfPCell = Nothing

        Dim fTexto As Paragraph = Nothing

        Dim fValor As String = ""
        Dim fValorAux As String = ""

        Dim frs As New Recordset

        If fDS.Tables.Contains("serv") Then
            ftbServ = fDS.Tables("serv")
        End If
        ' Each of these rows may be Nothing, and every field below checks for that before reading
        ' a column.
        frowServ = PegarRowFilho("serv", "cServ", fDS)
        frowinfNFSe = PegarRowFilho("NFSe", "infNFSe", fDS)
        frowinfDPS = PegarRowFilho("DPS", "infDPS", fDS)
        frowLocalPrest = PegarRowFilho("serv", "locPrest", fDS)

        MontaTabela(ftb1, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)
        ' The four columns hold the shaded title, the tax codes, the NBS code, and the place of
        ' service.
        MontaTabela(ftb2, fTotalPaginaMenosMargens, {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)

        CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
        fTexto = New Paragraph(7)
        fTexto.Add(New Chunk("SERVIÇO PRESTADO", fFontArial7Bold))
        fCelula.AddElement(fTexto)
        fCelula.BackgroundColor = New BaseColor(230, 230, 230)
        ftb2.AddCell(fCelula)

        CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
        fTexto = New Paragraph(7)
        fTexto.Add(New Chunk("Código de Tributação Nacional / Municipal", fFontArial6Bold))
        fCelula.AddElement(fTexto)
        fTexto = New Paragraph(9)
        fValor = "-"
        fValorAux = "-"
        If Not frowServ Is Nothing AndAlso frowServ.Table.Columns.Contains("cTribNac") AndAlso Not IsDBNull(frowServ.Item("cTribNac")) Then
            fValor = frowServ.Item("cTribNac").ToString
        End If
        If Not frowServ Is Nothing AndAlso frowServ.Table.Columns.Contains("cTribMun") AndAlso Not IsDBNull(frowServ.Item("cTribMun")) Then
            fValorAux = frowServ.Item("cTribMun").ToString
        End If
        ' National and municipal codes share one cell. If either is present, both are shown with
        ' "-" standing in for the missing one: cTribNac "010101" with no cTribMun gives "010101 /
        ' -". If neither is present, the cell is a single "-".
        If fValor <> "-" Or fValorAux <> "-" Then
            fValor = String.Format("{0} / {1}", fValor, fValorAux)
        Else
            fValor = "-"
        End If
        fTexto.Add(New Chunk(fValor, fFontArial7))
        fCelula.AddElement(fTexto)
        ftb2.AddCell(fCelula)

        CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
        fTexto = New Paragraph(7)
        fTexto.Add(New Chunk("Código da NBS", fFontArial6Bold))
        fCelula.AddElement(fTexto)
        fTexto = New Paragraph(9)
        fValor = "-"
        If Not frowServ Is Nothing AndAlso frowServ.Table.Columns.Contains("cNBS") AndAlso Not IsDBNull(frowServ.Item("cNBS")) Then
            fValor = frowServ.Item("cNBS").ToString
        End If
        fTexto.Add(New Chunk(fValor, fFontArial7))
        fCelula.AddElement(fTexto)
        ftb2.AddCell(fCelula)

        CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
        fTexto = New Paragraph(7)
        fTexto.Add(New Chunk("Local da Prestação / Sigla UF / País", fFontArial6Bold))
        fCelula.AddElement(fTexto)
        fTexto = New Paragraph(9)
        fValor = "-"
        fValorAux = ""
        ' The country defaults to "BR" and is replaced only when the DPS row carries
        ' cPaisPrestacao. codMun holds the place-of-service text from the NFSe row, trimmed.
        Dim codMun As String = "-"
        Dim sUF As String = "-"
        Dim sPais As String = "BR"

        If Not frowinfNFSe Is Nothing Then
            If frowinfNFSe.Table.Columns.Contains("xLocPrestacao") AndAlso Not IsDBNull(frowinfNFSe.Item("xLocPrestacao")) Then
                codMun = frowinfNFSe.Item("xLocPrestacao").ToString.Trim
            End If
        End If

        If Not frowLocalPrest Is Nothing Then
            If frowLocalPrest.Table.Columns.Contains("cLocPrestacao") Then
                ' The UF is looked up by the numeric form of cLocPrestacao. Val maps empty or
                ' non-numeric text to 0. sUF stays "-" when no city row matches.
                fValorAux = "SELECT UF FROM Cidade WHERE CodigoMunicipioFol = " & CLng(Val(frowLocalPrest.Item("cLocPrestacao").ToString))
                frs.Open(fValorAux, fdbNFSeNac, True, 0, 10, 0, "")
                If Not frs.EOF Then sUF = frs.Fields("UF")
                If frs.State = 1 Then frs.Close()
            End If
        End If

        If Not frowinfDPS Is Nothing Then
            If frowinfDPS.Table.Columns.Contains("cPaisPrestacao") AndAlso Not IsDBNull(frowinfDPS.Item("cPaisPrestacao")) Then
                sPais = frowinfDPS.Item("cPaisPrestacao")
            End If
        End If

        ' The three parts are always joined, even when some are defaults. For example: "São Paulo
        ' / SP / BR" or "- / - / BR".
        fValor = codMun & " / " & sUF & " / " & sPais
        fTexto.Add(New Chunk(fValor, fFontArial7))
        fCelula.AddElement(fTexto)
        ftb2.AddCell(fCelula)

        MontaTabela(ftb3, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)

        CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 2, 4, 0)
        ' The municipal tax description is preferred over the national one. An empty string counts
        ' as absent, so an empty xTribMun falls through to xTribNac.
        fTexto = New Paragraph(10)
        fValor = "-"
        If Not frowinfNFSe Is Nothing Then
            If frowinfNFSe.Table.Columns.Contains("xTribMun") AndAlso Not IsDBNull(frowinfNFSe.Item("xTribMun")) AndAlso frowinfNFSe.Item("xTribMun").ToString <> "" Then
                fValor = frowinfNFSe.Item("xTribMun").ToString
            ElseIf frowinfNFSe.Table.Columns.Contains("xTribNac") AndAlso Not IsDBNull(frowinfNFSe.Item("xTribNac")) AndAlso frowinfNFSe.Item("xTribNac").ToString <> "" Then
                fValor = frowinfNFSe.Item("xTribNac").ToString
            End If
        End If
        fTexto.Add(New Chunk(fValor, fFontArial7))
        fCelula.AddElement(fTexto)
        ftb3.AddCell(fCelula)

        MontaTabela(ftb4, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)

        ' The description cell uses the same larger bottom padding as the address and e-mail cells
        ' of the intermediary block.
        CriarCelulaLimpa(fCelula, 0, 0, 5, 0, 5, 4, 0)
        fTexto = New Paragraph(10)
        fTexto.Add(New Chunk("Descrição do Serviço", fFontArial6Bold))
        fCelula.AddElement(fTexto)
        fTexto = New Paragraph(9)
        fValor = "-"
        If Not frowServ Is Nothing AndAlso frowServ.Table.Columns.Contains("xDescServ") AndAlso Not IsDBNull(frowServ.Item("xDescServ")) Then
            fValor = frowServ.Item("xDescServ").ToString
        End If
        fTexto.Add(New Chunk(fValor, fFontArial7))
        fCelula.AddElement(fTexto)
        ftb4.AddCell(fCelula)

        ' The code row, the tax-description line and the description are stacked in one cell, so
        ' they share the outer border.
        CriarCelulaLimpa(fCelula, 0, 0, 0, 0, 0, 4, 0)
        fCelula.AddElement(ftb2)
        fCelula.AddElement(ftb3)
        fCelula.AddElement(ftb4)
        ftb1.AddCell(fCelula)

        CriarCelulaLimpa(fCelula, 13, 0, 0, 0, 0, 4, 0)
        fCelula.AddElement(ftb1)
        MontaTabela(ftb5, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)
        ' The minimum height is set on the wrapper cell, so the block keeps at least this height
        ' even when the description is short or "-".
        fCelula.MinimumHeight = 70
        ftb5.AddCell(fCelula)

        Return ftb5

    End Function

End Class
