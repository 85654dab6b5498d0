' Stand-in for the maker's CentralDranolix.Net host context (not available): paths, terminal,
' settings table, audit stamps and the small helpers the library calls.
Public Class Commander

    Public Property Caminho As String
    Public Property IDTerminal As Long

    ' The host's settings come from the environment (see the README of the example host).
    Public Sub New()
        Caminho = Environment.GetEnvironmentVariable("CENTRALNFE_CAMINHO")
        If String.IsNullOrEmpty(Caminho) Then Caminho = AppDomain.CurrentDomain.BaseDirectory
        ' The code appends "\log\..." itself.
        Caminho = Caminho.TrimEnd("\"c, "/"c)
        IDTerminal = CLng(Val(Environment.GetEnvironmentVariable("CENTRALNFE_TERMINAL")))
    End Sub

    Public Function CarregarConexao(byNome As String) As Connection
        Return New Connection()
    End Function

    ' Audit columns every written table has (DataAlt, OperadorAlt, DataTransmissao).
    Public Sub AtribuirDataOperador(byRecordset As Recordset)
        byRecordset.Add("DataAlt", Now, Recordset.TP.DataHora)
        byRecordset.Add("OperadorAlt", 0, Recordset.TP.Inteiro)
        byRecordset.Add("DataTransmissao", Now, Recordset.TP.DataHora)
    End Sub

    ' Key/value settings in GERAL.EntradaPadrao; keys are case-insensitive (COLLATE NOCASE), "" when missing.
    Public Function BuscaEntradaPadrao(byEntrada As String, byConnection As Connection) As String
        ' A missing key gives Nothing, so the callers' ValNull(..., 0) reads 0 and "<> """ stays False.
        Dim xValor = byConnection.Escalar("SELECT Valor FROM GERAL.EntradaPadrao WHERE Nome = " &
                                          Recordset.Formatar(byEntrada, Recordset.TP.Texto) & " ORDER BY Operador LIMIT 1")
        If xValor Is Nothing OrElse IsDBNull(xValor) Then Return Nothing
        Return CStr(xValor)
    End Function

    ' The value is kept verbatim: a date-like text (ClassTribDownloadJSON's yyyy-MM-dd) is compared as written.
    Public Sub GravaEntradaPadrao(byEntrada As String, byValor As String, byConnection As Connection, Optional byOperador As Integer = 0)
        byConnection.Executar("INSERT INTO GERAL.EntradaPadrao (Nome, Operador, Valor, DataAlt) VALUES (" &
                              Recordset.Formatar(byEntrada, Recordset.TP.Texto) & ", " & byOperador & ", " &
                              "'" & If(byValor, "").Replace("'", "''") & "', GETDATE())" &
                              " ON CONFLICT (Nome, Operador) DO UPDATE SET Valor = excluded.Valor, DataAlt = excluded.DataAlt")
    End Sub

    ' One file per day under Caminho\log.
    Public Sub GravarLog(byTexto As String, Optional byDebug As Boolean = False, Optional byArquivo As String = "", Optional byComplemento As String = "")
        Dim xPasta = Path.Combine(Caminho, "log")
        Directory.CreateDirectory(xPasta)
        Dim xArquivo = Path.Combine(xPasta, If(String.IsNullOrEmpty(byArquivo), "Dranolix", byArquivo) & " " & Format(Today, "yyyy-MM-dd") & ".txt")
        File.AppendAllText(xArquivo, "(" & Format(Now, "HH:mm:ss") & ") " & byTexto & If(String.IsNullOrEmpty(byComplemento), "", " " & byComplemento) & Environment.NewLine)
    End Sub

    ' Same contract as the project's own DranolixHelpers.ValNull.
    Public Function ValNull(byValor As Object, Optional byRetorna As String = "**") As Object
        If byRetorna = "**" Then
            If IsDBNull(byValor) Or Not IsNumeric(byValor) Then
                ValNull = 0
            Else
                ValNull = byValor
            End If
        Else
            If IsDBNull(byValor) Then
                ValNull = byRetorna
            Else
                ValNull = byValor
            End If
        End If
    End Function

    Public Function SoNumeros(byValor As Object, Optional byValorDefault As String = "") As String
        Dim xTexto = If(byValor Is Nothing OrElse IsDBNull(byValor), "", CStr(byValor))
        Dim xRetorno = New String(xTexto.Where(Function(c) c >= "0"c AndAlso c <= "9"c).ToArray())
        Return If(xRetorno = "", byValorDefault, xRetorno)
    End Function

    ' Removes the mask: 4 of its 5 callers need the bare document (the NFS-e access key pads it to
    ' 14, the registry query puts it in <CNPJ>, two repository paths that elsewhere use the same
    ' Regex). Letters stay for the alphanumeric CNPJ.
    Public Function TrataMascaraDocumento(byDocumento As String) As String
        Return Text.RegularExpressions.Regex.Replace(If(byDocumento, ""), "[^a-zA-Z0-9]", "")
    End Function

    ' Fixed width: cut to byTamanho, "N" right-aligned, anything else left-aligned.
    Public Function CFixo(byValor As Object, byTamanho As Integer, byTipo As String) As String
        Dim xTamanho = Math.Max(byTamanho, 0)
        Dim xValor = If(byValor Is Nothing OrElse IsDBNull(byValor), "", CStr(byValor))
        If xValor.Length > xTamanho Then xValor = xValor.Substring(0, xTamanho)
        Return If(UCase(byTipo) = "N", xValor.PadLeft(xTamanho), xValor.PadRight(xTamanho))
    End Function

    ' Registers the PDF in DOCE..PDF with its bytes.
    Public Sub SalvaDOCEPDF(byControle As Object, byTipoDocumento As String, byArquivo As String, byConnection As Connection, byCommander As Commander)
        Dim xArquivo = byArquivo
        ' The code builds paths with "\"; without MONO_IOMAP they are read as "/".
        If Not File.Exists(xArquivo) AndAlso File.Exists(xArquivo.Replace("\", "/")) Then xArquivo = xArquivo.Replace("\", "/")
        Dim xCampos As New Recordset
        xCampos.Add("ControleOrigem", byControle, Recordset.TP.Numero)
        xCampos.Add("Tipo", byTipoDocumento, Recordset.TP.Texto)
        xCampos.Add("NomeArquivo", byArquivo, Recordset.TP.Texto)
        xCampos.Add("Conteudo", If(File.Exists(xArquivo), File.ReadAllBytes(xArquivo), Nothing))
        xCampos.Add("DataAlt", Now, Recordset.TP.DataHora)
        xCampos.Add("OperadorAlt", 0, Recordset.TP.Inteiro)
        byConnection.Execute("DOCE.PDF", xCampos, IDTerminal)
    End Sub

    Public Sub Exclusao(byTabela As String, byWhere As String, byConnection As Connection, byBase As String)
        byConnection.Execute("DELETE FROM " & If(String.IsNullOrEmpty(byBase), "", byBase & ".") & byTabela & " " & byWhere)
    End Sub

End Class
