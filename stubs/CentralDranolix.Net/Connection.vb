' Stand-in for the maker's CentralDranolix.Net data layer (not available): one SQLite file per
' SQL Server database of the code, attached under that name, GERAL first.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class Connection

    ' GERAL first: unqualified table names resolve to the first attached database.
    Private Shared ReadOnly fBancos As String() = {"GERAL", "CRP0001", "NFE", "DOCE", "LIV0001", "CUPOMOFFLINE", "PDV"}
    Private Const fOpcoes As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Shared ReadOnly fLote As New Regex("^\s*(BEGIN|DECLARE)\b", fOpcoes)
    Private ReadOnly fConexao As SqliteConnection
    Private ReadOnly fPasta As String

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(FuncaoGetDate))
        SqliteFunction.RegisterFunction(GetType(FuncaoNewId))
        SqliteFunction.RegisterFunction(GetType(FuncaoDateDiff))
    End Sub

    Public Sub New(Optional byPasta As String = Nothing)
        fPasta = If(String.IsNullOrEmpty(byPasta), Environment.GetEnvironmentVariable("CENTRALNFE_BANCO"), byPasta)
        If String.IsNullOrEmpty(fPasta) Then fPasta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dados")
        Directory.CreateDirectory(fPasta)
        fConexao = New SqliteConnection("Data Source=:memory:")
        fConexao.Open()
        Executar("PRAGMA busy_timeout = 10000")
        For Each xBanco In fBancos
            Anexar(xBanco)
        Next
        Executar(File.ReadAllText(ArquivoSchema()))
    End Sub

    Public ReadOnly Property Database As String
        Get
            Return "GERAL"
        End Get
    End Property

    Public Sub Execute(bySQL As String)
        If ExecutarLote(bySQL, Nothing) IsNot Nothing Then Return
        Executar(Preparar(bySQL))
    End Sub

    ' Not a procedure call: inserts the fields Added to byCampos into byTabela; SQLite generates
    ' Controle (INTEGER PRIMARY KEY), so the terminal is not needed for the key.
    Public Sub Execute(byTabela As String, byCampos As Recordset, byTerminal As Long, Optional byOpcao As String = "", Optional byRetornaControle As Boolean = False)
        Execute("INSERT INTO " & byTabela & byCampos.Insert())
    End Sub

    ' Runs a query for Recordset.Open and hands back every row.
    Friend Sub Consultar(bySQL As String, ByRef byColunas As String(), ByRef byLinhas As List(Of Object()))
        Dim xColuna As String = Nothing
        Dim xRetorno = ExecutarLote(bySQL, xColuna)
        byLinhas = New List(Of Object())
        If xRetorno IsNot Nothing Then
            byColunas = {xColuna}
            byLinhas.Add(New Object() {xRetorno})
            Return
        End If
        Using xComando As New SqliteCommand(Preparar(bySQL), fConexao), xLeitor = xComando.ExecuteReader()
            ReDim byColunas(xLeitor.FieldCount - 1)
            Dim xTipos(xLeitor.FieldCount - 1) As String
            For i = 0 To xLeitor.FieldCount - 1
                byColunas(i) = xLeitor.GetName(i)
                xTipos(i) = UCase(xLeitor.GetDataTypeName(i))
            Next
            While xLeitor.Read()
                Dim xLinha(xLeitor.FieldCount - 1) As Object
                For i = 0 To xLeitor.FieldCount - 1
                    xLinha(i) = LerValor(xLeitor, i, xTipos(i))
                Next
                byLinhas.Add(xLinha)
            End While
        End Using
    End Sub

    ' First column of the first row, or Nothing when there is no row. SQL already in SQLite form.
    Friend Function Escalar(bySQL As String) As Object
        Using xComando As New SqliteCommand(bySQL, fConexao), xLeitor = xComando.ExecuteReader()
            If Not xLeitor.Read() Then Return Nothing
            Return LerValor(xLeitor, 0, UCase(xLeitor.GetDataTypeName(0)))
        End Using
    End Function

    ' Runs SQL already in SQLite form (the library's own statements).
    Friend Sub Executar(bySQL As String)
        Using xComando As New SqliteCommand(bySQL, fConexao)
            xComando.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Preparar(bySQL As String) As String
        If fLote.IsMatch(bySQL) Then Throw New NotSupportedException("Lote T-SQL não reconhecido: " & Left(bySQL, 300))
        Dim xSQL = TradutorSQL.Traduzir(bySQL)
        ' One LIVnnnn database per bookkeeping company: attached when first named.
        For Each m As Match In Regex.Matches(xSQL, "\bLIV(\d{4})\.", RegexOptions.IgnoreCase)
            If Escalar("SELECT 1 FROM pragma_database_list WHERE name = 'LIV" & m.Groups(1).Value & "' COLLATE NOCASE") Is Nothing Then Anexar("LIV" & m.Groups(1).Value)
        Next
        Return xSQL
    End Function

    Private Sub Anexar(byBanco As String)
        Executar("ATTACH DATABASE '" & Path.Combine(fPasta, byBanco & ".db").Replace("'", "''") & "' AS " & byBanco)
        Executar("PRAGMA " & byBanco & ".journal_mode = WAL")
    End Sub

    Private Shared Function ArquivoSchema() As String
        Dim xPastas = {AppDomain.CurrentDomain.BaseDirectory, Path.GetDirectoryName(GetType(Connection).Assembly.Location)}
        For Each xPasta In xPastas
            Dim xArquivo = Path.Combine(xPasta, "Banco", "schema.sql")
            If File.Exists(xArquivo) Then Return xArquivo
        Next
        Throw New FileNotFoundException("Banco/schema.sql não encontrado em " & String.Join(" nem em ", xPastas))
    End Function

    ' Mono.Data.Sqlite types values by the declared column type (DATETIME -> DateTime, NUMERIC ->
    ' Decimal, INTEGER -> Long). The code compares flags with "= 1", so no Boolean; expressions such
    ' as MAX(DataAlt) come back as text and are turned into dates here.
    Private Shared Function LerValor(byLeitor As SqliteDataReader, byIndice As Integer, byTipo As String) As Object
        Dim xValor As Object
        Try
            xValor = byLeitor.GetValue(byIndice)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' A typed column holding a value of another kind (text in a date column): hand back what is stored.
            xValor = byLeitor.GetString(byIndice)
        End Try
        Dim xData As DateTime
        Select Case True
            Case TypeOf xValor Is Boolean : Return If(CBool(xValor), 1L, 0L)
            Case TypeOf xValor Is Byte, TypeOf xValor Is Short, TypeOf xValor Is Integer : Return CLng(xValor)
            Case TypeOf xValor Is Single : Return CDbl(xValor)
            Case TypeOf xValor Is String AndAlso (byTipo = "" OrElse byTipo.Contains("DATE")) AndAlso
                 Regex.IsMatch(CStr(xValor), "^\d{4}-\d{2}-\d{2}([T ]\d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$") AndAlso Recordset.ConverterData(xValor, xData)
                Return xData
            Case TypeOf xValor Is String AndAlso byTipo.Contains("DATE") AndAlso CStr(xValor).Trim() = "" : Return DBNull.Value
        End Select
        Return xValor
    End Function

    ' The four T-SQL batches that call stored procedures (SQLite has none) are recognised and
    ' carried out here. Returns Nothing when bySQL is not one of them; else the one-row result.
    Private Function ExecutarLote(bySQL As String, ByRef byColuna As String) As Object
        If Not fLote.IsMatch(bySQL) Then Return Nothing
        Dim m = Regex.Match(bySQL, "\bEXEC\s+CANCELARNOTA\s+'[^']*'\s*,\s*([^,]+),\s*([^,]+),\s*([^,]+),", fOpcoes)
        If m.Success Then
            byColuna = ""
            Return CancelarMovimentoNFE(Val(m.Groups(3).Value), Nothing, Val(m.Groups(1).Value))
        End If
        m = Regex.Match(bySQL, "\bEXEC\s+CancelarNFCe\s+([^,]+),\s*([^,]+),\s*([^,]+),", fOpcoes)
        If m.Success Then
            byColuna = "Retorno"
            Return CancelarMovimentoNFE(Val(m.Groups(1).Value), Val(m.Groups(3).Value), 0)
        End If
        m = Regex.Match(bySQL, "\bEXEC\s+BuscaCodigoStatusTipo\s+(\d+)", fOpcoes)
        If m.Success Then
            Dim xControle = Val(Regex.Match(bySQL, "\bWHERE\s+Controle\s*=\s*(-?[\d.]+)", fOpcoes).Groups(1).Value)
            Dim xTerminal = Val(Regex.Match(bySQL, "\bEXEC\s+GravaHistoricoPedido\s+@\w+\s*,\s*(-?\d+)", fOpcoes).Groups(1).Value)
            MudarStatusPedido(xControle, xTerminal, Val(m.Groups(1).Value), bySQL.Contains("@@ROWCOUNT"))
            byColuna = ""
            Return ""
        End If
        Return Nothing
    End Function

    ' CANCELARNOTA / CancelarNFCe. The ERP side (stock, receivables) is not modelled; the MovimentoNFE
    ' row leaves the cancellation queue as the VB fallback of NFE.CancelarNota does when there is no
    ' Movimento: status 6 -> StatusCancelar 6, 7 -> StatusCancelar 7, otherwise both 4. '' = success.
    Private Function CancelarMovimentoNFE(byControle As Double, byStatus As Object, byOperador As Double) As String
        If byStatus Is Nothing Then
            byStatus = Escalar("SELECT Status FROM GERAL.MovimentoNFE WHERE Controle = " & Recordset.Formatar(byControle, Recordset.TP.Numerico))
            If byStatus Is Nothing Then Return "MovimentoNFE " & byControle & " não encontrado."
        End If
        Dim xCampos As New Recordset
        Select Case If(IsDBNull(byStatus), 0, CLng(byStatus))
            Case 6 : xCampos.Add("StatusCancelar", 6)
            Case 7 : xCampos.Add("StatusCancelar", 7)
            Case Else
                xCampos.Add("Status", 4)
                xCampos.Add("StatusCancelar", 4)
        End Select
        xCampos.Add("DataAlt", Now)
        xCampos.Add("OperadorAlt", byOperador)
        xCampos.Add("DataTransmissao", Now)
        Executar("UPDATE GERAL.MovimentoNFE" & xCampos.Update() & "WHERE Controle = " & Recordset.Formatar(byControle, Recordset.TP.Numerico))
        Return ""
    End Function

    ' Templates C and D (SetaStatusPedidoErro / SetaStatusPedidoAnteriorAoErro). The status code of
    ' a type comes from the setting "CodigoStatusTipo<n>" (GERAL.EntradaPadrao); 0 or none = no change.
    Private Sub MudarStatusPedido(byControle As Double, byTerminal As Double, byTipo As Double, byAnterior As Boolean)
        Dim xControle = Recordset.Formatar(byControle, Recordset.TP.Numerico)
        Dim xStatusErro = Val(ValorTexto(Escalar("SELECT Valor FROM GERAL.EntradaPadrao WHERE Nome = 'CodigoStatusTipo" & byTipo & "' ORDER BY Operador LIMIT 1")))
        Dim xOperador = Escalar("SELECT OperadorAlt FROM GERAL.Movimento WHERE Controle = " & xControle)
        If xOperador Is Nothing Then xOperador = 0
        If xStatusErro <= 0 Then Return
        Dim xStatus As Object = xStatusErro
        If byAnterior Then
            ' Only while the order still has the error status; back to the latest other status.
            If Escalar("SELECT Controle FROM GERAL.Movimento WHERE Controle = " & xControle & " AND StatusPedido = " & xStatusErro) Is Nothing Then Return
            xStatus = Escalar("SELECT StatusPedido FROM GERAL.StatusPedidoHistorico WHERE ItemControle = " & xControle &
                              " AND StatusPedido <> " & xStatusErro & " ORDER BY DataAlt DESC, Controle DESC LIMIT 1")
        End If
        Dim xValor = Recordset.Formatar(xStatus, Recordset.TP.Numerico)
        Dim xOp = Recordset.Formatar(xOperador, Recordset.TP.Numerico)
        Executar("UPDATE GERAL.Movimento SET StatusPedidoData = GETDATE(), StatusPedido = " & xValor & ", StatusPedidoOperador = " & xOp &
                 ", DataAlt = GETDATE(), DataTransmissao = GETDATE(), OperadorAlt = " & xOp & " WHERE Controle = " & xControle)
        ' GravaHistoricoPedido
        Executar("INSERT INTO GERAL.StatusPedidoHistorico (ItemControle, StatusPedido, Operador, Terminal, DataAlt) VALUES (" &
                 xControle & ", " & xValor & ", " & xOp & ", " & Recordset.Formatar(byTerminal, Recordset.TP.Numerico) & ", GETDATE())")
    End Sub

    Friend Shared Function ValorTexto(byValor As Object) As String
        If byValor Is Nothing OrElse IsDBNull(byValor) Then Return ""
        Return CStr(byValor)
    End Function

    <SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Private Class FuncaoGetDate
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    <SqliteFunction(Name:="NEWID", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Private Class FuncaoNewId
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return Guid.NewGuid().ToString().ToUpperInvariant()
        End Function
    End Class

    ' T-SQL DATEDIFF counts unit boundaries crossed, not elapsed whole units.
    <SqliteFunction(Name:="DATEDIFF", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Private Class FuncaoDateDiff
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim a, b As DateTime
            If Not Recordset.ConverterData(args(1), a) OrElse Not Recordset.ConverterData(args(2), b) Then Return DBNull.Value
            Select Case LCase(CStr(args(0)))
                Case "year", "yy", "yyyy" : Return CLng(b.Year - a.Year)
                Case "month", "mm", "m" : Return CLng((b.Year - a.Year) * 12 + b.Month - a.Month)
                Case "day", "dd", "d" : Return b.Ticks \ TimeSpan.TicksPerDay - a.Ticks \ TimeSpan.TicksPerDay
                Case "hour", "hh" : Return b.Ticks \ TimeSpan.TicksPerHour - a.Ticks \ TimeSpan.TicksPerHour
                Case "minute", "mi", "n" : Return b.Ticks \ TimeSpan.TicksPerMinute - a.Ticks \ TimeSpan.TicksPerMinute
                Case "second", "ss", "s" : Return b.Ticks \ TimeSpan.TicksPerSecond - a.Ticks \ TimeSpan.TicksPerSecond
            End Select
            Throw New NotSupportedException("DATEDIFF: unidade " & CStr(args(0)))
        End Function
    End Class

End Class
