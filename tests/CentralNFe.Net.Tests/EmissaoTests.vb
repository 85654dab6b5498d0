Imports CentralDranolix.Net
Imports CentralNFe.Net

' A pending NF-e and NFC-e are built, signed, sent and authorised by one pass.
Public Class EmissaoTests

    <Fact>
    Public Sub PassagemAutorizaNFeENFCeGravaRepositorioEFilaGNRE()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lCommander As New Commander
            Cenario.Filial(lDb, Cenario.CertificadoValido)
            ' Both entries are set to "1" before the pass. With them set, the test expects a GNRE
            ' row for note 100.
            lCommander.GravaEntradaPadrao("NFEImpressaoGNREAutomatica", "1", lDb)
            lCommander.GravaEntradaPadrao("NFEImpressaoVerNotasST", "1", lDb)
            Cenario.Venda(lDb, 100, 55, Cenario.ProximaNota())
            ' This is model 65 with False as the last argument. The repository check below puts it
            ' under "NFC-e".
            Cenario.Venda(lDb, 200, 65, Cenario.ProximaNota(), False)
            ' The NF-e's first item also pays the selective tax (IS) beside IBS/CBS.
            Dim lItem As New Recordset
            ' This selects item 1 of sale 100. Its Controle becomes ControleDoItem for the tax
            ' rows.
            lItem.Open("SELECT Controle FROM MovimentoItem WHERE ItemControle = 100 AND Item = 1", lDb)
            ' These are the lookup rows for CST "000" and class "000001", which the item tax rows
            ' reference.
            Cenario.Insere(lDb, "TabelaCST_IBS_CBS", "Codigo", "000", "ind_gIBSCBS", 1)
            Cenario.Insere(lDb, "TabelaClassTribImposto", "Codigo", "000001", "CST", "000", "ind_gTribRegular", 0)
            ' Each array holds the tax name, rate and value on a base of 20. For example, 20 × 2.5
            ' / 100 = 0.50 for IS and 20 × 0.9 / 100 = 0.18 for CBS.
            For Each lTributo In {New Object() {"IS", 2.5, 0.5}, New Object() {"CBS", 0.9, 0.18}}
                Cenario.Insere(lDb, "MovimentoItemTributo", "ControleDoItem", lItem("Controle"), "Tributo", lTributo(0), "CST", "000", "cClassTrib", "000001",
                               "vBC", 20, "pAliq", lTributo(1), "pAliqUnidade", 0, "vTributo", lTributo(2))
            Next
            ' The totals row repeats the item figures: vIBS 0, vCBS 0.18 and vIS 0.5.
            Cenario.Insere(lDb, "MovimentoTributo", "ItemControle", 100, "GrupoTributo", "IBSCBS", "vBC", 20, "vIBS", 0, "vCBS", 0.18, "vIS", 0.5)

            Dim lNFe As New NFE(lCommander, lDb)
            lNFe.Processa()
            lNFe.Processa()

            For Each lControle In {100L, 200L}
                Dim lNota = Cenario.Nota(lDb, lControle)
                ' Equals is used instead of Assert.Equal so that a failure shows MensagemErro. The
                ' 3L literal matches a Long field.
                Assert.True(3L.Equals(lNota("Status")), CStr(lNota("MensagemErro")))
                Assert.Equal(15, CStr(lNota("Protocolo")).Length)
                Dim lPasta = Path.Combine(lAmbiente.Caminho, "Repositorio", "12345678000195", Format(lNota("DataNFE"), "yyyy-MM"), If(lControle = 100, "NF-e", "NFC-e"))
                Dim lXML = File.ReadAllText(Path.Combine(lPasta, lNota("Chave") & ".xml"))
                Assert.Contains("<nfeProc", lXML)
                Assert.Contains("<nProt>" & lNota("Protocolo") & "</nProt>", lXML)
                If lControle = 100 Then
                    ' The value 0.5 is written with two decimals, and the IS group comes directly
                    ' before IBSCBS.
                    Assert.Contains("<vIS>0.50</vIS></IS><IBSCBS>", lXML)
                    Assert.Contains("<ISTot><vIS>0.50</vIS></ISTot><IBSCBSTot><vBCIBSCBS>20.00</vBCIBSCBS>", lXML)
                End If
            Next

            Dim lGNRE As New Recordset
            lGNRE.Open("SELECT ControleOrigem FROM DOCE..GNRE", lDb)
            ' Only the first GNRE row is read, and it must point to note 100.
            Assert.Equal(100L, lGNRE("ControleOrigem"))
        End Using
    End Sub

    <Fact>
    Public Sub FilialComCertificadoVencidoDeixaAMensagemNaNota()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb, Cenario.CertificadoVencido)
            Cenario.Venda(lDb, 100, 55, Cenario.ProximaNota())

            Call New NFE(New Commander, lDb).Processa()

            Dim lNota = Cenario.Nota(lDb, 100)
            ' The certificate check leaves Status 2 and puts its message in MensagemErro.
            Assert.Equal(2L, lNota("Status"))
            Assert.Contains("CERTIFICADO VENCEU EM", lNota("MensagemErro"))
        End Using
    End Sub

    <Fact>
    Public Sub NotaAlteradaDepoisDeAssinadaERejeitadaPeloServico()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb, Cenario.CertificadoValido)
            Cenario.Venda(lDb, 100, 55, Cenario.ProximaNota())
            Dim lNFe As New NFE(New Commander, lDb)
            ' The first pass stores the signed XML of note 100 in NFE..NFE.
            lNFe.Processa()

            ' The signed note of the first sale, with a value changed, sent for a second sale.
            Dim lXML As New Recordset
            lXML.Open("SELECT XML FROM NFE..NFE WHERE Controle = 100", lDb)
            Dim lEnvio As New Xml.XmlDocument
            ' vProd is raised from 20.00 to 21.00 after signing, so the content no longer matches
            ' its signature. The note is then sent again as a synchronous lot (indSinc 1).
            lEnvio.LoadXml("<enviNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00""><idLote>300</idLote><indSinc>1</indSinc>" & Replace(lXML("XML"), "<vProd>20.00</vProd>", "<vProd>21.00</vProd>") & "</enviNFe>")
            ' Row 300 starts at Status 0 with a new number. The send writes its outcome to this
            ' row.
            Cenario.Insere(lDb, "MovimentoNFE", "Controle", 300, "Servico", 0, "Status", 0, "FilialNFE", 1, "ModeloNFe", 55, "Versao", "4.00", "Ambiente", 2, "tpEmis", 1, "NotaNFE", Cenario.ProximaNota())
            Dim lFilial As New Recordset, lNota As New Recordset
            lFilial.Open("SELECT * FROM CRP0001..Filial WHERE Codigo = 1", lDb)
            lNota.Open("SELECT * FROM MovimentoNFE WHERE Controle = 300", lDb)
            lNFe.NFeAutorizacaoSincrono4(lFilial, lEnvio, lNota)

            ' Requery refreshes the recordset to pick up what NFeAutorizacaoSincrono4 wrote to row
            ' 300.
            lNota.Requery()
            Assert.Equal(2L, lNota("Status"))
            Assert.Contains("297", lNota("MensagemErro"))
        End Using
    End Sub

End Class
