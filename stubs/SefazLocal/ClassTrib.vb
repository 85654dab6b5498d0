' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' the SVRS tax-classification API (cClassTrib of the IBS/CBS reform), served from Dados/ClassTrib.json
' beside the program.

Public Class ConsultaClassTrib

    ''' <summary>The host whose paths this class answers (first segment of the redirected path).</summary>
    Public Const Host As String = "cff.svrs.rs.gov.br"

    ''' <summary>
    ''' The JSON of a GET on byCaminho ("host/api/…"), or Nothing for a path the API does not have.
    ''' The CST list with each CST's classifications is read from the data file on every call, so an
    ''' edited file is served at once.
    ''' </summary>
    Public Shared Function Consultar(byCaminho As String) As String
        If Not String.Equals(byCaminho, Host & "/api/v1/consultas/classTrib", StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(ConsultaClassTrib).Assembly.Location), "Dados", "ClassTrib.json"), Encoding.UTF8)
    End Function

End Class
