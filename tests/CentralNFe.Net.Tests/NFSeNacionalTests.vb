Imports CentralDranolix.Net
Imports CentralNFe.Net

' The national NFS-e: issue, re-query, cancellation, DANFSE, the ADN
' distribution and a recipient's event, each from the rows that select it.
Public Class NFSeNacionalTests

    ' The stand-in keeps what it issued for the whole run, so each taker gets its own CNPJ.
    Private Shared fTomador As Long = 55000000

    ''' <summary>Branch 1 on the national NFS-e and a new taker; returns the taker's CNPJ.</summary>
    Friend Shared Function Prestador(byDb As Connection) As String
        ' Unlike the NFCom scenario, this branch is set up for the national NFS-e layout, with a
        ' municipal registration and a national tax code.
        Cenario.Filial(byDb, Cenario.CertificadoValido)
        Cenario.Altera(byDb, "CRP0001..Filial", "Codigo = 1", "UsarNFSe", 1, "NFSeLayout", 8, "VersaoNFSe", "1.00", "AmbienteNFSe", 2, "IM", "1234567",
               "NFSECodigoTributacaoNacional", "010701", "CodigoServico", "001", "Email", "nfse@empresateste.com.br")
        ' The shared counter is incremented before formatting. For example, the first call in a
        ' run gives 55000001 and the CNPJ "55000001000100", which has 14 digits.
        fTomador += 1
        Dim lCNPJ = fTomador.ToString("00000000") & "000100"
        Cenario.Insere(byDb, "UFRegiao", "Estado", "RJ", "CodigoIBGE", 33)
        Cenario.Insere(byDb, "Cidade", "Codigo", 2, "Nome", "RIO DE JANEIRO", "UF", "RJ", "CodigoMunicipioFOL", 3304557)
        Cenario.Insere(byDb, "Forcli", "Codigo", 7, "Nome", "TOMADOR", "RazaoSocial", "TOMADOR DE SERVICOS LTDA", "TipoDocumento", 1, "Documento", lCNPJ,
                       "Endereco", "AV B", "NumeroEndereco", "200", "Bairro", "CENTRO", "CEP", "20040002", "UF", "RJ", "CodigoCidade", 2)
        Return lCNPJ
    End Function

    ''' <summary>A pending NFS-e of one service of 150.00 with ISSQN at 5%, DPS number byRPS.</summary>
    Friend Shared Sub Servico(byDb As Connection, byControle As Long, byRPS As Long)
        ' The DPS number is stored both as the movement's Nota and as MovimentoNFE's RPS.
        Cenario.Insere(byDb, "Movimento", "Controle", byControle, "Filial", 1, "Data", Today, "Nota", byRPS, "Serie", "1", "Forcli", 7, "Origem", 1, "Nivel", 1, "ValorNota", 150)
        ' ISSQN 5% of 150 is 7.50. PIS 0.65% of 150 is 0.975, stored as 0.98, and COFINS 3% of 150
        ' is 4.50.
        Cenario.Insere(byDb, "MovimentoItem", "ItemControle", byControle, "Item", 1, "Descricao", "MANUTENCAO DE SISTEMAS DE INFORMATICA", "Quantidade", 1, "ValorUnitario", 150,
                       "TotalItem", 150, "AliqISSQN", 5, "CSTpis", "01", "basepis", 150, "PercPIS", 0.65, "ValorPIS", 0.98, "BaseCofins", 150, "PercCOFINS", 3, "ValorCOFINS", 4.5)
        Cenario.Insere(byDb, "MovimentoNFE", "Controle", byControle, "Servico", 1, "Status", 0, "StatusCancelar", 0, "FilialNFE", 1, "Ambiente", 2, "DataNFE", Today,
                       "SerieNFE", "1", "RPS", byRPS)
    End Sub

    ''' <summary>The NFS-e of Controle 100 issued by a pass; returns its processor.</summary>
    Private Shared Function NFSeEmitida(byDb As Connection) As NFSeNacional
        ' The Controle is always 100, which is why the callers read Cenario.Nota(lDb, 100).
        Servico(byDb, 100, Cenario.ProximaNota())
        Dim lNFSe As New NFSeNacional(byDb, New Commander)
        lNFSe.Processa()
        Dim lNota = Cenario.Nota(byDb, 100)
        ' Checking here stops a test at issuance, with MensagemErro as the reason, before its own
        ' assertions run.
        Assert.True(3L.Equals(lNota("Status")), CStr(lNota("MensagemErro")))
        Return lNFSe
    End Function

    <Fact>
    Public Sub NFSeEmitidaReconsultadaECancelada()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Prestador(lDb)
            Dim lNFSe = NFSeEmitida(lDb)

            Dim lNota = Cenario.Nota(lDb, 100)
            Dim lChave As String = lNota("Chave")
            ' The national NFS-e key is 50 characters long, while the NFCom key above is 44.
            Assert.Equal(50, lChave.Length)
            Assert.True(CLng(lNota("NotaNFE")) > 0)
            Assert.True(3L.Equals(lNota("DANFE")), CStr(lNota("MensagemErro")))
            ' The files are kept in the same repository layout as NFCom, under an "NFS-e" folder.
            Dim lPasta = Path.Combine(lAmbiente.Caminho, "Repositorio", "12345678000195", Format(lNota("DataNFE"), "yyyy-MM"), "NFS-e")
            Assert.Contains("<cStat>100</cStat>", File.ReadAllText(Path.Combine(lPasta, lChave & ".xml")))
            Dim lDanfse = Pdf.Texto(Path.Combine(lPasta, lChave & ".pdf"))
            For Each lTexto In {"EMPRESA TESTE LTDA", "TOMADOR DE SERVICOS LTDA", "MANUTENCAO DE SISTEMAS DE INFORMATICA", "150,00"}
                Assert.Contains(lTexto, lDanfse)
            Next

            ' A row left in processing is re-queried on the 15th pass and found authorised.
            Cenario.Altera(lDb, "MovimentoNFE", "Controle = 100", "Status", 5)
            ' These fifteen passes come on top of the one NFSeEmitida already made with the same
            ' processor.
            For i = 1 To 15
                lNFSe.Processa()
            Next
            Assert.Equal(3L, Cenario.Nota(lDb, 100)("Status"))

            ' This cancellation has no DataHoraCancelar, unlike the NFCom one.
            Cenario.Altera(lDb, "MovimentoNFE", "Controle = 100", "StatusCancelar", 1, "MotivoCancelar", "Servico cobrado em duplicidade")
            lNFSe.Processa()
            lNota = Cenario.Nota(lDb, 100)
            Assert.True(3L.Equals(lNota("StatusCancelar")), CStr(lNota("MensagemErro")))
            Assert.Contains("e101101", File.ReadAllText(Path.Combine(lPasta, lChave & "-Canc.xml")))
            ' The DANFSE is made again with the watermark, drawn across the page (out of pdftotext's reach).
            Dim lLeitor As New iTextSharp.text.pdf.PdfReader(Path.Combine(lPasta, lChave & ".pdf"))
            ' GetPageContent returns page 1's raw content stream, and "(CANCELADA)Tj" is the PDF
            ' text-show operator with its string. This finds the watermark that the text
            ' extraction above does not reach.
            Assert.Contains("(CANCELADA)Tj", Text.Encoding.ASCII.GetString(lLeitor.GetPageContent(1)))
            ' Close releases the PDF before the temporary folder is removed.
            lLeitor.Close()

            ' A second cancellation of the same NFS-e is refused by the service.
            Cenario.Altera(lDb, "MovimentoNFE", "Controle = 100", "StatusCancelar", 1)
            ' The request reset at StatusCancelar 1 is sent again for a note the service has
            ' already cancelled.
            lNFSe.Processa()
            lNota = Cenario.Nota(lDb, 100)
            ' A refused cancellation leaves StatusCancelar 2, with the service's code E1830 in
            ' MensagemErro.
            Assert.Equal(2L, lNota("StatusCancelar"))
            Assert.Contains("E1830", lNota("MensagemErro"))
        End Using
    End Sub

    <Fact>
    Public Sub DPSRecusadaDeixaAMovimentacaoComOsErros()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Prestador(lDb)
            ' Two movements with the same DPS number and series: the second is refused.
            Dim lRPS = Cenario.ProximaNota()
            Servico(lDb, 100, lRPS)
            ' Both movements share lRPS and series "1".
            Servico(lDb, 200, lRPS)

            ' A single pass handles both movements. Controle 100 is sent first and authorised, and
            ' Controle 200 gets E0014.
            Call New NFSeNacional(lDb, New Commander).Processa()

            Assert.Equal(3L, Cenario.Nota(lDb, 100)("Status"))
            Dim lNota = Cenario.Nota(lDb, 200)
            Assert.Equal(2L, lNota("Status"))
            Assert.Contains("Codigo: E0014", lNota("MensagemErro"))
        End Using
    End Sub

    <Fact>
    Public Sub DistribuicaoGuardaANFSeDoTomador()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lTomador = Prestador(lDb)
            NFSeEmitida(lDb)
            ' Two queries start from ultNSU 0: one for the taker who received the NFS-e, and one
            ' for a CNPJ with nothing to find.
            For Each lCNPJ In {lTomador, "99999999000191"}
                Cenario.Insere(lDb, "ConsultaNFE", "Filial", 1, "Status", 0, "Versao", "1.00", "tpAmb", 2, "xServ", "CONSULTAR NFSE DEST", "CNPJ", lCNPJ, "ultNSU", 0, "chNFe", "")
            Next

            Call New NFeDistDFe(New Commander, lDb).Processa()

            Dim lConsulta As New Recordset
            ' The rows are read in Controle order, and the taker's query is expected first.
            lConsulta.Open("SELECT Status, MensagemConsulta, ultNSU FROM ConsultaNFE ORDER BY Controle", lDb)
            Assert.Equal(3L, lConsulta("Status"))
            Assert.Contains("Documentos Localizados", lConsulta("MensagemConsulta"))
            Assert.True(CLng(lConsulta("ultNSU")) > 0)
            lConsulta.MoveNext()
            Assert.Equal(3L, lConsulta("Status"))
            Assert.Contains("Nenhum Documento Localizado", lConsulta("MensagemConsulta"))
            Dim lRetorno As New Recordset
            lRetorno.Open("SELECT chNFe, DestCNPJ, vNF FROM ConsultaNFeRetorno", lDb)
            Assert.Equal(Cenario.Nota(lDb, 100)("Chave"), lRetorno("chNFe"))
            Assert.Equal(lTomador, lRetorno("DestCNPJ"))
            Assert.Equal(150D, CDec(lRetorno("vNF")))
            lRetorno.MoveNext()
            ' There is exactly one ConsultaNFeRetorno row, so the second query stored nothing.
            Assert.True(lRetorno.EOF)
        End Using
    End Sub

    <Fact>
    Public Sub EventoDoTomadorERegistradoEOBaixarEnfileirado()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lTomador = Prestador(lDb)
            NFSeEmitida(lDb)
            Dim lChave As String = Cenario.Nota(lDb, 100)("Chave")
            ' The taker is branch 2 of the same database; it confirms the service it took.
            Cenario.Insere(lDb, "CRP0001..Filial", "Codigo", 2, "Nome", "TOMADOR", "TipoDocumento", 1, "Documento", lTomador, "UF", "RJ", "Inativo", 0, "UsarNFe", 0,
                           "AmbienteNFE", 2, "AmbienteNFSe", 2, "VersaoNFSe", "1.00", "CertificadoBase64", Cenario.CertificadoValido, "CertificadoSenha", "1234")
            ' The event is tied to the issued key and to branch 2, whose certificate and CNPJ are
            ' the taker's. Branch 2 has UsarNFe 0.
            Cenario.Insere(lDb, "ManifestoNFE", "Chave", lChave, "tpEvento", 203202, "Sequencial", 1, "Filial", 2, "UF", "RJ", "dhEvento", Now,
                           "descEvento", "Confirmacao do Tomador", "Status", 0, "cStat", 0)

            ' The recipient's event on an NFS-e is handled by the NFE processor, not by
            ' NFSeNacional.
            Call New NFE(New Commander, lDb).Processa()

            Dim lManifesto As New Recordset
            lManifesto.Open("SELECT Status, cStat, MensagemEvento, xml FROM ManifestoNFE", lDb)
            Assert.True(1L.Equals(lManifesto("Status")), CStr(lManifesto("MensagemEvento")))
            Assert.Equal(201L, lManifesto("cStat"))
            Assert.Contains("<e203202>", lManifesto("xml"))
            Dim lFila As New Recordset
            ' The key is joined to both tables. A registered event must leave a DownloadNFE row at
            ' Status 0 whose ConsultaNFE row has xServ "CONSULTAR NFSE DEST".
            lFila.Open("SELECT DownloadNFE.Status, ConsultaNFE.xServ FROM DownloadNFE INNER JOIN ConsultaNFE ON ConsultaNFE.chNFe = DownloadNFE.Chave WHERE DownloadNFE.Chave = '" & lChave & "'", lDb)
            Assert.Equal(0L, lFila("Status"))
            Assert.Equal("CONSULTAR NFSE DEST", lFila("xServ"))
        End Using
    End Sub

End Class
