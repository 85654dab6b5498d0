' Stand-in for the maker's CentralDranolix.Net data layer (not available): a buffered cursor over
' SQLite plus the field list that Update/Insert render into SQL text.
Public Class Recordset

    ' Every spelling the callers use. 0/1 = number, 2 = text, 3 = date, -1 = reset the field list.
    Public Enum TP
        Numerico = 0
        Numero = 0
        [Número] = 0
        Number = 0
        Num = 0
        tpNumber = 0
        tpNumeric = 0
        tpNumero = 0
        F = 0
        tpCurrency = 0
        Normal = 0
        TP = 0
        Lookup = 0
        Inteiro = 1
        Int = 1
        tpInteger = 1
        IntegerSigned = 1
        [Long] = 1
        D = 1
        Logico = 1
        Texto = 2
        Text = 2
        [String] = 2
        STR = 2
        S = 2
        tpString = 2
        tpText = 2
        tpCaracter = 2
        tCaracter = 2
        Memo = 2
        Memorando = 2
        Longvarchar = 2
        cmpto = 2
        Data = 3
        [Date] = 3
        DateTime = 3
        DataHora = 3
        tpDate = 3
        tpDateFH = 3
        T = 3
        DateType = 3
        Data_Hora_Servidor_BD = 3
        Nenhum = -1
        Limpar = -1
    End Enum

    Public Enum States
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Private fConexao As Connection
    Private fSQL As String
    Private fColunas As String() = {}
    Private fLinhas As List(Of Object())
    Private fPosicao As Integer
    ' Field list for Update/Insert: name and the value already rendered as SQL text.
    Private ReadOnly fCampos As New List(Of KeyValuePair(Of String, String))

    ' The whole result is read at once: the callers use RecordCount, Requery and re-Open.
    Public Sub Open(bySQL As String, byConnection As Connection, Optional byReadOnly As Boolean = False,
                    Optional byCursor As Integer = 0, Optional byTimeout As Integer = 10, Optional byOpcao As Integer = 0,
                    Optional byTabela As String = "")
        fConexao = byConnection
        fSQL = bySQL
        fLinhas = Nothing
        byConnection.Consultar(bySQL, fColunas, fLinhas)
        fPosicao = 0
    End Sub

    Public Sub Close()
        fLinhas = Nothing
        fColunas = {}
        fPosicao = 0
    End Sub

    Public Sub MoveNext()
        If Not EOF Then fPosicao += 1
    End Sub

    Public Sub Requery()
        If fSQL Is Nothing Then Throw New InvalidOperationException("Requery sem Open anterior.")
        Open(fSQL, fConexao)
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return fLinhas Is Nothing OrElse fPosicao >= fLinhas.Count
        End Get
    End Property

    Public ReadOnly Property State As Integer
        Get
            Return If(fLinhas Is Nothing, States.adStateClosed, States.adStateOpen)
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            Return If(fLinhas Is Nothing, 0, fLinhas.Count)
        End Get
    End Property

    ' Zero-based: the only callers (rptNFCe2) compare it with RecordCount - 1 to find the last row.
    Public ReadOnly Property AbsolutePosition As Integer
        Get
            Return fPosicao
        End Get
    End Property

    Default Public ReadOnly Property Fields(byCampo As Object) As Object
        Get
            If fLinhas Is Nothing Then Throw New InvalidOperationException("Recordset fechado ao ler o campo '" & CStr(byCampo) & "'.")
            Dim xIndice As Integer
            If TypeOf byCampo Is String Then
                xIndice = Array.FindIndex(fColunas, Function(c) String.Equals(c, CStr(byCampo), StringComparison.OrdinalIgnoreCase))
                If xIndice < 0 Then Throw New ArgumentException("Campo '" & CStr(byCampo) & "' não existe no resultado de: " & fSQL)
            Else
                xIndice = CInt(byCampo)
                If xIndice < 0 OrElse xIndice >= fColunas.Length Then Throw New ArgumentOutOfRangeException("byCampo", "Campo " & xIndice & " não existe no resultado de: " & fSQL)
            End If
            If EOF Then Throw New InvalidOperationException("EOF: não há registro atual para ler o campo '" & CStr(byCampo) & "'.")
            Return fLinhas(fPosicao)(xIndice)
        End Get
    End Property

    ' An empty name resets the list (Add(), Add(""), Add("", Nothing, TP.Limpar)); adding a name again
    ' replaces its value.
    Public Sub Add(Optional byCampo As String = "", Optional byValor As Object = Nothing, Optional byTipo As TP = TP.Nenhum)
        If String.IsNullOrWhiteSpace(byCampo) Then Clear() : Return
        Dim xIndice = fCampos.FindIndex(Function(c) String.Equals(c.Key, byCampo, StringComparison.OrdinalIgnoreCase))
        Dim xCampo = New KeyValuePair(Of String, String)(byCampo, Formatar(byValor, byTipo))
        If xIndice >= 0 Then fCampos(xIndice) = xCampo Else fCampos.Add(xCampo)
    End Sub

    ' Only the field list: the rows read by Open stay (NFE.vb reads Codigo while rebuilding it).
    Public Sub Clear()
        fCampos.Clear()
    End Sub

    Public Function Update(Optional byComAuditoria As Boolean = True) As String
        Return " SET " & String.Join(", ", fCampos.Select(Function(c) c.Key & " = " & c.Value)) & " "
    End Function

    Public Function Insert(Optional byComAuditoria As Boolean = True) As String
        If fCampos.Count = 0 Then Return " DEFAULT VALUES "
        Return " (" & String.Join(", ", fCampos.Select(Function(c) c.Key)) & ") VALUES (" & String.Join(", ", fCampos.Select(Function(c) c.Value)) & ") "
    End Function

    ' Renders a value as SQL text. Numbers raw (a text such as " tentativa - 1" is an expression),
    ' dates as 'yyyy-MM-dd HH:mm:ss' local time, text quote-doubled.
    Friend Shared Function Formatar(byValor As Object, byTipo As TP) As String
        If byValor Is Nothing OrElse IsDBNull(byValor) Then Return "NULL"
        ' An enum (an HTTP status code) goes in as its number, as ADO passes it.
        If TypeOf byValor Is [Enum] Then byValor = Convert.ToInt64(byValor)
        If TypeOf byValor Is Boolean Then Return If(CBool(byValor), "1", "0")
        If TypeOf byValor Is Byte() Then Return "X'" & BitConverter.ToString(CType(byValor, Byte())).Replace("-", "") & "'"
        If byTipo = TP.Nenhum Then
            If TypeOf byValor Is DateTime OrElse TypeOf byValor Is DateTimeOffset Then
                byTipo = TP.Data
            ElseIf TypeOf byValor Is String OrElse TypeOf byValor Is Char Then
                byTipo = TP.Texto
            Else
                byTipo = If(IsNumeric(byValor), TP.Numerico, TP.Texto)
            End If
        End If
        Dim xData As DateTime
        Select Case byTipo
            Case TP.Data
                If TypeOf byValor Is String AndAlso Trim(byValor) = "" Then Return "NULL"
                If ConverterData(byValor, xData) Then Return "'" & xData.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
            Case TP.Texto
                ' An ISO date written with a text type still goes into a date column (datareciboCancelar).
                If TypeOf byValor Is String AndAlso fISO.IsMatch(CStr(byValor).Trim()) AndAlso ConverterData(byValor, xData) Then Return Formatar(xData, TP.Data)
                If TypeOf byValor Is DateTime Then Return Formatar(byValor, TP.Data)
            Case Else
                If TypeOf byValor Is String Then
                    Dim xTexto = CStr(byValor).Trim()
                    If xTexto = "" Then Return "NULL"
                    If Not Text.RegularExpressions.Regex.IsMatch(xTexto, "^[+-]?[\d.,]+$") Then Return CStr(byValor)
                    If xTexto.Contains(",") Then xTexto = xTexto.Replace(".", "").Replace(",", ".")
                    ' A long code typed as a number would lose digits as a REAL.
                    If xTexto.Replace("+", "").Replace("-", "").Length > 18 AndAlso Not xTexto.Contains(".") Then Return "'" & xTexto & "'"
                    Return xTexto
                End If
                If TypeOf byValor Is DateTime Then Return Formatar(byValor, TP.Data)
                If IsNumeric(byValor) Then Return Convert.ToString(byValor, Globalization.CultureInfo.InvariantCulture)
        End Select
        Return "'" & Convert.ToString(byValor, Globalization.CultureInfo.InvariantCulture).Replace("'", "''") & "'"
    End Function

    Private Shared ReadOnly fISO As New Text.RegularExpressions.Regex("^\d{4}-\d{2}-\d{2}([T ]\d{2}:\d{2}(:\d{2}(\.\d+)?)?)?(Z|[+-]\d{2}:?\d{2})?$")

    ' DateTime, DateTimeOffset (to local time), ISO text with or without offset, pt-BR text
    ' ("dd/MM/yyyy HH:mm:ss", what FormatDateTime and CStr(Date) give here).
    Friend Shared Function ConverterData(byValor As Object, ByRef byData As DateTime) As Boolean
        If TypeOf byValor Is DateTime Then byData = CDate(byValor) : Return True
        If TypeOf byValor Is DateTimeOffset Then byData = CType(byValor, DateTimeOffset).LocalDateTime : Return True
        If Not TypeOf byValor Is String Then Return False
        Dim xTexto = CStr(byValor).Trim()
        Dim xInvariante = Globalization.CultureInfo.InvariantCulture
        If fISO.IsMatch(xTexto) Then
            If Text.RegularExpressions.Regex.IsMatch(xTexto, "(Z|[+-]\d{2}:?\d{2})$") AndAlso xTexto.Length > 10 Then
                Dim xOffset As DateTimeOffset
                If DateTimeOffset.TryParse(xTexto, xInvariante, Globalization.DateTimeStyles.None, xOffset) Then byData = xOffset.LocalDateTime : Return True
            End If
            Return DateTime.TryParse(xTexto, xInvariante, Globalization.DateTimeStyles.None, byData)
        End If
        Return DateTime.TryParse(xTexto, New Globalization.CultureInfo("pt-BR"), Globalization.DateTimeStyles.None, byData) _
            OrElse DateTime.TryParse(xTexto, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, byData) _
            OrElse DateTime.TryParse(xTexto, xInvariante, Globalization.DateTimeStyles.None, byData)
    End Function

End Class
