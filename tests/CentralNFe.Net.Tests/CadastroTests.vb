Imports CentralDranolix.Net
Imports CentralNFe.Net

' Pending registry queries answered by the state's client and stored with their infCad rows.
Public Class ConsultaCadastroTests

    ''' <summary>
    ''' Reads the query row back after Processa, so the assertions see what the library stored
    ''' rather than the values the test inserted.
    ''' </summary>
    Private Shared Function Consulta(byDb As Connection, byControle As Long) As Recordset
        Dim lConsulta As New Recordset
        lConsulta.Open("SELECT * FROM ForcliConsultaCadastro WHERE Controle = " & byControle, byDb)
        Return lConsulta
    End Function

    ''' <summary>
    ''' Collects the infCad rows stored for one query, one Recordset per row, so each list entry
    ''' sits on its own row and can be indexed by field name independently of the others.
    ''' </summary>
    Private Shared Function Retornos(byDb As Connection, byControle As Long) As List(Of Recordset)
        Dim lLista As New List(Of Recordset)
        Dim lRetorno As New Recordset
        ' The ORDER BY Controle makes index 0 the first row written, which the assertions on
        ' lRetornos(0) and lRetornos(1) rely on.
        lRetorno.Open("SELECT Controle FROM ForcliConsultaCadastroRetorno WHERE ControleConsulta = " & byControle & " ORDER BY Controle", byDb)
        ' When no rows were stored the loop never runs and an empty list comes back, which the
        ' rejection test checks with Assert.Empty.
        Do Until lRetorno.EOF
            Dim lLinha As New Recordset
            lLinha.Open("SELECT * FROM ForcliConsultaCadastroRetorno WHERE Controle = " & lRetorno("Controle"), byDb)
            lLista.Add(lLinha)
            lRetorno.MoveNext()
        Loop
        Return lLista
    End Function

    <Fact>
    Public Sub PassagemGravaAsOcorrenciasDoCadastro()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            ' The query row names Filial 1, so the branch written here, with the valid
            ' certificate, is the branch the query runs under.
            Cenario.Filial(lDb, Cenario.CertificadoValido)
            ' Status 0 makes the row pending; this CNPJ comes back with two occurrences, while
            ' 11.222.333/0001-81 in the rejection test is refused.
            Cenario.Insere(lDb, "ForcliConsultaCadastro", "Controle", 1, "Filial", 1, "Status", 0, "UF", "SP", "CNPJ", "22.333.444/0001-81")

            Call New ConsultaCadastro(New Commander, lDb).Processa()

            Dim lConsulta = Consulta(lDb, 1)
            ' An answered query is expected at Status 3, with cStat, the message and cUF copied
            ' from the answer; cUF 35 is the CodigoIBGE that Cenario.Filial gives SP.
            Assert.Equal(3L, lConsulta("Status"))
            Assert.Equal(112L, lConsulta("cStat"))
            Assert.Equal("Consulta cadastro com mais de uma ocorrencia", lConsulta("Mensagem"))
            Assert.Equal(35L, lConsulta("cUF"))
            Dim lRetornos = Retornos(lDb, 1)
            ' Two infCad rows: the first is checked field by field, the second only for cSit 0.
            Assert.Equal(2, lRetornos.Count)
            Assert.Equal("22.333.444/0001-81", lRetornos(0)("CNPJ"))
            Assert.Equal("110042490114", lRetornos(0)("IE"))
            Assert.Equal("COMERCIO PAULISTA DE ALIMENTOS LTDA", lRetornos(0)("xNome"))
            Assert.Equal("RUA DA CONSOLACAO", lRetornos(0)("xLgr"))
            Assert.Equal("01302-000", lRetornos(0)("CEP"))
            ' 3550308 is the same CodigoMunicipioFOL that Cenario.Filial writes for its São Paulo
            ' city.
            Assert.Equal(3550308L, lRetornos(0)("cMun"))
            Assert.Equal(0L, lRetornos(1)("cSit"))
        End Using
    End Sub

    ' MT's client wraps the message (Wrapped binding); MG, one of the states whose own client was
    ' missing, goes through the 4.00 client BuscarURL now gives it, by CPF here.
    <Theory>
    <InlineData("MT", "CNPJ", "33.444.555/0001-81", "AGROPECUARIA MATO-GROSSENSE LTDA")>
    <InlineData("MG", "CPF", "123.456.789-09", "JOSE DA SILVA")>
    Public Sub EstadoComOutroClienteGravaAOcorrencia(byUF As String, byCampo As String, byDocumento As String, byNome As String)
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb, Cenario.CertificadoValido)
            ' byCampo chooses the column that holds the document, CNPJ for MT and CPF for MG, and
            ' the same column is read back at the end of the test.
            Cenario.Insere(lDb, "ForcliConsultaCadastro", "Controle", 1, "Filial", 1, "Status", 0, "UF", byUF, byCampo, byDocumento)

            Call New ConsultaCadastro(New Commander, lDb).Processa()

            Dim lConsulta = Consulta(lDb, 1)
            Assert.Equal(3L, lConsulta("Status"))
            ' A single occurrence gives cStat 111 and exactly one stored row.
            Assert.Equal(111L, lConsulta("cStat"))
            Dim lRetornos = Retornos(lDb, 1)
            Assert.Single(lRetornos)
            Assert.Equal(byDocumento, lRetornos(0)(byCampo))
            Assert.Equal(byNome, lRetornos(0)("xNome"))
        End Using
    End Sub

    <Fact>
    Public Sub CnpjNaoCadastradoGravaARejeicao()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb, Cenario.CertificadoValido)
            Cenario.Insere(lDb, "ForcliConsultaCadastro", "Controle", 1, "Filial", 1, "Status", 0, "UF", "SP", "CNPJ", "11.222.333/0001-81")

            Call New ConsultaCadastro(New Commander, lDb).Processa()

            Dim lConsulta = Consulta(lDb, 1)
            ' A rejection is expected at Status 2, with Mensagem formatted as "cStat - text" and
            ' no infCad rows.
            Assert.Equal(2L, lConsulta("Status"))
            Assert.Equal(259L, lConsulta("cStat"))
            Assert.Equal("259 - Rejeicao: CNPJ da consulta nao cadastrado como contribuinte na UF", lConsulta("Mensagem"))
            Assert.Empty(Retornos(lDb, 1))
        End Using
    End Sub

End Class

' The tax-classification tables filled from the JSON, at most once a day.
Public Class ClassTribTests

    ''' <summary>
    ''' Returns the first field of the first row, so it serves both COUNT(*) and single-column
    ''' lookups.
    ''' </summary>
    Private Shared Function Valor(byDb As Connection, bySQL As String) As Object
        Dim lConsulta As New Recordset
        lConsulta.Open(bySQL, byDb)
        Return lConsulta(0)
    End Function

    <Fact>
    Public Sub PassagemPreencheAsTabelasEOutraNoMesmoDiaNaoBaixaDeNovo()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lCommander As New Commander
            Cenario.Filial(lDb, Cenario.CertificadoValido)
            ' One ClassTrib and one Commander are reused over the three passes, so each pass sees
            ' the entries the earlier passes saved.
            Dim lClassTrib As New ClassTrib(lDb, lCommander)

            lClassTrib.Processa()
            ' The JSON yields 3 CST rows and 4 classification rows; ind_RedAliq, pRedIBS, CST and
            ' indCTe are then spot-checked on single codes.
            Assert.Equal(3L, Valor(lDb, "SELECT COUNT(*) FROM TabelaCST_IBS_CBS"))
            Assert.Equal(1L, Valor(lDb, "SELECT ind_RedAliq FROM TabelaCST_IBS_CBS WHERE Codigo = '200'"))
            Assert.Equal(4L, Valor(lDb, "SELECT COUNT(*) FROM TabelaClassTribImposto"))
            Assert.Equal(60L, Valor(lDb, "SELECT pRedIBS FROM TabelaClassTribImposto WHERE Codigo = '200034'"))
            Assert.Equal("200", Valor(lDb, "SELECT CST FROM TabelaClassTribImposto WHERE Codigo = '200034'"))
            Assert.Equal(0L, Valor(lDb, "SELECT indCTe FROM TabelaClassTribImposto WHERE Codigo = '200034'"))

            ' The first pass finds no stored copy to compare with; the second finds the same JSON and
            ' marks the day, after which no pass that day downloads, even with the copy gone.
            lClassTrib.Processa()
            ' After the second pass the day is recorded under ClassTribDownloadJSON as yyyy-MM-dd.
            Assert.Equal(Format(Today, "yyyy-MM-dd"), lCommander.BuscaEntradaPadrao("ClassTribDownloadJSON", lDb))
            ' A local edit plus a cleared stored copy: if the third pass refilled the tables, Nome
            ' would no longer read ALTERADO.
            lDb.Execute("UPDATE TabelaClassTribImposto SET Nome = 'ALTERADO' WHERE Codigo = '200034'")
            lCommander.GravaEntradaPadrao("RegraFiscalJSONclasstrib", "", lDb)
            lClassTrib.Processa()
            Assert.Equal("ALTERADO", Valor(lDb, "SELECT Nome FROM TabelaClassTribImposto WHERE Codigo = '200034'"))
        End Using
    End Sub

End Class
