Imports CentralDranolix.Net
Imports CentralNFe.Net

''' <summary>
''' Does the ERP host's part: opens the database, creates the commander and the processors, and
''' calls their Processa in turn every few seconds, or for the number of passes given.
''' </summary>
Public Module Programa

    Function Main(byArgumentos As String()) As Integer
        Dim lPassagens As Integer = 0
        For i = 0 To byArgumentos.Length - 2
            If byArgumentos(i) = "--passes" Then lPassagens = CInt(byArgumentos(i + 1))
        Next

        ' With CENTRALNFE_SEFAZ set, the authorities' hosts go to the local stand-in.
        If Environment.GetEnvironmentVariable("CENTRALNFE_SEFAZ") <> "" Then SefazLocal.Redirecionamento.Ativar(Environment.GetEnvironmentVariable("CENTRALNFE_SEFAZ"))

        Dim lConexao As New Connection(Environment.GetEnvironmentVariable("CENTRALNFE_BANCO"))
        Dim lCommander As New Commander
        If Environment.GetEnvironmentVariable("CENTRALNFE_CAMINHO") <> "" Then lCommander.Caminho = Environment.GetEnvironmentVariable("CENTRALNFE_CAMINHO")
        lCommander.IDTerminal = Val(Environment.GetEnvironmentVariable("CENTRALNFE_TERMINAL"))
        ' The library writes its daily logs here and expects the folder to exist.
        Directory.CreateDirectory(Path.Combine(lCommander.Caminho, "log"))

        Dim lProcessos As New Dictionary(Of String, Action)
        lProcessos.Add("NFE", AddressOf New NFE(lCommander, lConexao).Processa)
        lProcessos.Add("NFeDistDFe", AddressOf New NFeDistDFe(lCommander, lConexao).Processa)
        lProcessos.Add("NFSeNacional", AddressOf New NFSeNacional(lConexao, lCommander).Processa)
        lProcessos.Add("ConsultaCadastro", AddressOf New ConsultaCadastro(lCommander, lConexao).Processa)
        lProcessos.Add("ClassTrib", AddressOf New ClassTrib(lConexao, lCommander).Processa)

        Dim lPassagem As Integer = 0
        Do
            lPassagem += 1
            For Each lProcesso In lProcessos
                lProcesso.Value.Invoke()
                lCommander.GravarLog(lProcesso.Key & ".Processa executado na passagem " & lPassagem)
            Next
            Console.WriteLine("Passagem " & lPassagem & " terminada: " & Now)
            If lPassagens > 0 AndAlso lPassagem >= lPassagens Then Exit Do
            Threading.Thread.Sleep(5000)
        Loop
        Return 0
    End Function

End Module
