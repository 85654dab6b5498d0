Imports CentralDranolix.Net

''' <summary>
''' Rows the ERP writes before the library runs (branch, city, company), written through the data
''' layer the library uses.
''' </summary>
Public Module Cenario

    Public ReadOnly CertificadoValido As String = Convert.ToBase64String(File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dados", "certificado.pfx")))
    Public ReadOnly CertificadoVencido As String = Convert.ToBase64String(File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dados", "certificado-vencido.pfx")))

    Public Sub Insere(byDb As Connection, byTabela As String, ParamArray byCampos As Object())
        Dim lRegistro As New Recordset
        For i = 0 To byCampos.Length - 1 Step 2
            lRegistro.Add(byCampos(i), byCampos(i + 1))
        Next
        byDb.Execute(byTabela, lRegistro, 1)
    End Sub

    ''' <summary>A São Paulo branch on NF-e 4.00, homologation, with the given certificate.</summary>
    Public Sub Filial(byDb As Connection, Optional byCertificado As String = Nothing)
        Insere(byDb, "Empresa", "Codigo", 1)
        Insere(byDb, "UFRegiao", "Estado", "SP", "CodigoIBGE", 35)
        Insere(byDb, "Cidade", "Codigo", 1, "Nome", "SAO PAULO", "UF", "SP", "CodigoMunicipioFOL", 3550308)
        Insere(byDb, "CRP0001..Filial", "Codigo", 1, "Nome", "TESTE", "RazaoSocial", "EMPRESA TESTE LTDA", "TipoDocumento", 1,
               "Documento", "12.345.678/0001-95", "IE", "111222333444", "Endereco", "RUA A", "NumeroEndereco", "10", "Bairro", "CENTRO",
               "CodigoCidade", 1, "UF", "SP", "CEP", "01001000", "CodPais", 1058, "Fone", "1133334444", "Inativo", 0, "UsarNFe", 1,
               "VersaoNfe", "4.00", "AmbienteNFE", 2, "TpEmissao", 1, "CodigoRegimeTributario", 3, "FusoHorario", "-03:00",
               "CertificadoBase64", byCertificado, "CertificadoSenha", "1234")
    End Sub

End Module
