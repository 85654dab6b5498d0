Imports CentralDranolix.Net
Imports CentralNFe.Net

' An NFCom (model 62) issued, re-queried and cancelled through NFCom.Processa, with its
' XML and DANFE-COM in the repository; a note the service rejects keeps the service's message.
Public Class NFComTests

    ''' <summary>
    ''' The test branch (normal ICMS regime) and a pending NFCom, Controle 400, of two communication
    ''' services with ICMS CST 90 to a subscriber in Rio de Janeiro.
    ''' </summary>
    Private Shared Sub NFComPendente(byDb As Connection)
        ' Unlike the NFC-e scenario, the branch gets a valid certificate so the note can be
        ' signed.
        Cenario.Filial(byDb, Cenario.CertificadoValido)
        Cenario.Altera(byDb, "CRP0001..Filial", "Codigo = 1", "Enquadramento", 1)
        ' SP and RJ both go into Regiao 3, which is the region the Aliquota row below is keyed on.
        Cenario.Altera(byDb, "UFRegiao", "Estado = 'SP'", "Regiao", 3)
        Cenario.Insere(byDb, "UFRegiao", "Estado", "RJ", "CodigoIBGE", 33, "Regiao", 3)
        ' Cidade 2 is the city the subscriber's CodigoCidade points to. Its name and UF produce
        ' the "RIO DE JANEIRO / RJ" expected on the DANFE-COM.
        Cenario.Insere(byDb, "Cidade", "Codigo", 2, "Nome", "RIO DE JANEIRO", "UF", "RJ", "CodigoMunicipioFOL", 3304557)
        Cenario.Insere(byDb, "Forcli", "Codigo", 7, "Nome", "CLIENTE", "RazaoSocial", "CLIENTE DE TESTE LTDA", "TipoDocumento", 1, "Documento", "11.222.333/0001-81",
                       "IE", "", "Endereco", "AV B", "NumeroEndereco", "200", "EnderecoComplemento", "", "Bairro", "CENTRO", "CEP", "20040002", "UF", "RJ",
                       "CodigoCidade", 2, "TipoServicoNFCom", 1)
        ' The phone is tied to the subscriber through TabelaOrigem "Forcli" and Codigo 7.
        Cenario.Insere(byDb, "Telefone", "TabelaOrigem", "Forcli", "Codigo", 7, "DDD", "21", "Fone", "33334444")
        Cenario.Insere(byDb, "Aliquota", "Codigo", 1, "Regiao", 3, "ClassificacaoAliquota", 0, "FilialAliq", 0, "Tributario", "N")
        Cenario.Insere(byDb, "OperacoesFiscais", "Codigo", "5307", "NomeFiscal", "PRESTACAO DE SERVICO DE COMUNICACAO")
        ' The header totals match the two items. Products are 99.90 + 2×25 = 149.90, ICMS is 17.98
        ' + 9 = 26.98, PIS is 0.65 + 0.33 = 0.98 and COFINS is 3.00 + 1.50 = 4.50. Nota comes from
        ' ProximaNota, so each test gets a fresh number.
        Cenario.Insere(byDb, "Movimento", "Controle", 400, "Filial", 1, "Data", Today, "Nota", Cenario.ProximaNota(), "Serie", "1", "Natureza", "5307",
                       "Forcli", 7, "Origem", 1, "Nivel", 1, "Finalidade", 1, "NFSeSubstituida", 0, "CidadePrestacaoServico", 1, "NFComNumContrato", "CT-2026-01",
                       "NFComDtInicioContrato", Today, "BaseICMS", 149.9, "ValorICMS", 26.98, "ValorProdutos", 149.9, "ValorNota", 149.9, "TotalPIS", 0.98,
                       "TotalCOFINS", 4.5, "TotalCSLL", 0, "ValorServicos", 0, "ValorDesconto", 0, "ValorAcrescimo", 0, "ValorOutros", 0,
                       "ValorDiferencialAliqST", 0, "ValorINSS", 0, "ValorIR", 0, "RetidoPIS", 0, "RetidoCOFINS", 0, "RetidoCSLL", 0,
                       "Observacao1", "", "Observacao2", "", "RefAnoMes", "")
        ' Each array holds item, product code, name, NFCom classification, quantity, unit price,
        ' ICMS value, PIS value and COFINS value. For example, item 1 has ICMS 18% of 99.90 =
        ' 17.98.
        For Each lItem In {New Object() {1, 11, "INTERNET 100 MEGA", "0100101", 1, 99.9, 17.98, 0.65, 3.0}, New Object() {2, 12, "TELEFONE FIXO", "0100201", 2, 25, 9, 0.33, 1.5}}
            ' Item 1 gives 1×99.9 = 99.90 and item 2 gives 2×25 = 50.00. That 50.00 is the vBC and
            ' vProd the tests later look for or tamper with.
            Dim lTotal As Double = lItem(4) * lItem(5)
            Cenario.Insere(byDb, "Produto", "Codigo", lItem(1), "Nome", lItem(2), "NomeNota", lItem(2), "OrigemICMS", 0, "ClassificacaoNFCom", lItem(3))
            ' lTotal serves as the base for ICMS, PIS and COFINS alike. Its rates (18, 0.65, 3)
            ' explain the precomputed values in the array.
            Cenario.Insere(byDb, "MovimentoItem", "ItemControle", 400, "Item", lItem(0), "Produto", lItem(1), "Descricao", lItem(2), "UN", "UN", "NaturezaItem", "5307",
                           "CodAliq", 1, "Quantidade", lItem(4), "ValorUnitario", lItem(5), "TotalItem", lTotal, "TributacaoICMS", 90, "baseICM", lTotal, "aliqicm", 18,
                           "ValorICM", lItem(6), "CSTpis", "01", "basepis", lTotal, "PercPIS", 0.65, "ValorPIS", lItem(7), "CSTCofins", "01", "BaseCofins", lTotal,
                           "PercCOFINS", 3, "ValorCOFINS", lItem(8), "QuantidadeCaixa", 0, "ValorUnitarioAux", 0, "valordesconto", 0, "ValorDescontoRateio", 0,
                           "ValorAcrescimoRateio", 0, "ValorOutrosItem", 0, "ValorDiferencialAliqSTitem", 0, "AliqICMRED", 0)
        Next
        ' This MovimentoNFE row, model 62 starting at Status 0, is what a pass of NFCom.Processa
        ' picks up for Controle 400.
        Cenario.Insere(byDb, "MovimentoNFE", "Controle", 400, "Servico", 2, "Status", 0, "StatusCancelar", 0, "FilialNFE", 1, "ModeloNFe", 62, "Versao", "1.00",
                       "Ambiente", 2, "tpEmis", 1, "Terminal", 1)
    End Sub

    ''' <summary>
    ''' Arquivo builds Caminho\Repositorio\&lt;branch CNPJ digits&gt;\&lt;DataNFE as
    ''' yyyy-MM&gt;\NFCom\&lt;Chave&gt;&lt;extension&gt;. Because it reads DataNFE and Chave from
    ''' the row, it can only be called after a pass has filled them.
    ''' </summary>
    Private Shared Function Arquivo(byAmbiente As Ambiente, byNota As Recordset, byExtensao As String) As String
        Return Path.Combine(byAmbiente.Caminho, "Repositorio", "12345678000195", Format(byNota("DataNFE"), "yyyy-MM"), "NFCom", byNota("Chave") & byExtensao)
    End Function

    <Fact>
    Public Sub PassagemAutorizaNFComGravaXMLEDanfeCom()
        ' Ativa starts the local service only once per run, so every test calls it before any
        ' Processa.
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            NFComPendente(lDb)
            ' CST 00 is stored as TributacaoICMS 0, and the item keeps its CFOP and ICMS.
            Cenario.Altera(lDb, "MovimentoItem", "ItemControle = 400 AND Item = 2", "TributacaoICMS", 0)
            ' Its FCP is kept beside the item, in MovimentoItemAux.
            Dim lItem As New Recordset
            ' MovimentoItemAux is linked through the item's own Controle, not through ItemControle
            ' and Item, so that value is read first.
            lItem.Open("SELECT Controle FROM MovimentoItem WHERE ItemControle = 400 AND Item = 2", lDb)
            ' pFCP 2% of item 2's base of 50 gives vFCP 1.00, which matches the ICMS00 group
            ' expected below.
            Cenario.Insere(lDb, "MovimentoItemAux", "ControleDoItem", lItem("Controle"), "pFCP", 2, "vFCP", 1)

            Call New NFCom(New Commander, lDb).Processa()

            Dim lNota = Cenario.Nota(lDb, 400)
            ' Comparing with 3L.Equals keeps the Long column from failing against an Integer. When
            ' the assertion fails, MensagemErro is shown as the reason.
            Assert.True(3L.Equals(lNota("Status")), CStr(lNota("MensagemErro")))
            Assert.Equal(15, CStr(lNota("Protocolo")).Length)
            Assert.Equal(3L, lNota("DANFE"))
            Dim lXML = File.ReadAllText(Arquivo(lAmbiente, lNota, ".xml"))
            ' vBC 50.00 is 2×25, vICMS 9.00 is 18% of it, and the FCP values are the ones stored
            ' in MovimentoItemAux. The group also shows that TributacaoICMS 0 is written as CST
            ' 00.
            Assert.Contains("<ICMS00><CST>00</CST><vBC>50.00</vBC><pICMS>18.00</pICMS><vICMS>9.00</vICMS><pFCP>2.00</pFCP><vFCP>1.00</vFCP></ICMS00>", lXML)
            Assert.Contains("<NFComProc versao=""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfcom"">", lXML)
            Assert.Contains("<nProt>" & lNota("Protocolo") & "</nProt>", lXML)
            Dim lPDF = Pdf.Texto(Arquivo(lAmbiente, lNota, ".pdf"))
            ' The PDF uses comma decimals (17,98, 149,90, 26,98) where the XML uses points. The
            ' protocol asserted here is the same one found in the XML.
            For Each lTexto In {"DANFE-COM", "EMPRESA TESTE LTDA", "12.345.678/0001-95", "11.222.333/0001-81", "RIO DE JANEIRO / RJ", "CT-2026-01",
                                "INTERNET 100 MEGA", "TELEFONE FIXO", "0100201", "17,98", "149,90", "26,98", CStr(lNota("Protocolo"))}
                Assert.Contains(lTexto, lPDF)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub NotaPendenteEConsultadaNaDecimaQuintaPassagem()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            NFComPendente(lDb)
            Dim lNFCom As New NFCom(New Commander, lDb)
            lNFCom.Processa()
            ' The protocol of the first authorisation is kept so it can be compared after the
            ' re-query.
            Dim lProtocolo = Cenario.Nota(lDb, 400)("Protocolo")
            ' As if the answer had been lost: the note waits for the re-query with no protocol.
            Cenario.Altera(lDb, "MovimentoNFE", "Controle = 400", "Status", 5, "Protocolo", "")

            ' The same instance runs every pass. The first call plus these thirteen make fourteen,
            ' and the row must still be at Status 5 afterwards.
            For lPassagem = 2 To 14
                lNFCom.Processa()
            Next
            Assert.Equal(5L, Cenario.Nota(lDb, 400)("Status"))
            ' This fifteenth pass is the one expected to re-query and restore Status 3.
            lNFCom.Processa()

            Dim lNota = Cenario.Nota(lDb, 400)
            Assert.True(3L.Equals(lNota("Status")), CStr(lNota("MensagemErro")))
            Assert.Equal(CStr(lProtocolo), CStr(lNota("Protocolo")))
        End Using
    End Sub

    <Fact>
    Public Sub NotaPendenteQueOServicoNaoConheceVoltaParaEnvio()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            NFComPendente(lDb)
            ' Left waiting with a key the service never received (217 on the query).
            Cenario.Altera(lDb, "MovimentoNFE", "Controle = 400", "Status", 5, "Chave", "35261212345678000195620010000009991000009993")
            Dim lNFCom As New NFCom(New Commander, lDb)

            ' This is the same count of fifteen passes on one instance after which the re-query
            ' happens in the previous test.
            For lPassagem = 1 To 15
                lNFCom.Processa()
            Next

            Dim lNota = Cenario.Nota(lDb, 400)
            ' The note ends with the query's 217 message still in MensagemErro, and also at Status
            ' 3 with a new 15-character protocol. So after the refusal it was sent again and
            ' authorised.
            Assert.Contains("217 - Rejeicao: NFCom nao consta na base de dados da SEFAZ", lNota("MensagemErro"))
            Assert.True(3L.Equals(lNota("Status")), CStr(lNota("MensagemErro")))
            Assert.Equal(15, CStr(lNota("Protocolo")).Length)
        End Using
    End Sub

    <Fact>
    Public Sub CancelamentoRegistradoCancelaAVenda()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            NFComPendente(lDb)
            Dim lNFCom As New NFCom(New Commander, lDb)
            lNFCom.Processa()
            ' Cancellation is requested only after the first pass has authorised the note, and it
            ' is then handled by the same instance.
            Cenario.Altera(lDb, "MovimentoNFE", "Controle = 400", "StatusCancelar", 1, "MotivoCancelar", "Cancelamento por erro na digitacao do contrato", "DataHoraCancelar", Now)

            lNFCom.Processa()

            Dim lNota = Cenario.Nota(lDb, 400)
            ' NFCom expects StatusCancelar 4 here, while the NFS-e tests expect 3 after a
            ' cancellation.
            Assert.True(4L.Equals(lNota("StatusCancelar")), CStr(lNota("MensagemErro")))
            Assert.Equal(15, CStr(lNota("ProtocoloCancelar")).Length)
            ' Arquivo places the cancellation XML in the note's own folder, with "-Canc.xml" in
            ' place of the extension.
            Dim lCancelamento = File.ReadAllText(Arquivo(lAmbiente, lNota, "-Canc.xml"))
            Assert.Contains("<tpEvento>110111</tpEvento>", lCancelamento)
            Assert.Contains("<nProt>" & lNota("ProtocoloCancelar") & "</nProt>", lCancelamento)
        End Using
    End Sub

    <Fact>
    Public Sub NotaComBoletoAindaNaoGeradoNaoETransmitidaQuandoAConfiguracaoPedeOMovimentoBancario()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lCommander As New Commander
            NFComPendente(lDb)
            ' The setting goes through lCommander, the instance that is later given to NFCom.
            lCommander.GravaEntradaPadrao("AguardarMovtoBancoParaGerarNFCom", "1", lDb)
            Cenario.Insere(lDb, "TipoContasGeral", "Codigo", 1, "ImprimeBoleto", 1)
            Cenario.Insere(lDb, "CondicoesPgto", "Codigo", 1, "Nome", "BOLETO 30 DIAS", "TipoContas", 1)
            ' The chain runs Movimento.FormaPgto 1, then CondicoesPgto 1, then TipoContas 1, then
            ' ImprimeBoleto 1. No boleto row is inserted, so the boleto the setting waits for is
            ' never found.
            Cenario.Altera(lDb, "Movimento", "Controle = 400", "FormaPgto", 1)

            Call New NFCom(lCommander, lDb).Processa()

            Dim lNota = Cenario.Nota(lDb, 400)
            Assert.Equal(2L, lNota("Status"))
            Assert.Contains("Não foi possível localizar boleto gerado para NFCom.", lNota("MensagemErro"))
            ' The protocol may be either DBNull or an empty string; both mean the note was not
            ' transmitted.
            Assert.True(IsDBNull(lNota("Protocolo")) OrElse CStr(lNota("Protocolo")) = "")
        End Using
    End Sub

    <Fact>
    Public Sub NFComAlteradaDepoisDeAssinadaERejeitadaPeloServico()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            NFComPendente(lDb)
            Dim lNFCom As New NFCom(New Commander, lDb)
            ' This first pass authorises Controle 400, which leaves its signed XML in NFE..NFE for
            ' the tampering below.
            lNFCom.Processa()

            ' The signed note, with a value changed, sent for a second movement.
            Dim lXML As New Recordset
            lXML.Open("SELECT XML FROM NFE..NFE WHERE Controle = 400", lDb)
            Dim lEnvio As New Xml.XmlDocument
            ' Only item 2's vProd of 50.00 is changed, and it is changed after signing. That is
            ' why the service's 297 signature rejection is expected.
            lEnvio.LoadXml(Replace(lXML("XML"), "<vProd>50.00</vProd>", "<vProd>5.00</vProd>"))
            ' Controle 500 has a MovimentoNFE row and a fresh NotaNFE but no Movimento row.
            ' TransmiteNFCom is called directly with the branch, the altered document and this
            ' row.
            Cenario.Insere(lDb, "MovimentoNFE", "Controle", 500, "Servico", 2, "Status", 0, "FilialNFE", 1, "ModeloNFe", 62, "Versao", "1.00", "Ambiente", 2,
                           "tpEmis", 1, "NotaNFE", Cenario.ProximaNota())
            Dim lFilial As New Recordset, lNota As New Recordset
            lFilial.Open("SELECT * FROM CRP0001..Filial WHERE Codigo = 1", lDb)
            lNota.Open("SELECT * FROM MovimentoNFE WHERE Controle = 500", lDb)
            lNFCom.TransmiteNFCom(lFilial, lEnvio, lNota)

            ' Requery reloads the row so the assertions see what TransmiteNFCom stored.
            lNota.Requery()
            Assert.Equal(2L, lNota("Status"))
            Assert.Contains("297 - Rejeicao: Assinatura difere do calculado", lNota("MensagemErro"))
        End Using
    End Sub

End Class
