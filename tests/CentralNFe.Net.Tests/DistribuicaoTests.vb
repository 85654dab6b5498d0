Imports CentralDranolix.Net
Imports CentralNFe.Net

' Recipient manifestation, DF-e feed, automatic manifestation, accountant query
' and GTIN lookup, each from its queue row to what the code records.
Public Class DistribuicaoTests

    ''' <summary>
    ''' Branch 1 issues an NF-e (Controle 100) to the customer, whose CNPJ is byDestinatario; branch
    ''' 2 is that customer, with the same certificate. Returns the key.
    ''' </summary>
    Private Shared Function NotaRecebida(byDb As Connection, byDestinatario As String) As String
        ' Venda uses Controle 100, which is why the key is read back from Cenario.Nota(byDb, 100).
        Cenario.Filial(byDb, Cenario.CertificadoValido)
        Cenario.Venda(byDb, 100, 55, Cenario.ProximaNota())
        ' The condition "1 = 1" rewrites every Forcli row; Venda wrote only customer 7.
        Cenario.Altera(byDb, "Forcli", "1 = 1", "Documento", byDestinatario)
        Cenario.Insere(byDb, "CRP0001..Filial", "Codigo", 2, "Nome", "CLIENTE", "RazaoSocial", "CLIENTE DE TESTE LTDA", "TipoDocumento", 1, "Documento", byDestinatario,
                       "UF", "RJ", "Inativo", 0, "UsarNFe", 0, "VersaoNfe", "4.00", "AmbienteNFE", 2, "CertificadoBase64", Cenario.CertificadoValido, "CertificadoSenha", "1234")
        ' The NF-e is issued here, so the key exists before any test manifests or queries it.
        Call New NFE(New Commander, byDb).Processa()
        Return Cenario.Nota(byDb, 100)("Chave")
    End Function

    Private Shared Sub Manifesta(byDb As Connection, byChave As String, byFilial As Integer, byEvento As Integer, byDescricao As String)
        ' Sequencial 0, Status 0 and dhEvento Now make this a pending event; tests that need a
        ' second event insert Sequencial 1 directly.
        Cenario.Insere(byDb, "ManifestoNFE", "Chave", byChave, "tpEvento", byEvento, "Sequencial", 0, "Filial", byFilial, "dhEvento", Now, "descEvento", byDescricao, "Status", 0)
    End Sub

    Private Shared Function Linha(byDb As Connection, bySQL As String) As Recordset
        Dim lLinha As New Recordset
        lLinha.Open(bySQL, byDb)
        ' The SQL is the failure message, so a missing row names the query that found nothing.
        Assert.False(lLinha.EOF, bySQL)
        Return lLinha
    End Function

    Private Shared Sub Distribuicao(byDb As Connection)
        Dim lDist As New NFeDistDFe(New Commander, byDb)
        ' A page that leaves documents behind queues the next query, read on the next pass.
        For i = 1 To 5
            lDist.Processa()
            Dim lPendentes As New Recordset
            lPendentes.Open("SELECT Controle FROM ConsultaNFE WHERE Status = 0 AND xServ = 'CONSULTAR NFE DEST'", byDb)
            If lPendentes.EOF Then Exit For
        Next
    End Sub

    <Fact>
    Public Sub ManifestacaoRegistradaEnfileiraODownload()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lChave = NotaRecebida(lDb, "11.222.333/0001-81")
            Manifesta(lDb, lChave, 2, 210200, "Confirmacao da Operacao")

            Call New NFE(New Commander, lDb).Processa()

            Dim lManifesto = Linha(lDb, "SELECT * FROM ManifestoNFE")
            ' A registered event is expected at Status 1 and cStat 135 with a 15-character
            ' protocol, and it queues both a DownloadNFE row and a CONSULTAR NFE DEST query for
            ' the key.
            Assert.Equal(1L, lManifesto("Status"))
            Assert.Equal(135L, lManifesto("cStat"))
            Assert.Equal(15, CStr(lManifesto("nProt")).Length)
            Assert.Equal(0L, Linha(lDb, "SELECT Status FROM DownloadNFE WHERE Filial = 2 AND Chave = '" & lChave & "'")("Status"))
            Dim lConsulta = Linha(lDb, "SELECT * FROM ConsultaNFE WHERE chNFe = '" & lChave & "'")
            Assert.Equal("CONSULTAR NFE DEST", lConsulta("xServ"))
            Assert.Equal(0L, lConsulta("Status"))

            ' A key already downloaded is not queued again by a later manifestation.
            Cenario.Altera(lDb, "DownloadNFE", "Chave = '" & lChave & "'", "Status", 1)
            Cenario.Insere(lDb, "ManifestoNFE", "Chave", lChave, "tpEvento", 210200, "Sequencial", 1, "Filial", 2, "dhEvento", Now, "descEvento", "Confirmacao da Operacao", "Status", 0)
            Call New NFE(New Commander, lDb).Processa()
            ' The second event still registers, but the download row keeps Status 1 and is not
            ' queued again.
            Assert.Equal(1L, Linha(lDb, "SELECT Status FROM ManifestoNFE WHERE Sequencial = 1")("Status"))
            Assert.Equal(1L, Linha(lDb, "SELECT Status FROM DownloadNFE WHERE Chave = '" & lChave & "'")("Status"))
        End Using
    End Sub

    <Fact>
    Public Sub ManifestacaoDeChaveDesconhecidaOuConflitanteFicaRecusada()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lChave = NotaRecebida(lDb, "11.222.333/0001-81")
            Manifesta(lDb, lChave, 2, 210200, "Confirmacao da Operacao")
            ' This key was never issued in the scenario, so its event is refused with 217.
            Manifesta(lDb, "35261211222333000181550010000042101000042100", 2, 210200, "Confirmacao da Operacao")
            Call New NFE(New Commander, lDb).Processa()
            ' The return row with cSitNFe 1 plus a 210220 event after the confirmation gives the
            ' 650 refusal and cSitConf 3.
            Cenario.Insere(lDb, "ConsultaNFeRetorno", "Filial", 2, "chNFe", lChave, "cSitNFe", 1)
            Manifesta(lDb, lChave, 2, 210220, "Desconhecimento da Operacao")

            Call New NFE(New Commander, lDb).Processa()

            Dim lDesconhecida = Linha(lDb, "SELECT * FROM ManifestoNFE WHERE Chave LIKE '%4210100004210%'")
            Assert.Equal(2L, lDesconhecida("Status"))
            Assert.StartsWith("217 - ", lDesconhecida("MensagemEvento"))
            Dim lConflitante = Linha(lDb, "SELECT * FROM ManifestoNFE WHERE tpEvento = 210220")
            Assert.Equal(2L, lConflitante("Status"))
            Assert.StartsWith("650 - ", lConflitante("MensagemEvento"))
            Assert.Equal(3L, Linha(lDb, "SELECT cSitConf FROM ConsultaNFeRetorno")("cSitConf"))
        End Using
    End Sub

    <Fact>
    Public Sub FeedDoDestinatarioGravaANotaEOEvento()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            ' This document's digits, 33344455500070, are the CNPJ the feed query below is issued
            ' under.
            Dim lChave = NotaRecebida(lDb, "33.344.455/5000-70")
            Manifesta(lDb, lChave, 2, 210200, "Confirmacao da Operacao")
            Call New NFE(New Commander, lDb).Processa()
            Dim lRecebidas = Path.Combine(lAmbiente.Pasta, "recebidas") & Path.DirectorySeparatorChar
            Directory.CreateDirectory(lRecebidas)
            ' The receiving folder ends with a separator, because the saved file is checked as
            ' folder & key & ".xml".
            Cenario.Insere(lDb, "EntradaPadrao", "Nome", "CaminhoNF - eRecebidas", "Operador", 0, "Valor", lRecebidas)
            ' The query starts with ultNSU 0 and no chNFe, so it reads the feed rather than a
            ' single key.
            Cenario.Insere(lDb, "ConsultaNFE", "Filial", 2, "Status", 0, "Versao", "1.01", "tpAmb", 2, "xServ", "CONSULTAR NFE DEST", "CNPJ", "33344455500070",
                           "indNFe", 0, "indEmi", 0, "ultNSU", 0, "DataAlt", Now)

            Distribuicao(lDb)

            Dim lDownload = Linha(lDb, "SELECT * FROM DownloadNFE WHERE Chave = '" & lChave & "'")
            Assert.Equal(1L, lDownload("Status"))
            Assert.Contains("<nfeProc", lDownload("xml"))
            Dim lRetorno = Linha(lDb, "SELECT * FROM ConsultaNFeRetorno WHERE Filial = 2 AND chNFe = '" & lChave & "'")
            Assert.Equal(1L, lRetorno("cSitConf"))
            Assert.Equal("33344455500070", lRetorno("DestCNPJ"))
            Assert.True(File.Exists(lRecebidas & lChave & ".xml"))
            ' The feed query that is left has ultNSU above 0 and no chNFe, and is expected to
            ' finish at Status 3 with cStat 138.
            Dim lConsulta = Linha(lDb, "SELECT * FROM ConsultaNFE WHERE ultNSU > 0 AND chNFe IS NULL AND Filial = 2")
            Assert.Equal(3L, lConsulta("Status"))
            Assert.Equal(138L, lConsulta("cStat"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsultaDeChaveSemDocumentoMarcaODownloadComoFalho()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb, Cenario.CertificadoValido)
            ' The chNFe is set and no DownloadNFE row exists beforehand, so the 137 answer is
            ' recorded both on the query and on a download row at Status 2.
            Cenario.Insere(lDb, "ConsultaNFE", "Filial", 1, "Status", 0, "Versao", "1.01", "tpAmb", 2, "xServ", "CONSULTAR NFE DEST", "CNPJ", "12345678000195",
                           "indNFe", 0, "indEmi", 0, "ultNSU", 0, "chNFe", "35261299888777000166550010000000011000000010")

            Distribuicao(lDb)

            Dim lConsulta = Linha(lDb, "SELECT * FROM ConsultaNFE WHERE chNFe IS NOT NULL")
            Assert.Equal(3L, lConsulta("Status"))
            Assert.Contains("137 - ", lConsulta("MensagemConsulta"))
            Dim lDownload = Linha(lDb, "SELECT * FROM DownloadNFE")
            Assert.Equal(2L, lDownload("Status"))
            Assert.Contains("137 - ", lDownload("MensagemDownload"))
        End Using
    End Sub

    <Fact>
    Public Sub ManifestacaoEDownloadAutomaticosSaoEnfileirados()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lChave = NotaRecebida(lDb, "44.455.566/6000-24")
            ' The value "1" turns on automatic manifestation, and "2" names branch 2 for the
            ' automatic query.
            Cenario.Insere(lDb, "EntradaPadrao", "Nome", "NFEManifestoManifestarNotasAutomaticamente", "Operador", 0, "Valor", "1")
            Cenario.Insere(lDb, "EntradaPadrao", "Nome", "NFEManifestoFilialConsultaAutomatica", "Operador", 0, "Valor", "2")
            ' The first pass queues the hourly query, the next reads the summary the feed brings.
            Distribuicao(lDb)
            Assert.Equal(1L, Linha(lDb, "SELECT cSitNFe FROM ConsultaNFeRetorno WHERE Filial = 2 AND chNFe = '" & lChave & "'")("cSitNFe"))
            ' An hour later the next automatic query manifests what the feed brought.
            Cenario.Altera(lDb, "ConsultaNFE", "1 = 1", "DataAlt", Now.AddHours(-2))

            ' The automatic pass queues a 210210 event at Status 0; the NFE pass below sends it,
            ' which also queues the download.
            Call New NFeDistDFe(New Commander, lDb).Processa()
            Dim lManifesto = Linha(lDb, "SELECT * FROM ManifestoNFE WHERE Chave = '" & lChave & "'")
            Assert.Equal(210210L, lManifesto("tpEvento"))
            Assert.Equal(0L, lManifesto("Status"))

            Call New NFE(New Commander, lDb).Processa()
            Assert.Equal(1L, Linha(lDb, "SELECT Status FROM ManifestoNFE WHERE Chave = '" & lChave & "'")("Status"))
            Assert.Equal(0L, Linha(lDb, "SELECT Status FROM DownloadNFE WHERE Filial = 2 AND Chave = '" & lChave & "'")("Status"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsultaDaContabilidadeGravaProtocoloEEventos()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lChave = NotaRecebida(lDb, "11.222.333/0001-81")
            Cenario.Insere(lDb, "LIV0001..ConsultaNFELiv", "Controle", 5)
            ' ControleConsultaNFE 5 points at the LIV0001..ConsultaNFELiv row inserted above,
            ' where the events text is written.
            Cenario.Insere(lDb, "ContabilidadeConsultaNFE", "Filial", 1, "Modelo", 55, "Chave", lChave, "EmpresaLiv", 1, "ControleConsultaNFE", 5, "Status", 0)

            Call New NFeDistDFe(New Commander, lDb).Processa()

            Dim lConsulta = Linha(lDb, "SELECT * FROM ContabilidadeConsultaNFE")
            Assert.Equal(3L, lConsulta("Status"))
            Assert.Contains("100 - Autorizado o uso da NF-e", lConsulta("MensagemConsulta"))
            ' The note's protocol from the issue at Controle 100 must appear in that events text,
            ' followed by the authorisation message.
            Assert.Contains(CStr(Cenario.Nota(lDb, 100)("Protocolo")) & " - Autorizado o uso da NF-e", Linha(lDb, "SELECT Eventos FROM LIV0001..ConsultaNFELiv")("Eventos"))
        End Using
    End Sub

    <Fact>
    Public Sub GTINRegistradoTrazOProdutoEDesconhecidoFicaRecusado()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb, Cenario.CertificadoValido)
            Cenario.Insere(lDb, "ConsultaGTIN", "Filial", 1, "GTIN", "7891000100103", "Status", 0)
            ' Of the two GTINs, the first is registered and the second is refused with Status 2
            ' and cStat 9494.
            Cenario.Insere(lDb, "ConsultaGTIN", "Filial", 1, "GTIN", "7890000000000", "Status", 0)

            Call New NFeDistDFe(New Commander, lDb).Processa()

            Dim lRegistrado = Linha(lDb, "SELECT * FROM ConsultaGTIN WHERE GTIN = '7891000100103'")
            Assert.Equal(1L, lRegistrado("Status"))
            Assert.Equal("ACHOCOLATADO EM PO 400G", lRegistrado("xProd"))
            Assert.Equal("18069000", lRegistrado("NCM"))
            Dim lDesconhecido = Linha(lDb, "SELECT * FROM ConsultaGTIN WHERE GTIN = '7890000000000'")
            Assert.Equal(2L, lDesconhecido("Status"))
            Assert.Equal(9494L, lDesconhecido("cStat"))
        End Using
    End Sub

End Class
