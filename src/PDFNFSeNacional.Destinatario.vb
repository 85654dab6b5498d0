' Builds the recipient block of the national NFS-e PDF as an iTextSharp table, reading the toma
' and dest tables and the IBSCBS row from the shared dataset fDS. It chooses one of two layouts: a
' single centered notice, or a three-row grid with document number, phone, name, municipality,
' IBGE code/CEP, address and e-mail. The municipality name comes from a query on fdbNFSeNac.
' Either layout ends up in a cell nested inside single-column tables that span
' fTotalPaginaMenosMargens, so the caller always gets one full-width table.
Option Compare Text

Imports CentralDranolix.Net
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class PDFNFSeNacional

	''' <summary>
	''' Dados do destinatário
	''' </summary>
	Public Function DadosDestinatario() As PdfPTable
		Dim tableRetorno As PdfPTable = Nothing
		Dim tableRet05a As PdfPTable = Nothing

		Dim tableRet06a As PdfPTable = Nothing
		Dim tableRet06b As PdfPTable = Nothing

		Dim cellRetorno As PdfPCell = Nothing
		Dim paragrafo As Paragraph = Nothing

		Dim valor As String = ""
		Dim sql As String = ""
		Dim rec As New Recordset
		Dim destNaoIdent As Boolean = False

		Dim tomadorToma As DataTable = Nothing
		Dim tomadorDest As DataTable = Nothing

		Dim rowIBSCBS As DataRow = Nothing
		Dim rowToma As DataRow = Nothing
		Dim rowDest As DataRow = Nothing

		Dim rowEndToma As DataRow = Nothing
		Dim rowEndDest As DataRow = Nothing

		' Either table may be absent from fDS, so these variables stay Nothing and every later use
		' must check them first.
		If fDS.Tables.Contains("toma") Then
			tomadorToma = fDS.Tables("toma")
		End If
		If fDS.Tables.Contains("dest") Then
			tomadorDest = fDS.Tables("dest")
		End If

		' The street address comes from rowToma/rowDest, while the municipality code and CEP come
		' from rowEndToma/rowEndDest. Any of these rows may come back Nothing, and each is checked
		' before it is read.
		rowIBSCBS = PDFNComFuncoes.PegarRowFilho("infDPS", "IBSCBS", fDS)
		rowToma = PDFNComFuncoes.PegarRowFilho("toma", "end", fDS)
		rowDest = PDFNComFuncoes.PegarRowFilho("dest", "end", fDS)

		rowEndToma = PDFNComFuncoes.PegarRowNeto("toma", "end", "endNac", fDS)
		rowEndDest = PDFNComFuncoes.PegarRowNeto("dest", "end", "endNac", fDS)

		' destNaoIdent is set only when indDest is present, not DBNull, and equal to 0. A missing
		' IBSCBS row or a DBNull value leaves it False.
		If rowIBSCBS IsNot Nothing Then
			If Not IsDBNull(rowIBSCBS("indDest")) Then
				If rowIBSCBS("indDest") = 0 Then
					destNaoIdent = True
				End If
			End If
		End If

		' The outer table has one column that takes the whole usable page width. Both layouts
		' place their content inside it.
		PDFNComFuncoes.MontaTabela(tableRetorno,
			fTotalPaginaMenosMargens,
			New Single() {fTotalPaginaMenosMargens},
			0)

		' The notice-only layout is used when there is no dest table or when indDest is 0. The
		' flag decides which of the two messages is printed.
		If tomadorDest Is Nothing OrElse destNaoIdent Then

			PDFNComFuncoes.MontaTabela(tableRet06a,
					   fTotalPaginaMenosMargens,
					   New Single() {fTotalPaginaMenosMargens},
					   0)

			' cellRetorno starts as Nothing and is used right after this call, so the helper must
			' assign a new cell through the argument. Each later call replaces the previous cell.
			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, 0, 5, 0, 2, 4, 0)

			Dim pDest As Paragraph
			If destNaoIdent Then
				pDest = New Paragraph("O DESTINATÁRIO É O PRÓPRIO TOMADOR/ADQUIRENTE DA OPERAÇÃO", fFontArial8)
			Else
				pDest = New Paragraph("DESTINATÁRIO DA OPERAÇÃO NÃO IDENTIFICADO NA NFS-e", fFontArial8)
			End If

			pDest.Alignment = Element.ALIGN_CENTER
			cellRetorno.AddElement(pDest)

			tableRet06a.AddCell(cellRetorno)

			' The notice table goes into a cell of tableRetorno, and tableRetorno then goes into
			' another fresh cell. This gives the same nesting depth as the full layout.
			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, -4, 0, 0, 0, 4, 0)
			cellRetorno.AddElement(tableRet06a)
			tableRetorno.AddCell(cellRetorno)

			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 13, 0, 0, 0, 0, 4, 0)
			cellRetorno.AddElement(tableRetorno)

			' This path returns early but wraps the cell the same way as the end of the method, so
			' callers see the same shape from both layouts.
			Dim table6123 As PdfPTable = Nothing
			PDFNComFuncoes.MontaTabela(table6123,
				fTotalPaginaMenosMargens,
				New Single() {fTotalPaginaMenosMargens},
				0)
			table6123.AddCell(cellRetorno)
			Return table6123
		Else

			' The first row has four equal columns: the title, the document number, a blank spacer
			' and the phone.
			PDFNComFuncoes.MontaTabela(tableRet06a,
				   fTotalPaginaMenosMargens,
				   New Single() {fUmaColuna, fUmaColuna, fUmaColuna, fUmaColuna},
				   0)

			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, 0, 5, 0, 2, 4, 0)
			paragrafo = New Paragraph(7)
			paragrafo.Add(New Chunk("DESTINATÁRIO DA OPERAÇÃO", fFontArial7Bold))
			cellRetorno.AddElement(paragrafo)
			' Only the title cell gets the light gray background. Later cells are new objects and
			' keep the helper's default look.
			cellRetorno.BackgroundColor = New iTextSharp.text.BaseColor(230, 230, 230)
			tableRet06a.AddCell(cellRetorno)

			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, 0, 5, 0, 2, 4, 0)

			paragrafo = New Paragraph(7)
			paragrafo.Add(New Chunk("CNPJ / CPF / NIF", fFontArial6Bold))
			cellRetorno.AddElement(paragrafo)

			' Labels use a paragraph with leading 7 and values use leading 9, which puts space
			' between a label and its value. "-" is shown when no value is found.
			paragrafo = New Paragraph(9)
			valor = "-"

			If destNaoIdent Then
				If tomadorToma IsNot Nothing Then
					' Select Case True takes the first case whose condition holds, so CNPJ wins
					' over CPF and CPF wins over NIF. Only the first row of the table is read.
					Select Case True
						Case tomadorToma.Columns.Contains("CNPJ") AndAlso Not IsDBNull(tomadorToma.Rows(0)("CNPJ"))
							valor = String.Format("{0}.{1}.{2}/{3}-{4}",
							   tomadorToma.Rows(0)("CNPJ").Substring(0, 2),
							   tomadorToma.Rows(0)("CNPJ").Substring(2, 3),
							   tomadorToma.Rows(0)("CNPJ").Substring(5, 3),
							   tomadorToma.Rows(0)("CNPJ").Substring(8, 4),
							   tomadorToma.Rows(0)("CNPJ").Substring(12, 2))

						Case tomadorToma.Columns.Contains("CPF") AndAlso Not IsDBNull(tomadorToma.Rows(0)("CPF"))
							valor = Format(CType(tomadorToma.Rows(0)("CPF"), Double), "000\.000\.000\-00")

						Case tomadorToma.Columns.Contains("NIF") AndAlso Not IsDBNull(tomadorToma.Rows(0)("NIF"))
							valor = tomadorToma.Rows(0)("NIF").ToString()

						Case Else
							' Nada a fazer
					End Select
				End If
			Else
				If tomadorDest IsNot Nothing Then
					Select Case True
						' The CNPJ is masked by fixed substring positions and needs at least 14
						' characters. For example, "12345678000195" becomes "12.345.678/0001-95".
						Case tomadorDest.Columns.Contains("CNPJ") AndAlso Not IsDBNull(tomadorDest.Rows(0)("CNPJ"))
							valor = String.Format("{0}.{1}.{2}/{3}-{4}",
											   tomadorDest.Rows(0)("CNPJ").Substring(0, 2),
											   tomadorDest.Rows(0)("CNPJ").Substring(2, 3),
											   tomadorDest.Rows(0)("CNPJ").Substring(5, 3),
											   tomadorDest.Rows(0)("CNPJ").Substring(8, 4),
											   tomadorDest.Rows(0)("CNPJ").Substring(12, 2))

						Case tomadorDest.Columns.Contains("CPF") AndAlso Not IsDBNull(tomadorDest.Rows(0)("CPF"))
							' The CPF goes through Double, which drops leading zeros, and the mask
							' then puts them back. For example, "01234567890" becomes 1234567890
							' and prints as "012.345.678-90".
							valor = Format(CType(tomadorDest.Rows(0)("CPF"), Double), "000\.000\.000\-00")

						Case tomadorDest.Columns.Contains("NIF") AndAlso Not IsDBNull(tomadorDest.Rows(0)("NIF"))
							valor = tomadorDest.Rows(0)("NIF").ToString()

						Case Else
							' Nada a fazer
					End Select
				End If
			End If

			paragrafo.Add(New Chunk(valor, fFontArial7))
			cellRetorno.AddElement(paragrafo)

			tableRet06a.AddCell(cellRetorno)

			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, 0, 5, 0, 2, 4, 0)
			paragrafo = New Paragraph(7)
			' This cell holds a single space and only fills the third column so the phone lands in
			' the fourth.
			paragrafo.Add(New Chunk(" ", fFontArial7))
			cellRetorno.AddElement(paragrafo)
			tableRet06a.AddCell(cellRetorno)

			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, 0, 5, 0, 2, 4, 0)
			paragrafo = New Paragraph(7)
			paragrafo.Add(New Chunk("Telefone", fFontArial6Bold))
			cellRetorno.AddElement(paragrafo)
			paragrafo = New Paragraph(9)
			valor = "-"

			Dim telefone As String = ""

			' The phone comes from the same table that supplied the document number, and only when
			' a non-null "fone" column exists.
			If destNaoIdent AndAlso tomadorToma IsNot Nothing AndAlso tomadorToma.Columns.Contains("fone") AndAlso Not IsDBNull(tomadorToma.Rows(0)("fone")) Then
				telefone = tomadorToma.Rows(0)("fone").ToString()
			ElseIf Not destNaoIdent AndAlso tomadorDest IsNot Nothing AndAlso tomadorDest.Columns.Contains("fone") AndAlso Not IsDBNull(tomadorDest.Rows(0)("fone")) Then
				telefone = tomadorDest.Rows(0)("fone").ToString()
			End If

			If Not String.IsNullOrEmpty(telefone) Then
				' The format depends on the digit count. For example, 11 digits "11987654321"
				' prints as "(11) 9 8765-4321", and 13 digits "5511987654321" prints as "+55 (11)
				' 9 8765-4321". Any other length is printed as is.
				Select Case Len(telefone)
					Case 10 ' Fixo (DDD com 2 dígitos)
						valor = String.Format("({0}) {1}-{2}", telefone.Substring(0, 2), telefone.Substring(2, 4), telefone.Substring(6))
					Case 11 ' Celular (DDD com 2 dígitos)
						valor = String.Format("({0}) {1} {2}-{3}", telefone.Substring(0, 2), telefone.Substring(2, 1), telefone.Substring(3, 4), telefone.Substring(7))
					Case 12 ' Fixo (com código do país)
						valor = String.Format("+{0} ({1}) {2}-{3}", telefone.Substring(0, 2), telefone.Substring(2, 2), telefone.Substring(4, 4), telefone.Substring(8))
					Case 13 ' Celular (com código do país)
						valor = String.Format("+{0} ({1}) {2} {3}-{4}", telefone.Substring(0, 2), telefone.Substring(2, 2), telefone.Substring(4, 1), telefone.Substring(5, 4), telefone.Substring(9))
					Case Else
						valor = telefone
				End Select
			End If

			paragrafo.Add(New Chunk(valor, fFontArial7))
			cellRetorno.AddElement(paragrafo)
			tableRet06a.AddCell(cellRetorno)

			' The second row has widths fDuasColunas, fUmaColuna and fUmaColuna, holding the name,
			' the municipality and the IBGE code/CEP.
			PDFNComFuncoes.MontaTabela(tableRet06b,
						fTotalPaginaMenosMargens,
						New Single() {fDuasColunas, fUmaColuna, fUmaColuna},
						0)
			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, 0, 5, 0, 2, 4, 0)
			paragrafo = New Paragraph(7)
			paragrafo.Add(New Chunk("Nome / Nome Empresarial", fFontArial6Bold))
			cellRetorno.AddElement(paragrafo)
			paragrafo = New Paragraph(9)
			valor = "-"
			If destNaoIdent Then
				If tomadorToma.Columns.Contains("xNome") AndAlso Not IsDBNull(tomadorToma.Rows(0)("xNome")) Then
					valor = tomadorToma.Rows(0)("xNome").ToString()
				End If
			Else
				If tomadorDest.Columns.Contains("xNome") AndAlso Not IsDBNull(tomadorDest.Rows(0)("xNome")) Then
					valor = tomadorDest.Rows(0)("xNome").ToString()
				End If
			End If
			paragrafo.Add(New Chunk(valor, fFontArial7))
			cellRetorno.AddElement(paragrafo)
			tableRet06b.AddCell(cellRetorno)

			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, 0, 5, 0, 2, 4, 0)
			paragrafo = New Paragraph(7)
			paragrafo.Add(New Chunk("Município / Sigla UF", fFontArial6Bold))
			cellRetorno.AddElement(paragrafo)
			paragrafo = New Paragraph(9)
			sql = ""
			valor = "-"
			Dim codigoMunicipio As Long = 0
			If destNaoIdent Then
				' cMun is parsed to Long before it goes into the SQL text, so only a number
				' reaches the query. A value that does not parse leaves sql empty, and the cell
				' then shows "-".
				If rowEndToma IsNot Nothing AndAlso Long.TryParse(rowEndToma("cMun").ToString(), codigoMunicipio) Then
					sql = String.Format("Select ISNULL(Nome,'') + ' - ' + ISNULL(UF,'') AS Cidade FROM GERAL..Cidade WHERE CodigoMunicipioFOL = {0}", codigoMunicipio)
				End If
			Else
				If rowEndDest IsNot Nothing AndAlso Long.TryParse(rowEndDest("cMun").ToString(), codigoMunicipio) Then
					sql = String.Format("Select ISNULL(Nome,'') + ' - ' + ISNULL(UF,'') AS Cidade FROM GERAL..Cidade WHERE CodigoMunicipioFOL = {0}", codigoMunicipio)
				End If
			End If
			' The query returns "Nome - UF" as Cidade, and ISNULL turns missing parts into empty
			' text. The recordset is closed only when its State shows it open.
			If sql <> "" Then rec.Open(sql, fdbNFSeNac, True, 0, 10, 0, "")
			If Not rec.EOF Then
				valor = rec.Fields("Cidade")
			End If
			If rec.State = 1 Then rec.Close()

			paragrafo.Add(New Chunk(valor, fFontArial7))
			cellRetorno.AddElement(paragrafo)
			tableRet06b.AddCell(cellRetorno)

			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, 0, 5, 0, 2, 4, 0)
			paragrafo = New Paragraph(7)
			paragrafo.Add(New Chunk("Código IBGE / CEP", fFontArial6Bold))
			cellRetorno.AddElement(paragrafo)
			paragrafo = New Paragraph(9)
			valor = "-"
			If destNaoIdent Then
				If rowEndToma IsNot Nothing Then
					' cMun and CEP are printed raw with a dash between them, for example "1234567
					' - 12345678". No mask is applied.
					valor = String.Format("{0} - {1}", rowEndToma("cMun"), rowEndToma("CEP"))
				End If
			Else
				If rowEndDest IsNot Nothing Then
					valor = String.Format("{0} - {1}", rowEndDest("cMun"), rowEndDest("CEP"))
				End If
			End If
			paragrafo.Add(New Chunk(valor, fFontArial7))
			cellRetorno.AddElement(paragrafo)
			tableRet06b.AddCell(cellRetorno)

			' The third row has two equal columns for the address and the e-mail.
			PDFNComFuncoes.MontaTabela(tableRet05a,
			   fTotalPaginaMenosMargens,
			   New Single() {fDuasColunas, fDuasColunas},
			   0)
			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, 0, 5, 0, 5, 4, 0)
			paragrafo = New Paragraph(7)
			paragrafo.Add(New Chunk("Endereço", fFontArial6Bold))
			cellRetorno.AddElement(paragrafo)
			paragrafo = New Paragraph(9)

			' The address is read from the row returned for "end", not from the endNac row that
			' supplied cMun and CEP.
			Dim rowEndereco As DataRow = If(destNaoIdent, rowToma, rowDest)
			Dim valorEndereco As String = ""

			If rowEndereco IsNot Nothing Then
				Dim camposEndereco As New List(Of String)

				' Only columns that exist and are not null are collected, in the order street,
				' number, complement, district.
				If rowEndereco.Table.Columns.Contains("xLgr") AndAlso Not IsDBNull(rowEndereco("xLgr")) Then
					camposEndereco.Add(rowEndereco("xLgr").ToString()) ' Logradouro
				End If
				If rowEndereco.Table.Columns.Contains("nro") AndAlso Not IsDBNull(rowEndereco("nro")) Then
					camposEndereco.Add(rowEndereco("nro").ToString()) ' Número
				End If
				If rowEndereco.Table.Columns.Contains("xCpl") AndAlso Not IsDBNull(rowEndereco("xCpl")) Then
					camposEndereco.Add(rowEndereco("xCpl").ToString()) ' Complemento
				End If
				If rowEndereco.Table.Columns.Contains("xBairro") AndAlso Not IsDBNull(rowEndereco("xBairro")) Then
					camposEndereco.Add(rowEndereco("xBairro").ToString()) ' Bairro
				End If

				' The collected parts are joined with " - ", for example "Rua A - 10 - Centro"
				' when the complement is missing. If nothing was collected, "-" is shown.
				If camposEndereco.Count > 0 Then
					valorEndereco = String.Join(" - ", camposEndereco)
				Else
					valorEndereco = "-"
				End If
			Else
				valorEndereco = "-"
			End If

			paragrafo.Add(New Chunk(valorEndereco, fFontArial7))
			cellRetorno.AddElement(paragrafo)
			tableRet05a.AddCell(cellRetorno)

			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, 0, 5, 0, 5, 4, 0)
			paragrafo = New Paragraph(7)
			paragrafo.Add(New Chunk("E-mail", fFontArial6Bold))
			cellRetorno.AddElement(paragrafo)
			paragrafo = New Paragraph(9)
			valor = "-"
			' The e-mail follows the same source choice and null checks as the phone.
			If destNaoIdent AndAlso tomadorToma IsNot Nothing _
			   AndAlso tomadorToma.Columns.Contains("email") AndAlso Not IsDBNull(tomadorToma.Rows(0)("email")) Then
				valor = tomadorToma.Rows(0)("email").ToString()
			ElseIf Not destNaoIdent AndAlso tomadorDest IsNot Nothing _
				 AndAlso tomadorDest.Columns.Contains("email") AndAlso Not IsDBNull(tomadorDest.Rows(0)("email")) Then
				valor = tomadorDest.Rows(0)("email").ToString()
			End If

			paragrafo.Add(New Chunk(valor, fFontArial7))
			cellRetorno.AddElement(paragrafo)
			tableRet05a.AddCell(cellRetorno)

			' The three row tables are stacked in this order inside one cell, so their columns do
			' not have to line up with each other.
			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 0, 0, 0, 0, 0, 4, 0)
			cellRetorno.AddElement(tableRet06a)
			cellRetorno.AddElement(tableRet06b)
			cellRetorno.AddElement(tableRet05a)
			tableRetorno.AddCell(cellRetorno)

			PDFNComFuncoes.CriarCelulaLimpa(cellRetorno, 13, 0, 0, 0, 0, 4, 0)
			cellRetorno.AddElement(tableRetorno)
		End If

		' Both layouts finish with cellRetorno wrapped in a single-column, full-width table, which
		' is what the method returns.
		Dim tS2345 As PdfPTable = Nothing
		PDFNComFuncoes.MontaTabela(tS2345,
				   fTotalPaginaMenosMargens,
				   New Single() {fTotalPaginaMenosMargens},
				   0)
		tS2345.AddCell(cellRetorno)
		Return tS2345
	End Function

End Class
