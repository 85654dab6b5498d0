Imports CentralDranolix.Net

''' <summary>
''' Rows the ERP writes before the library runs (branch, city, company), written through the data
''' layer the library uses.
''' </summary>
Public Module Cenario

    ''' <summary>
    ''' Both certificates are read as base64 from the Dados folder beside the test binaries, once,
    ''' when the module is first used; Filial stores the string in CertificadoBase64 with password
    ''' 1234.
    ''' </summary>
    Public ReadOnly CertificadoValido As String = Convert.ToBase64String(File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dados", "certificado.pfx")))
    Public ReadOnly CertificadoVencido As String = Convert.ToBase64String(File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dados", "certificado-vencido.pfx")))

    ''' <summary>
    ''' Shared by every test in the run and incremented before use, so the first ProximaNota returns
    ''' 1001 and the second returns 1002.
    ''' </summary>
    Private fNota As Long = 1000

    ' The stand-in keeps every note it authorised for the whole run, so each test sale takes a new number.
    Public Function ProximaNota() As Long
        fNota += 1
        Return fNota
    End Function

    ''' <summary>The MovimentoNFE row of a sale, as the library left it.</summary>
    Public Function Nota(byDb As Connection, byControle As Long) As Recordset
        Dim lNota As New Recordset
        lNota.Open("SELECT * FROM MovimentoNFE WHERE Controle = " & byControle, byDb)
        Return lNota
    End Function

    ''' <summary>
    ''' byCampos alternates field name and value, for example "Codigo", 1, "Nome", "X". An odd count
    ''' makes byCampos(i + 1) run past the end of the array.
    ''' </summary>
    Public Sub Insere(byDb As Connection, byTabela As String, ParamArray byCampos As Object())
        Dim lRegistro As New Recordset
        For i = 0 To byCampos.Length - 1 Step 2
            lRegistro.Add(byCampos(i), byCampos(i + 1))
        Next
        byDb.Execute(byTabela, lRegistro, 1)
    End Sub

    Public Sub Altera(byDb As Connection, byTabela As String, byOnde As String, ParamArray byCampos As Object())
        Dim lRegistro As New Recordset
        For i = 0 To byCampos.Length - 1 Step 2
            lRegistro.Add(byCampos(i), byCampos(i + 1))
        Next
        ' The SET text comes from lRegistro.Update and byOnde is inserted verbatim, so "1 = 1"
        ' changes every row of the table, as several tests do.
        byDb.Execute("UPDATE " & byTabela & " " & lRegistro.Update & " WHERE " & byOnde)
    End Sub

    ''' <summary>A São Paulo branch on NF-e 4.00, homologation, with the given certificate.</summary>
    Public Sub Filial(byDb As Connection, Optional byCertificado As String = Nothing)
        ' Filial fixes code 1 for the company, the city and the branch; Venda and the queue rows
        ' in the tests refer to these codes.
        Insere(byDb, "Empresa", "Codigo", 1)
        Insere(byDb, "UFRegiao", "Estado", "SP", "CodigoIBGE", 35)
        Insere(byDb, "Cidade", "Codigo", 1, "Nome", "SAO PAULO", "UF", "SP", "CodigoMunicipioFOL", 3550308)
        ' The branch document digits 12345678000195 reappear in the DANFE tests' key and
        ' repository folder.
        Insere(byDb, "CRP0001..Filial", "Codigo", 1, "Nome", "TESTE", "RazaoSocial", "EMPRESA TESTE LTDA", "TipoDocumento", 1,
               "Documento", "12.345.678/0001-95", "IE", "111222333444", "Endereco", "RUA A", "NumeroEndereco", "10", "Bairro", "CENTRO",
               "CodigoCidade", 1, "UF", "SP", "CEP", "01001000", "CodPais", 1058, "Fone", "1133334444", "Inativo", 0, "UsarNFe", 1,
               "VersaoNfe", "4.00", "AmbienteNFE", 2, "TpEmissao", 1, "CodigoRegimeTributario", 3, "FusoHorario", "-03:00",
               "CertificadoBase64", byCertificado, "CertificadoSenha", "1234", "NFCeTokenID", 1, "NFCeToken", "TOKEN-TESTE", "NFCeQRCodeVersao", "2.00")
    End Sub

    ''' <summary>
    ''' A pending sale of model byModelo to a customer in Rio de Janeiro (none for NFC-e): one item
    ''' with ICMS 00 and, when byComST, one with ICMS ST (CST 10). Returns its Controle.
    ''' </summary>
    Public Function Venda(byDb As Connection, byControle As Long, byModelo As Integer, byNota As Long, Optional byComST As Boolean = True) As Long
        ' Only model 55 gets the RJ customer and its CFOP row; other models use 5102 and Forcli 0.
        Dim lCFOP As String = If(byModelo = 55, "6102", "5102")
        If byModelo = 55 Then
            Insere(byDb, "UFRegiao", "Estado", "RJ", "CodigoIBGE", 33)
            Insere(byDb, "Cidade", "Codigo", 2, "Nome", "RIO DE JANEIRO", "UF", "RJ", "CodigoMunicipioFOL", 3304557)
            Insere(byDb, "Forcli", "Codigo", 7, "Nome", "CLIENTE", "RazaoSocial", "CLIENTE DE TESTE LTDA", "TipoDocumento", 1, "Documento", "11.222.333/0001-81",
                   "IE", "", "Endereco", "AV B", "NumeroEndereco", "200", "Bairro", "CENTRO", "CEP", "20040002", "UF", "RJ", "CodigoCidade", 2)
            Insere(byDb, "OperacoesFiscais", "Codigo", lCFOP, "NomeFiscal", "VENDA DE MERCADORIA")
        End If
        ' Product codes are derived from byControle, so sales with different Controle values do
        ' not collide.
        Insere(byDb, "Produto", "Codigo", byControle + 1, "Nome", "PRODUTO UM", "OrigemICMS", 0)
        Insere(byDb, "Produto", "Codigo", byControle + 2, "Nome", "PRODUTO DOIS", "OrigemICMS", 0)
        Insere(byDb, "Movimento", "Controle", byControle, "Filial", 1, "Data", Today, "Nota", byNota, "Serie", "1", "Natureza", lCFOP,
               "Forcli", If(byModelo = 55, 7, 0), "TipoFrete", 9, "Origem", 1, "Nivel", 1)
        ' The figures are consistent: 2 × 10 = 20; ICMS 12% of 20 = 2.4; PIS 1.65% = 0.33; COFINS
        ' 7.6% = 1.52.
        Insere(byDb, "MovimentoItem", "ItemControle", byControle, "Item", 1, "Produto", byControle + 1, "Descricao", "PRODUTO UM", "UN", "UN", "ncm", "22030000",
               "NaturezaItem", lCFOP, "Quantidade", 2, "ValorUnitario", 10, "TotalItem", 20, "TributacaoICMS", 0, "baseICM", 20, "aliqicm", 12, "ValorICM", 2.4,
               "CSTpis", "01", "basepis", 20, "PercPIS", 1.65, "ValorPIS", 0.33, "CSTCofins", "01", "BaseCofins", 20, "PercCOFINS", 7.6, "ValorCOFINS", 1.52)
        If byComST Then
            ' The ST item works out as follows: ICMS 12% of 5.5 = 0.66; ST base 5.5 × 1.40 (MVA
            ' 40) = 7.7; ST 20% of 7.7 = 1.54, minus 0.66 = 0.88.
            Insere(byDb, "MovimentoItem", "ItemControle", byControle, "Item", 2, "Produto", byControle + 2, "Descricao", "PRODUTO DOIS", "UN", "CX", "ncm", "22030000",
                   "NaturezaItem", lCFOP, "Quantidade", 1, "ValorUnitario", 5.5, "TotalItem", 5.5, "TributacaoICMS", 10, "baseICM", 5.5, "aliqicm", 12, "ValorICM", 0.66,
                   "baseicmssubst", 7.7, "PercICMSST", 20, "PercMVA", 40, "ValorICMSSubst", 0.88, "CSTpis", "07", "CSTCofins", "07")
        End If
        ' Status 0 leaves the sale pending; Terminal 1 matches the CENTRALNFE_TERMINAL value that
        ' Ambiente sets.
        Insere(byDb, "MovimentoNFE", "Controle", byControle, "Servico", 0, "Status", 0, "StatusCancelar", 0, "FilialNFE", 1, "ModeloNFe", byModelo, "Terminal", 1)
        Return byControle
    End Function

End Module
