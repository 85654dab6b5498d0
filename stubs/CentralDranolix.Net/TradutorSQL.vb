' Stand-in for the maker's CentralDranolix.Net data layer (not available): rewrites the T-SQL text the
' code builds into SQLite 3.40 before it runs. String literals are set aside first, so no rule ever
' touches a value (XML, messages) that happens to look like SQL.
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module TradutorSQL

    Private Const fOpcoes As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Private ReadOnly fUpdateFrom As New Regex("^\s*UPDATE\s+(?<x>[\w.]+)\s+SET\s+(?<s>.+?)\s+FROM\s+(?<t1>[\w.]+)" &
        "(?:\s+(?:AS\s+)?(?!(?:INNER|LEFT|RIGHT|FULL|JOIN|CROSS|WHERE)\b)(?<a1>\w+))?\s+" &
        "(?<j>(?:INNER\s+)?JOIN|FULL\s+(?:OUTER\s+)?JOIN)\s+(?<t2>[\w.]+)(?:\s+(?:AS\s+)?(?!ON\b)(?<a2>\w+))?\s+" &
        "ON\s+(?<c>.+?)(?:\s+WHERE\s+(?<w>.+?))?\s*;?\s*$", fOpcoes)

    Friend Function Traduzir(bySQL As String) As String
        Dim xLiterais As New List(Of String)
        Dim xTexto = Mascarar(bySQL, xLiterais)
        ' R1: X..T, X.DBO.T, [dbo].T -> X.T (each database is ATTACHed under its own name)
        xTexto = Regex.Replace(xTexto, "\[dbo\]\.", "", fOpcoes)
        xTexto = Regex.Replace(xTexto, "\b(\w+)\s*\.\s*dbo\s*\.", "$1.", fOpcoes)
        xTexto = Regex.Replace(xTexto, "\b(\w+)\.\.", "$1.", fOpcoes)
        xTexto = Regex.Replace(xTexto, "(?<![\w.])dbo\.(?=\w)", "", fOpcoes)
        ' An unqualified new table would land in the empty main database, ahead of GERAL.
        xTexto = Regex.Replace(xTexto, "^(\s*CREATE\s+TABLE\s+(?:IF\s+NOT\s+EXISTS\s+)?)(?![\w\[\]]+\s*\.)", "$1GERAL.", fOpcoes)
        xTexto = TrocarApply(xTexto)
        xTexto = TrocarUpdateFrom(xTexto)
        xTexto = TrocarTop(xTexto)
        xTexto = Regex.Replace(xTexto, "\bISNULL\s*\(", "IFNULL(", fOpcoes)
        xTexto = TrocarFuncoes(xTexto)
        ' R5: string + only where one side is a literal (the two shapes the code uses)
        xTexto = Regex.Replace(xTexto, "(?<='\d+'\s*)\+|(?<=,\s*'\d+'\s*\)\s*)\+|\+(?=\s*'\d+')", "||")
        ' R7: DATEDIFF(MINUTE, a, b) -> DATEDIFF('minute', a, b), a registered function
        xTexto = Regex.Replace(xTexto, "\bDATEDIFF\s*\(\s*(\w+)\s*,",
                               Function(m) "DATEDIFF(" & NovoLiteral(xLiterais, "'" & m.Groups(1).Value.ToLowerInvariant() & "'") & ",", fOpcoes)
        Return Regex.Replace(xTexto, "'(\d+)'", Function(m) xLiterais(CInt(m.Groups(1).Value)))
    End Function

    ' Replaces each '...' by '<n>' and drops -- and /* */ comments (an apostrophe in a comment
    ' would otherwise open a literal).
    Private Function Mascarar(bySQL As String, byLiterais As List(Of String)) As String
        Dim xSaida As New StringBuilder(bySQL.Length)
        Dim i = 0
        Dim n = bySQL.Length
        While i < n
            Dim c = bySQL(i)
            If c = "'"c Then
                Dim j = i + 1
                While j < n
                    If bySQL(j) = "'"c Then
                        If j + 1 < n AndAlso bySQL(j + 1) = "'"c Then j += 2 : Continue While
                        Exit While
                    End If
                    j += 1
                End While
                If j >= n Then j = n - 1
                Dim xLiteral = bySQL.Substring(i, j - i + 1)
                ' R12: '2026/01/01' -> '2026-01-01' (text comparison with stored dates)
                If Regex.IsMatch(xLiteral, "^'\d{4}/\d{2}/\d{2}( |')") Then xLiteral = "'" & xLiteral.Substring(1, 10).Replace("/", "-") & xLiteral.Substring(11)
                xSaida.Append(NovoLiteral(byLiterais, xLiteral))
                i = j + 1
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso bySQL(i + 1) = "-"c Then
                While i < n AndAlso bySQL(i) <> ControlChars.Lf : i += 1 : End While
                xSaida.Append(" ")
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso bySQL(i + 1) = "*"c Then
                Dim xFim = bySQL.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(xFim < 0, n, xFim + 2)
                xSaida.Append(" ")
            Else
                xSaida.Append(c)
                i += 1
            End If
        End While
        Return xSaida.ToString()
    End Function

    Private Function NovoLiteral(byLiterais As List(Of String), byLiteral As String) As String
        byLiterais.Add(byLiteral)
        Return "'" & (byLiterais.Count - 1) & "'"
    End Function

    ' Index of the ")" that closes the "(" at byAbre.
    Private Function Fechamento(byTexto As String, byAbre As Integer) As Integer
        Dim xNivel = 0
        For i = byAbre To byTexto.Length - 1
            If byTexto(i) = "("c Then xNivel += 1
            If byTexto(i) = ")"c Then
                xNivel -= 1
                If xNivel = 0 Then Return i
            End If
        Next
        Throw New InvalidOperationException("Parêntese sem fechamento no SQL: " & byTexto)
    End Function

    ' First match of byPadrao from byInicio that is not inside parentheses.
    Private Function Topo(byTexto As String, byPadrao As String, byInicio As Integer) As Match
        For Each m As Match In New Regex(byPadrao, fOpcoes).Matches(byTexto, Math.Max(byInicio, 0))
            If Nivel(byTexto, m.Index) = 0 Then Return m
        Next
        Return Match.Empty
    End Function

    Private Function Nivel(byTexto As String, byPosicao As Integer) As Integer
        Dim xNivel = 0
        For i = 0 To byPosicao - 1
            If byTexto(i) = "("c Then xNivel += 1
            If byTexto(i) = ")"c Then xNivel -= 1
        Next
        Return xNivel
    End Function

    ' Splits on a separator that is not inside parentheses.
    Private Function Dividir(byTexto As String, bySeparador As String) As List(Of String)
        Dim xPartes As New List(Of String)
        Dim xInicio = 0
        For Each m As Match In New Regex(bySeparador, fOpcoes).Matches(byTexto)
            If m.Index >= xInicio AndAlso Nivel(byTexto, m.Index) = 0 Then
                xPartes.Add(byTexto.Substring(xInicio, m.Index - xInicio).Trim())
                xInicio = m.Index + m.Length
            End If
        Next
        xPartes.Add(byTexto.Substring(xInicio).Trim())
        Return xPartes
    End Function

    Private Function UltimaParte(byNome As String) As String
        Return byNome.Substring(byNome.LastIndexOf("."c) + 1)
    End Function

    ' R9/R10. SQLite accepts the T-SQL "UPDATE a SET ... FROM T AS a JOIN ..." but joins T again and
    ' updates every row, so the target is moved into the UPDATE and the join into WHERE.
    Private Function TrocarUpdateFrom(byTexto As String) As String
        Dim m = fUpdateFrom.Match(byTexto)
        If m.Success AndAlso Nivel(byTexto, m.Groups("t1").Index) = 0 Then
            Dim xAlvo = m.Groups("x").Value
            Dim xT1 = m.Groups("t1").Value
            Dim xNome = If(m.Groups("a1").Success, m.Groups("a1").Value, UltimaParte(xT1))
            If String.Equals(xAlvo, xNome, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(xAlvo, xT1, StringComparison.OrdinalIgnoreCase) _
               OrElse String.Equals(xAlvo, UltimaParte(xT1), StringComparison.OrdinalIgnoreCase) Then
                Dim xT2 = m.Groups("t2").Value & If(m.Groups("a2").Success, " AS " & m.Groups("a2").Value, "")
                Dim xNome2 = If(m.Groups("a2").Success, m.Groups("a2").Value, UltimaParte(m.Groups("t2").Value))
                Dim xWhere = If(m.Groups("w").Success, Dividir(m.Groups("w").Value, "\bAND\b"), New List(Of String))
                Dim xInicio = "UPDATE " & xT1 & " AS " & xNome & " SET " & m.Groups("s").Value
                If m.Groups("j").Value.StartsWith("FULL", StringComparison.OrdinalIgnoreCase) Then
                    ' Anti-join: "u.k IS NULL" keeps the target rows that have no match in u.
                    Dim xNulo = xWhere.FindIndex(Function(p) Regex.IsMatch(p, "^\(?\s*" & Regex.Escape(xNome2) & "\.\w+\s+IS\s+NULL\s*\)?$", fOpcoes))
                    If xNulo >= 0 Then
                        xWhere.RemoveAt(xNulo)
                        xWhere.Add("NOT EXISTS (SELECT 1 FROM " & xT2 & " WHERE " & m.Groups("c").Value & ")")
                        Return xInicio & " WHERE " & String.Join(" AND ", xWhere.Select(Function(p) "(" & p & ")"))
                    End If
                Else
                    xWhere.Insert(0, m.Groups("c").Value)
                    Return xInicio & " FROM " & xT2 & " WHERE " & String.Join(" AND ", xWhere.Select(Function(p) "(" & p & ")"))
                End If
            End If
        End If
        ' Any other UPDATE whose FROM names the target again would silently change every row.
        Dim u = Regex.Match(byTexto, "^\s*UPDATE\s+([\w.]+)(?:\s+AS\s+(\w+))?\s+SET\b", fOpcoes)
        If u.Success Then
            Dim xFrom = Topo(byTexto, "\bFROM\b", u.Length)
            If xFrom.Success Then
                Dim xWhere = Topo(byTexto, "\bWHERE\b", xFrom.Index)
                Dim xLista = byTexto.Substring(xFrom.Index, If(xWhere.Success, xWhere.Index, byTexto.Length) - xFrom.Index)
                If Regex.IsMatch(xLista, "(?<![\w.])" & Regex.Escape(UltimaParte(u.Groups(1).Value)) & "\b", fOpcoes) Then
                    Throw New NotSupportedException("UPDATE ... FROM em forma não reconhecida (atualizaria todas as linhas): " & byTexto)
                End If
            End If
        End If
        Return byTexto
    End Function

    ' R2: SELECT TOP n ... -> SELECT ... LIMIT n, at the end of that SELECT; a UNION member is
    ' wrapped, since SQLite allows LIMIT only on the whole compound.
    Private Function TrocarTop(byTexto As String) As String
        Dim xRegex As New Regex("\bSELECT\s+(?:DISTINCT\s+)?(TOP\s*\(?\s*(\d+)\s*\)?\s+)", fOpcoes)
        Do
            Dim m = xRegex.Match(byTexto)
            If Not m.Success Then Return byTexto
            Dim xN = m.Groups(2).Value
            Dim xTexto = byTexto.Remove(m.Groups(1).Index, m.Groups(1).Length)
            Dim xFim = xTexto.Length
            Dim xNivel = 0
            Dim xUniao = Regex.IsMatch(xTexto.Substring(0, m.Index), "\bUNION(\s+ALL)?\s*$", fOpcoes)
            For i = m.Index To xTexto.Length - 1
                Dim c = xTexto(i)
                If c = "("c Then xNivel += 1
                If c = ")"c Then
                    If xNivel = 0 Then xFim = i : Exit For
                    xNivel -= 1
                End If
                If xNivel = 0 AndAlso c = ";"c Then xFim = i : Exit For
                If xNivel = 0 AndAlso Regex.IsMatch(xTexto.Substring(i, Math.Min(6, xTexto.Length - i)), "^UNION\b", RegexOptions.IgnoreCase) _
                   AndAlso (i = 0 OrElse Not (Char.IsLetterOrDigit(xTexto(i - 1)) OrElse xTexto(i - 1) = "_"c)) Then
                    xFim = i : xUniao = True : Exit For
                End If
            Next
            Dim xAntes = xTexto.Substring(0, m.Index)
            Dim xSelect = xTexto.Substring(m.Index, xFim - m.Index).TrimEnd()
            If xUniao Then
                byTexto = xAntes & "SELECT * FROM (" & xSelect & " LIMIT " & xN & ") " & xTexto.Substring(xFim)
            Else
                byTexto = xAntes & xSelect & " LIMIT " & xN & " " & xTexto.Substring(xFim)
            End If
        Loop
    End Function

    ' R4 LEFT/RIGHT -> substr, R6 CONVERT(VARCHAR, x) -> CAST(x AS TEXT).
    Private Function TrocarFuncoes(byTexto As String) As String
        Dim xRegex As New Regex("\b(LEFT|RIGHT|CONVERT)\s*\(", fOpcoes)
        Dim xInicio = 0
        Do
            Dim m = xRegex.Match(byTexto, xInicio)
            If Not m.Success Then Return byTexto
            Dim xAbre = m.Index + m.Length - 1
            Dim xFecha = Fechamento(byTexto, xAbre)
            Dim xArgs = Dividir(byTexto.Substring(xAbre + 1, xFecha - xAbre - 1), ",")
            Dim xNovo As String = Nothing
            If xArgs.Count = 2 Then
                Select Case m.Groups(1).Value.ToUpperInvariant()
                    Case "LEFT" : xNovo = "substr(" & xArgs(0) & ", 1, " & xArgs(1) & ")"
                    Case "RIGHT" : xNovo = "substr(" & xArgs(0) & ", -(" & xArgs(1) & "))"
                    Case Else
                        Dim xTipo = If(Regex.IsMatch(xArgs(0), "CHAR|TEXT", fOpcoes), "TEXT", If(Regex.IsMatch(xArgs(0), "INT", fOpcoes), "INTEGER", "NUMERIC"))
                        xNovo = "CAST(" & xArgs(1) & " AS " & xTipo & ")"
                End Select
            End If
            If xNovo IsNot Nothing Then byTexto = byTexto.Substring(0, m.Index) & xNovo & byTexto.Substring(xFecha + 1)
            xInicio = m.Index + 1
        Loop
    End Function

    ' R11: OUTER APPLY (SELECT [TOP n] cols FROM src WHERE k = Outer.c [AND p] [GROUP BY g]) A ->
    ' LEFT JOIN (SELECT k AS _k, cols FROM src [WHERE p] [GROUP BY k, g]) AS A ON A._k = Outer.c
    Private Function TrocarApply(byTexto As String) As String
        Dim xRegex As New Regex("\bOUTER\s+APPLY\s*\(", fOpcoes)
        Do
            Dim m = xRegex.Match(byTexto)
            If Not m.Success Then Return byTexto
            Dim xAbre = m.Index + m.Length - 1
            Dim xFecha = Fechamento(byTexto, xAbre)
            Dim xAlias = Regex.Match(byTexto.Substring(xFecha + 1), "^\s*(?:AS\s+)?(\w+)", fOpcoes)
            Dim xNovo = ApplyParaJoin(byTexto.Substring(xAbre + 1, xFecha - xAbre - 1), xAlias.Groups(1).Value)
            byTexto = byTexto.Substring(0, m.Index) & xNovo & byTexto.Substring(xFecha + 1 + xAlias.Length)
        Loop
    End Function

    Private Function ApplyParaJoin(byInterno As String, byAlias As String) As String
        Dim xSelect = Regex.Match(byInterno, "^\s*SELECT\s+(?:TOP\s*\(?\s*(\d+)\s*\)?\s+)?", fOpcoes)
        Dim xFrom = Topo(byInterno, "\bFROM\b", xSelect.Length)
        If Not xSelect.Success OrElse Not xFrom.Success Then Throw New NotSupportedException("OUTER APPLY não reconhecido: " & byInterno)
        Dim xWhere = Topo(byInterno, "\bWHERE\b", xFrom.Index)
        Dim xGroup = Topo(byInterno, "\bGROUP\s+BY\b", xFrom.Index)
        Dim xOrder = Topo(byInterno, "\bORDER\s+BY\b", xFrom.Index)
        Dim xFinais = New Integer() {If(xWhere.Success, xWhere.Index, -1), If(xGroup.Success, xGroup.Index, -1), If(xOrder.Success, xOrder.Index, -1), byInterno.Length}
        Dim Trecho = Function(k As Match) As String
                         If Not k.Success Then Return ""
                         Dim xFim = xFinais.Where(Function(f) f > k.Index).Min()
                         Return byInterno.Substring(k.Index + k.Length, xFim - k.Index - k.Length).Trim()
                     End Function
        Dim xColunas = byInterno.Substring(xSelect.Length, xFrom.Index - xSelect.Length).Trim()
        Dim xOrigem = Trecho(xFrom)
        ' Names defined inside the sub-query: a qualifier that is not one of them is the outer row.
        Dim xDefinidos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each t As Match In Regex.Matches(xOrigem, "(?:^|\bJOIN\b)\s*([\w.]+)(?:\s+(?:AS\s+)?(?!(?:ON|INNER|LEFT|RIGHT|FULL|CROSS|JOIN|OUTER|WHERE)\b)(\w+))?", fOpcoes)
            xDefinidos.Add(If(t.Groups(2).Success, t.Groups(2).Value, UltimaParte(t.Groups(1).Value)))
        Next
        Dim xCondicoes = If(xWhere.Success, Dividir(Trecho(xWhere), "\bAND\b"), New List(Of String))
        Dim xChave As String = Nothing, xExterno As String = Nothing
        For Each xCondicao In xCondicoes
            Dim e = Regex.Match(xCondicao, "^([\w.]+)\s*=\s*([\w.]+)$")
            If Not e.Success Then Continue For
            For Each xLado In {1, 2}
                Dim xValor = e.Groups(xLado).Value
                If xValor.Contains(".") AndAlso Not xDefinidos.Contains(UltimaParte(xValor.Substring(0, xValor.LastIndexOf("."c)))) Then
                    xExterno = xValor : xChave = e.Groups(3 - xLado).Value
                End If
            Next
            If xExterno IsNot Nothing Then xCondicoes.Remove(xCondicao) : Exit For
        Next
        If xExterno Is Nothing Then Throw New NotSupportedException("OUTER APPLY sem correlação simples: " & byInterno)
        Dim xTop = xSelect.Groups(1).Value
        Dim xSQL = "SELECT " & xChave & " AS _k, "
        If xTop <> "" Then xSQL &= "ROW_NUMBER() OVER (PARTITION BY " & xChave & If(xOrder.Success, " ORDER BY " & Trecho(xOrder), "") & ") AS _rn, "
        xSQL &= xColunas & " FROM " & xOrigem
        If xCondicoes.Count > 0 Then xSQL &= " WHERE " & String.Join(" AND ", xCondicoes)
        If xGroup.Success Then xSQL &= " GROUP BY " & xChave & ", " & Trecho(xGroup)
        Return "LEFT JOIN (" & xSQL & ") AS " & byAlias & " ON " & byAlias & "._k = " & xExterno & If(xTop <> "", " AND " & byAlias & "._rn <= " & xTop, "") & " "
    End Function

End Module
