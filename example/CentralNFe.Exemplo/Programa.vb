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

        ' The on-demand calls for receipts run alone, instead of the passes.
        If byArgumentos.Length > 0 AndAlso {"--nfce-pdf", "--texto", "--carne", "--montarpdf"}.Contains(byArgumentos(0)) Then Return Recibo(byArgumentos, lCommander, lConexao)
        If byArgumentos.Length > 0 AndAlso {"--email", "--teste-email", "--email-nfse"}.Contains(byArgumentos(0)) Then Return Email(byArgumentos, lCommander, lConexao)

        Dim lProcessos As New Dictionary(Of String, Action)
        lProcessos.Add("NFE", AddressOf New NFE(lCommander, lConexao).Processa)
        lProcessos.Add("NFeDistDFe", AddressOf New NFeDistDFe(lCommander, lConexao).Processa)
        lProcessos.Add("NFSeNacional", AddressOf New NFSeNacional(lConexao, lCommander).Processa)
        lProcessos.Add("ConsultaCadastro", AddressOf New ConsultaCadastro(lCommander, lConexao).Processa)
        lProcessos.Add("ClassTrib", AddressOf New ClassTrib(lConexao, lCommander).Processa)
        lProcessos.Add("NFCom", AddressOf New NFCom(lCommander, lConexao).Processa)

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

    ''' <summary>
    ''' The calls a host makes on demand for its receipts: the NFC-e DANFE (--nfce-pdf), a text slip
    ''' (--texto), a carnê (--carne, printed: each page is drawn to a PNG) and a receipt text as
    ''' ESC/POS or PDF (--montarpdf). Returns the exit code.
    ''' </summary>
    Private Function Recibo(byArgumentos As String(), byCommander As Commander, byConexao As Connection) As Integer
        Dim lOpcao = Function(byNome As String) If(Array.IndexOf(byArgumentos, byNome) >= 0 AndAlso Array.IndexOf(byArgumentos, byNome) < byArgumentos.Length - 1, byArgumentos(Array.IndexOf(byArgumentos, byNome) + 1), "")
        Select Case byArgumentos(0)
            Case "--nfce-pdf"
                ' --nfce-pdf <controle> <saida.pdf>
                Dim lRelatorio As New rptNFCe2(byCommander, byConexao, "GERAL.DBO", "", CDbl(byArgumentos(1)))
                lRelatorio.GerarPDF(byArgumentos(2), CDbl(byArgumentos(1)))
                lRelatorio.Dispose()
            Case "--texto"
                ' --texto <filial> <arquivo de texto> <saida.pdf> [título]
                Dim lRelatorio As New rptNFCe2(byCommander, byConexao, "GERAL.DBO", "", 0)
                lRelatorio.GerarPDFTexto(byArgumentos(3), CLng(byArgumentos(1)), File.ReadAllText(byArgumentos(2)), If(byArgumentos.Length > 4, byArgumentos(4), ""), False, 0, "", byCommander.IDTerminal)
                lRelatorio.Dispose()
            Case "--carne"
                ' --carne <controle do título> <saida.png>; further pages go to <saida>-2.png, …
                Dim lRelatorio As New rptNFCe2(byCommander, byConexao, "GERAL.DBO", "", 0)
                If Not lRelatorio.ImprimirCarne(285, CDbl(byArgumentos(1)), 0, 0, "", byCommander.IDTerminal, 1100) Then
                    Console.WriteLine("Título sem parcelas para o carnê: " & byArgumentos(1))
                    Return 1
                End If
                ' A host hands rptNFCe to PrintDocument.PrintPage; here each page is drawn on an image.
                Dim lPagina As Integer = 0
                Dim lMaisPaginas As Boolean
                Do
                    lPagina += 1
                    Using lImagem As New Drawing.Bitmap(300, 1100), lGrafico = Drawing.Graphics.FromImage(lImagem)
                        lGrafico.Clear(Drawing.Color.White)
                        Dim lEvento As New Drawing.Printing.PrintPageEventArgs(lGrafico, New Drawing.Rectangle(0, 0, 300, 1100), New Drawing.Rectangle(0, 0, 300, 1100), Nothing)
                        lRelatorio.rptNFCe(Nothing, lEvento)
                        lMaisPaginas = lEvento.HasMorePages
                        lImagem.Save(If(lPagina = 1, byArgumentos(2), Path.ChangeExtension(byArgumentos(2), Nothing) & "-" & lPagina & ".png"), Drawing.Imaging.ImageFormat.Png)
                    End Using
                Loop While lMaisPaginas
            Case "--montarpdf"
                ' --montarpdf <arquivo base64> <impressora> [saida.pdf | --visualizar] [--qrcode <texto>] [--chave <chave>]:
                ' ESC/POS to the printer's queue, or the PDF saved (with a file) or previewed.
                Dim lSaida As String = If(byArgumentos.Length > 3 AndAlso Not byArgumentos(3).StartsWith("--"), byArgumentos(3), "")
                Dim lRecibo As New NFCePDF
                lRecibo.MontarPDF(File.ReadAllText(byArgumentos(1)).Trim(), lSaida <> "" Or byArgumentos.Contains("--visualizar"), byArgumentos(2),
                                  byQRCode:=lOpcao("--qrcode"), byCaminhoNomeArquivo:=lSaida, byChaveNFE:=lOpcao("--chave"))
                lRecibo.Dispose()
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The mail calls a host makes on demand: a note's XML and PDF to its recipient (--email), the
    ''' branch account's test message (--teste-email, printing the outcome the library records) and
    ''' an NFS-e's XML and DANFSE to its taker (--email-nfse). Returns the exit code.
    ''' </summary>
    Private Function Email(byArgumentos As String(), byCommander As Commander, byConexao As Connection) As Integer
        Select Case byArgumentos(0)
            Case "--email"
                ' --email <chave> <arquivo sem extensão> [modelo: 55 (default) or 65]
                Call New NFE(byCommander, byConexao).EnviarEmailOld(byArgumentos(1), byArgumentos(2), If(byArgumentos.Length > 3, byArgumentos(3), "55"), "")
            Case "--teste-email"
                ' --teste-email <filial> <endereço>
                Call New NFE(byCommander, byConexao).TesteEmailAutomatico("Enviar: " & byArgumentos(1) & "-" & byArgumentos(2))
                Console.WriteLine(byCommander.BuscaEntradaPadrao("FilialTesteEnvioEmailAutomatico", byConexao))
            Case "--email-nfse"
                ' --email-nfse <controle> <arquivo sem extensão>
                Call New NFSeNacional(byConexao, byCommander).EnviarEmail(CDbl(byArgumentos(1)), byArgumentos(2))
        End Select
        Return 0
    End Function

End Module
