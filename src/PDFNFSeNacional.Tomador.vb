' Builds the PDF block for the taker/acquirer of a national NFS-e. It reads the "toma" table and
' its address rows from the shared dataset fDS, and looks up the municipality name in
' GERAL..Cidade through fdbNFSeNac. DadosTomadorAdquirente fills three inner tables: an
' identification row, a name and place row, and an address and e-mail row. It stacks them in one
' cell of a full-width outer table and wraps that table in a second single-column table, which it
' returns. Fonts, column widths and the PDFNComFuncoes helpers are shared with the rest of the
' partial class, and Option Compare Text makes the string comparisons here case-insensitive.
Option Compare Text

Imports System.Net.Mail
Imports CentralDranolix.Net
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports MessagingToolkit.Barcode

Partial Public Class PDFNFSeNacional

#Region "Declarações"

    'atributos e variaveis

    'fontes 

    'Dataset com os dados da nota fiscal

#End Region
    ''' <summary>
    ''' Returns a one-column table whose single cell holds the taker block; when fDS has no "toma"
    ''' table, the block holds only a centered notice. Only the first row of "toma" is read, so that
    ''' table must have at least one row whenever it exists.
    ''' </summary>
    Public Function DadosTomadorAdquirente() As PdfPTable

        Dim xTable As PdfPTable = Nothing
        Dim xTableDadosChaveNFSe As PdfPTable = Nothing
        Dim xTableDTE1 As PdfPTable = Nothing
        Dim xTableDTE2 As PdfPTable = Nothing
        Dim xTableSmall As PdfPTable = Nothing
        Dim xCell As PdfPCell = Nothing
        Dim xRunText As Paragraph = Nothing

        Dim xCPFCNPJ As String = ""
        Dim xCidadeUF As String = ""

        ' One Recordset serves the municipality lookup; it is opened only when a query was built
        ' and is closed again before the address cells are made.
        Dim xRS As New Recordset
        Dim xtbTomador As DataTable = Nothing

        Dim rTomador As DataRow = Nothing
        Dim rEndTom As DataRow = Nothing

        ' xtbTomador, rTomador and rEndTom may each be Nothing; every cell that depends on
        ' rTomador or rEndTom falls back to "-" when its row is missing.
        xtbTomador = fDS.Tables("toma")
        rTomador = PDFNComFuncoes.PegarRowFilho("toma", "End", fDS)
        rEndTom = PDFNComFuncoes.PegarRowNeto("toma", "End", "endNac", fDS)

        ' Full-width, one-column outer table; all inner tables end up in a single cell of it.
        PDFNComFuncoes.MontaTabela(xTable, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)
        xTable.HorizontalAlignment = Element.ALIGN_RIGHT

        ' The Do...Loop runs once and acts as a block that can be left early: both paths finish
        ' the wrapping and leave with Exit Do.
        Do
            'se não houver tomador/adquirente, braba celula (desenha borda) e cai fora do Do (xTable já está com a borda )
            If xtbTomador Is Nothing Then

                PDFNComFuncoes.MontaTabela(xTableSmall, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)

                PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, 0, 5, 0, 2, 4, 0)
                xRunText = New Paragraph("TOMADOR/ADQUIRENTE DA OPERAÇÃO NÃO IDENTIFICADO NA NFS-e", fFontArial8)
                xRunText.Alignment = Element.ALIGN_CENTER
                xCell.AddElement(xRunText)
                xTableSmall.AddCell(xCell)

                PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, -4, 0, 0, 0, 4, 0)
                xCell.AddElement(xTableSmall)
                xTable.AddCell(xCell)

                ' Same wrapping as at the end of the normal path, so both paths return the same
                ' nesting: xTableDTE1, then xTable, then the content.
                PDFNComFuncoes.CriarCelulaLimpa(xCell, 13, 0, 0, 0, 0, 4, 0)
                xCell.AddElement(xTable)
                PDFNComFuncoes.MontaTabela(xTableDTE1, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)
                xTableDTE1.AddCell(xCell)
                Exit Do

            End If

            ' Four equal columns: the heading cell, then the CNPJ/CPF/NIF, municipal registration
            ' and phone cells.
            PDFNComFuncoes.MontaTabela(xTableSmall, fTotalPaginaMenosMargens, New Single() {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna}, 0)

            PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, 0, 5, 0, 2, 4, 0)
            xRunText = New Paragraph(7)
            xRunText.Add(New Chunk("TOMADOR / ADQUIRENTE", fFontArial7Bold))
            xCell.AddElement(xRunText)
            xCell.BackgroundColor = New BaseColor(230, 230, 230)
            xTableSmall.AddCell(xCell)

            'cnpj / cpf / nif
            PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, 0, 5, 0, 2, 4, 0)
            xRunText = New Paragraph(7)
            xRunText.Add(New Chunk("CNPJ / CPF / NIF", fFontArial6Bold))
            xCell.AddElement(xRunText)
            xRunText = New Paragraph(9)
            ' Select Case True takes the first case that holds, so a CNPJ wins over a CPF and a
            ' CPF over a NIF; with none of the three filled, the cell shows "-".
            Select Case True
                Case xtbTomador.Columns.Contains("CNPJ") AndAlso Not IsDBNull(xtbTomador.Rows(0)("CNPJ"))
                    ' The CNPJ is cut into 2-3-3-4-2 characters, so "12345678000195" becomes
                    ' "12.345.678/0001-95"; a value shorter than 14 characters makes Substring
                    ' throw.
                    xCPFCNPJ = String.Format("{0}.{1}.{2}/{3}-{4}",
                                             [xtbTomador].Rows(0)("CNPJ").Substring(0, 2),
                                             [xtbTomador].Rows(0)("CNPJ").Substring(2, 3),
                                             [xtbTomador].Rows(0)("CNPJ").Substring(5, 3),
                                             [xtbTomador].Rows(0)("CNPJ").Substring(8, 4),
                                             [xtbTomador].Rows(0)("CNPJ").Substring(12, 2))
                Case xtbTomador.Columns.Contains("CPF") AndAlso Not IsDBNull(xtbTomador.Rows(0)("CPF"))
                    ' CDbl drops leading zeros and the mask restores them: "01234567890" becomes
                    ' 1234567890, which prints as "012.345.678-90".
                    xCPFCNPJ = Format(CDbl([xtbTomador].Rows(0)("CPF")), "000\.000\.000\-00")
                Case xtbTomador.Columns.Contains("NIF") AndAlso Not IsDBNull(xtbTomador.Rows(0)("NIF"))
                    xCPFCNPJ = [xtbTomador].Rows(0)("NIF").ToString
                Case Else
                    xCPFCNPJ = "-"
            End Select
            xRunText.Add(New Chunk(xCPFCNPJ, fFontArial7))
            xCell.AddElement(xRunText)
            xTableSmall.AddCell(xCell)

            'inscricao municipal
            PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, 0, 5, 0, 2, 4, 0)
            xRunText = New Paragraph(7)
            xRunText.Add(New Chunk("Indicador Municipal (Inscrição)", fFontArial6Bold))
            xCell.AddElement(xRunText)
            xRunText = New Paragraph(9)
            ' xCPFCNPJ is reused as the display text for every cell and reset to its default
            ' before each field.
            xCPFCNPJ = "-"
            If [xtbTomador].Columns.Contains("IM") AndAlso Not IsDBNull(xtbTomador.Rows(0)("IM")) Then
                xCPFCNPJ = xtbTomador.Rows(0)("IM").ToString
            End If
            xRunText.Add(New Chunk(xCPFCNPJ, fFontArial7))
            xCell.AddElement(xRunText)
            xTableSmall.AddCell(xCell)

            'telefone
            PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, 0, 5, 0, 2, 4, 0)
            xRunText = New Paragraph(7)
            xRunText.Add(New Chunk("Telefone", fFontArial6Bold))
            xCell.AddElement(xRunText)
            xRunText = New Paragraph(9)
            xCPFCNPJ = "-"
            If [xtbTomador].Columns.Contains("fone") AndAlso Not IsDBNull(xtbTomador.Rows(0)("fone")) Then
                ' The layout is chosen by digit count. 10 digits: "1133334444" prints as "(11)
                ' 3333-4444". 11 digits: "11987654321" prints as "(11) 9 8765-4321". 12 digits:
                ' "551133334444" prints as "+55 (11) 3333-4444". 13 digits: "5511987654321" prints
                ' as "+55 (11) 9 8765-4321". Any other length is shown as stored.
                Select Case Len(xtbTomador.Rows(0)("fone"))
                    Case 10
                        xCPFCNPJ = String.Format("({0}) {1}-{2}",
                                                 [xtbTomador].Rows(0)("fone").Substring(0, 2),
                                                 [xtbTomador].Rows(0)("fone").Substring(2, 4),
                                                 [xtbTomador].Rows(0)("fone").Substring(6))
                    Case 11 '(xx)ABCC-TTTY
                        xCPFCNPJ = String.Format("({0}) {1} {2}-{3}",
                                                 [xtbTomador].Rows(0)("fone").Substring(0, 2),
                                                 [xtbTomador].Rows(0)("fone").Substring(2, 1),
                                                 [xtbTomador].Rows(0)("fone").Substring(3, 4),
                                                 [xtbTomador].Rows(0)("fone").Substring(7))
                    Case 12
                        xCPFCNPJ = String.Format("+{0} ({1}) {2}-{3}",
                                                 [xtbTomador].Rows(0)("fone").Substring(0, 2),
                                                 [xtbTomador].Rows(0)("fone").Substring(2, 2),
                                                 [xtbTomador].Rows(0)("fone").Substring(4, 4),
                                                 [xtbTomador].Rows(0)("fone").Substring(8))
                    Case 13
                        xCPFCNPJ = String.Format("+{0} ({1}) {2} {3}-{4}",
                                                 [xtbTomador].Rows(0)("fone").Substring(0, 2),
                                                 [xtbTomador].Rows(0)("fone").Substring(2, 2),
                                                 [xtbTomador].Rows(0)("fone").Substring(4, 1),
                                                 [xtbTomador].Rows(0)("fone").Substring(5, 4),
                                                 [xtbTomador].Rows(0)("fone").Substring(9))
                    Case Else
                        xCPFCNPJ = xtbTomador.Rows(0)("fone").ToString
                End Select
            End If
            xRunText.Add(New Chunk(xCPFCNPJ, fFontArial7))
            xCell.AddElement(xRunText)
            xTableSmall.AddCell(xCell)

            ' Second row: the name takes the double-width column, followed by the municipality and
            ' code/CEP cells.
            PDFNComFuncoes.MontaTabela(xTableDadosChaveNFSe, fTotalPaginaMenosMargens, New Single() {fDuasColunas, fUmaColuna, fUmaColuna}, 0)

            '"Nome / Nome Empresarial
            PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, 0, 5, 0, 2, 4, 0)
            xRunText = New Paragraph(7)
            xRunText.Add(New Chunk("Nome / Nome Empresarial", fFontArial6Bold))
            xCell.AddElement(xRunText)
            xRunText = New Paragraph(9)
            ' The name defaults to empty text rather than "-", unlike the other fields.
            xCPFCNPJ = ""
            If [xtbTomador].Columns.Contains("xNome") AndAlso Not IsDBNull(xtbTomador.Rows(0)("xNome")) Then
                xCPFCNPJ = xtbTomador.Rows(0)("xNome").ToString
            End If
            xRunText.Add(New Chunk(xCPFCNPJ, fFontArial7))
            xCell.AddElement(xRunText)
            xTableDadosChaveNFSe.AddCell(xCell)

            '"Município / Sigla UF
            PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, 0, 5, 0, 2, 4, 0)
            xRunText = New Paragraph(7)
            xRunText.Add(New Chunk("Município / Sigla UF", fFontArial6Bold))
            xCell.AddElement(xRunText)
            xRunText = New Paragraph(9)

            xCidadeUF = ""
            xCPFCNPJ = "-"
            If Not rEndTom Is Nothing Then
                Dim xCodMun As Long
                ' Only a cMun value that parses as Long goes into the query text, so the SQL
                ' carries a number. A non-numeric or missing address leaves xCidadeUF empty, and
                ' no query runs.
                If Long.TryParse(rEndTom("cMun").ToString, xCodMun) Then
                    xCidadeUF = String.Format("Select ISNULL(Nome,'') + ' - ' + ISNULL(UF,'') AS Cidade FROM GERAL..Cidade WHERE CodigoMunicipioFOL = {0}", xCodMun)
                End If
            End If
            If xCidadeUF <> "" Then
                xRS.Open(xCidadeUF, fdbNFSeNac, True, 0, 10, 0, "")
            End If
            ' The first row's Cidade column, built as "Nome - UF", replaces the "-" default.
            If Not xRS.EOF Then
                xCPFCNPJ = CType(xRS.Fields("Cidade"), String)
            End If
            ' The recordset is closed only when State reads 1, so a recordset that was never
            ' opened is left alone.
            If xRS.State = 1 Then
                xRS.Close()
            End If

            xRunText.Add(New Chunk(xCPFCNPJ, fFontArial7))
            xCell.AddElement(xRunText)
            xTableDadosChaveNFSe.AddCell(xCell)

            'Código IBGE / CEP"
            PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, 0, 5, 0, 2, 4, 0)
            xRunText = New Paragraph(7)
            xRunText.Add(New Chunk("Código IBGE / CEP", fFontArial6Bold))
            xCell.AddElement(xRunText)
            xRunText = New Paragraph(9)
            xCPFCNPJ = "-"
            If Not rEndTom Is Nothing Then
                ' The code and CEP are printed as stored, joined by " - ", e.g. "3550308 -
                ' 01001000".
                xCPFCNPJ = String.Format("{0} - {1}", rEndTom("cMun"), rEndTom("CEP"))
            End If
            xRunText.Add(New Chunk(xCPFCNPJ, fFontArial7))
            xCell.AddElement(xRunText)
            xTableDadosChaveNFSe.AddCell(xCell)

            ' Third row: two equal double-width columns for address and e-mail.
            PDFNComFuncoes.MontaTabela(xTableDTE2, fTotalPaginaMenosMargens, New Single() {fDuasColunas, fDuasColunas}, 0)

            'Endereço
            PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, 0, 5, 0, 5, 4, 0)
            xRunText = New Paragraph(7)
            xRunText.Add(New Chunk("Endereço", fFontArial6Bold))
            xCell.AddElement(xRunText)
            xRunText = New Paragraph(9)
            xCPFCNPJ = ""
            ' Each address part is added only when its column exists and is not null, and the
            ' parts are joined with " - ". For example, "Rua A", "100" and "Centro" with no
            ' complement give "Rua A - 100 - Centro", with no empty gap.
            If Not rTomador Is Nothing Then
                Dim xEnd As New List(Of String)
                If rTomador.Table.Columns.Contains("xLgr") AndAlso Not IsDBNull(rTomador("xLgr")) Then
                    xEnd.Add(rTomador("xLgr").ToString)
                End If
                If rTomador.Table.Columns.Contains("nro") AndAlso Not IsDBNull(rTomador("nro")) Then
                    xEnd.Add(rTomador("nro").ToString)
                End If
                If rTomador.Table.Columns.Contains("xCpl") AndAlso Not IsDBNull(rTomador("xCpl")) Then
                    xEnd.Add(rTomador("xCpl").ToString)
                End If
                If rTomador.Table.Columns.Contains("xBairro") AndAlso Not IsDBNull(rTomador("xBairro")) Then
                    xEnd.Add(rTomador("xBairro").ToString)
                End If
                If xEnd.Count > 0 Then
                    xCPFCNPJ = String.Join(" - ", xEnd)
                Else
                    xCPFCNPJ = "-"
                End If
            Else
                xCPFCNPJ = "-"
            End If

            xRunText.Add(New Chunk(xCPFCNPJ, fFontArial7))
            xCell.AddElement(xRunText)
            xTableDTE2.AddCell(xCell)

            'Email
            PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, 0, 5, 0, 5, 4, 0)
            xRunText = New Paragraph(7)
            xRunText.Add(New Chunk("E-mail", fFontArial6Bold))
            xCell.AddElement(xRunText)
            xRunText = New Paragraph(9)
            xCPFCNPJ = "-"
            If Not xtbTomador Is Nothing Then
                If xtbTomador.Columns.Contains("email") AndAlso Not IsDBNull(xtbTomador.Rows(0)("email")) Then
                    xCPFCNPJ = xtbTomador.Rows(0)("email").ToString
                End If
            End If

            xRunText.Add(New Chunk(xCPFCNPJ, fFontArial7))
            xCell.AddElement(xRunText)
            xTableDTE2.AddCell(xCell)


            'Garantir que não caso não tenha a tabela de destinatario ou remetente a espessura sera igual as demais
            'pois senão a partir da segunda pagina fica "faltando" a borda abaixo das tabelas duplas
            PDFNComFuncoes.CriarCelulaLimpa(xCell, 0, 0, 0, 0, 0, 4, 0)
            ' The three inner tables stack vertically inside one cell, in the order they are
            ' added.
            xCell.AddElement(xTableSmall)
            xCell.AddElement(xTableDadosChaveNFSe)
            xCell.AddElement(xTableDTE2)
            xTable.AddCell(xCell)

            PDFNComFuncoes.CriarCelulaLimpa(xCell, 13, 0, 0, 0, 0, 4, 0)
            xCell.AddElement(xTable)
            ' xTableDTE1 is created only here, after xTable is complete, so it wraps the finished
            ' block.
            PDFNComFuncoes.MontaTabela(xTableDTE1, fTotalPaginaMenosMargens, New Single() {fTotalPaginaMenosMargens}, 0)
            xTableDTE1.AddCell(xCell)
            Exit Do
        Loop

        ' Both paths assign xTableDTE1 before Exit Do, so the value returned is never Nothing.
        Return xTableDTE1

    End Function

End Class
