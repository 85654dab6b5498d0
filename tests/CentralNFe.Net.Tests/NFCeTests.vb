Imports CentralDranolix.Net
Imports CentralNFe.Net

' rptNFCe2 — the NFC-e DANFE as PDF, a text slip, and a carnê printed through the print-page
' handler.
Public Class NFCeTests

    ''' <summary>
    ''' Fills the database with an authorised model-65 note under Controle 55. lNota(0) is the NFe
    ''' element and lNota(1) the protNFe element, as NotaEProtocolo returns them, and they go into
    ''' the XML and retConsSitNFe columns of the same Controle.
    ''' </summary>
    Private Shared Sub NFCeAutorizada(byDb As Connection)
        Dim lNota = Pdf.NotaEProtocolo("nfce65-autorizada.xml")
        Cenario.Filial(byDb)
        ' OperadorAlt 2 points to the Operador row inserted below, which is where the PDF's
        ' operator name comes from.
        Cenario.Insere(byDb, "MovimentoNFE", "Controle", 55, "Servico", 0, "Status", 3, "FilialNFE", 1, "ModeloNFe", 65, "Versao", "4.00",
                       "tpEmis", 1, "OperadorAlt", 2, "Terminal", 3)
        Cenario.Insere(byDb, "NFE..NFE", "Controle", 55, "XML", lNota(0), "retConsSitNFe", lNota(1))
        Cenario.Insere(byDb, "Operador", "Codigo", 2, "Nome", "CAIXA DOIS")
        Cenario.Insere(byDb, "CondicoesPgto", "Codigo", 1, "Nome", "DINHEIRO")
        ' 50 paid with 5.20 change leaves 44.80, which is the amount GerarPDFDaNFCeAutorizada
        ' looks for in the text.
        Cenario.Insere(byDb, "MovimentoCondicaoPgto", "ItemControle", 55, "CondicaoPgto", 1, "Valor", 50, "Troco", 5.2)
    End Sub

    <Fact>
    Public Sub GerarPDFDaNFCeAutorizada()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            NFCeAutorizada(lDb)
            Dim lArquivo = Path.Combine(lAmbiente.Pasta, "nfce.pdf")

            ' The Controle 55 created by NFCeAutorizada is passed both to the constructor and to
            ' GerarPDF. The test expects True and then a readable file at lArquivo.
            Assert.True(New rptNFCe2(New Commander, lDb, "GERAL.DBO", "", 55).GerarPDF(lArquivo, 55))

            ' The assertions run on pdftotext's output, so they check the text a reader of the PDF
            ' would see. This includes accented words such as "Autorização", which Executa decodes
            ' as UTF-8.
            Dim lTexto = Pdf.Texto(lArquivo)
            For Each lParte In {"CAFE TORRADO E MOIDO 500G", "ACUCAR REFINADO 1KG", "44,80", "DINHEIRO", "CONSUMIDOR CPF 123.456.789-09",
                                "Protocolo de Autorização: 135260000000551", "EMITIDA EM AMBIENTE DE HOMOLOGAÇÃO"}
                Assert.Contains(lParte, lTexto)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub GerarPDFDeNFCeConsultadaSemAutorizacaoNoPrazo()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            NFCeAutorizada(lDb)
            ' The situation return says 150 (authorised late) and there is no lot return.
            Dim lRetorno As New Recordset
            lRetorno.Open("SELECT retConsSitNFe FROM NFE..NFE WHERE Controle = 55", lDb)
            ' VB's Replace rewrites every "<cStat>100</cStat>" in the stored return to 150. If the
            ' stored text lacks that exact tag, the value stays 100 and the late-authorisation
            ' case is not exercised.
            Cenario.Altera(lDb, "NFE..NFE", "Controle = 55", "retConsSitNFe", Replace(lRetorno("retConsSitNFe"), "<cStat>100</cStat>", "<cStat>150</cStat>"))
            Dim lArquivo = Path.Combine(lAmbiente.Pasta, "nfce.pdf")

            ' A late authorisation with no lot return must still produce the DANFE, and the item
            ' text must still be in it.
            Assert.True(New rptNFCe2(New Commander, lDb, "GERAL.DBO", "", 55).GerarPDF(lArquivo, 55))
            Assert.Contains("CAFE TORRADO E MOIDO 500G", Pdf.Texto(lArquivo))
        End Using
    End Sub

    <Fact>
    Public Sub GerarPDFSemXmlDaNotaFalha()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            ' There is no branch, no NFE..NFE row and no XML, only the MovimentoNFE row. ThrowsAny
            ' passes for an exception of any type.
            Cenario.Insere(lDb, "MovimentoNFE", "Controle", 56, "Servico", 0, "FilialNFE", 1, "ModeloNFe", 65, "Versao", "4.00")

            Assert.ThrowsAny(Of Exception)(Function() New rptNFCe2(New Commander, lDb, "GERAL.DBO", "", 56).GerarPDF(Path.Combine(lAmbiente.Pasta, "nfce.pdf"), 56))
        End Using
    End Sub

    <Fact>
    Public Sub GerarPDFTextoImprimeCabecalhoTituloETexto()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb)
            Dim lArquivo = Path.Combine(lAmbiente.Pasta, "texto.pdf")

            ' The constructor gets Controle 0 because no note is involved. The text carries a
            ' CRLF, and each of its two lines is asserted on its own. The operator code 2 and name
            ' "CAIXA DOIS" must come out together as "Operador: 2 - CAIXA DOIS".
            Assert.True(New rptNFCe2(New Commander, lDb, "GERAL.DBO", "", 0).GerarPDFTexto(lArquivo, 1, "VALOR: R$ 150,00" & vbCrLf & "RESPONSAVEL: JOAO", "SUPRIMENTO", False, 2, "CAIXA DOIS", 3))

            Dim lTexto = Pdf.Texto(lArquivo)
            For Each lParte In {"EMPRESA TESTE LTDA", "SUPRIMENTO", "VALOR: R$ 150,00", "RESPONSAVEL: JOAO", "Operador: 2 - CAIXA DOIS"}
                Assert.Contains(lParte, lTexto)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CarneImprimeCadaParcelaComSeuCodigoDeBarras()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb)
            Cenario.Insere(lDb, "Forcli", "Codigo", 7, "Nome", "CLIENTE CARNE", "TipoDocumento", 2, "Documento", "123.456.789-09")
            ' Title 900 has two parcels of 100 each, adding up to its ValorTitulo of 200.
            Cenario.Insere(lDb, "CRP0001..Titulo", "Controle", 900, "ControleNota", 0, "Titulo", 4512, "Filial", 1, "Serie", "A", "Parcelas", 2, "ValorTitulo", 200, "Forcli", 7)
            Cenario.Insere(lDb, "CRP0001..TipoContas", "Codigo", 2, "Nome", "CARNE LOJA", "TipoAcao", 1, "Grupo", 1, "SomaDuplicata", 1)
            For lParcela = 1 To 2
                ' The parcel Controles are 901 and 902, the exact values the barcodes must decode
                ' to. Tipo 2 is the TipoContas row inserted just above.
                Cenario.Insere(lDb, "CRP0001..TituloParcelas", "Controle", 900 + lParcela, "ControleTitulo", 900, "Parcela", lParcela, "Valor", 100,
                               "Data", New Date(2026, 12, 15), "DataVcto", New Date(2027, lParcela, 15), "Tipo", 2)
            Next
            Dim lCommander As New Commander
            ' The setting is written through the same Commander that is handed to the report.
            lCommander.GravaEntradaPadrao("TerminalPDVImprimirBarraParcelamento", "1", lDb)
            Dim lRelatorio As New rptNFCe2(lCommander, lDb, "GERAL.DBO", "", 0)

            ' Title 999 does not exist, so the method returns False. Title 900 does exist, so it
            ' returns True, and that second call leaves the report ready for the print-page
            ' handler below.
            Assert.False(lRelatorio.ImprimirCarne(285, 999, 0, 0, "", 0, 1100))
            Assert.True(lRelatorio.ImprimirCarne(285, 900, 0, 0, "", 0, 1100))

            ' The page a printer would get, drawn on an image.
            Using lPagina As New Drawing.Bitmap(300, 1100), lGrafico = Drawing.Graphics.FromImage(lPagina)
                lGrafico.Clear(Drawing.Color.White)
                ' The margin and page bounds both cover the whole 300x1100 bitmap. Calling the
                ' handler directly with a Nothing sender draws the page onto lPagina, with no
                ' printer involved.
                Dim lEvento As New Drawing.Printing.PrintPageEventArgs(lGrafico, New Drawing.Rectangle(0, 0, 300, 1100), New Drawing.Rectangle(0, 0, 300, 1100), Nothing)
                lRelatorio.rptNFCe(Nothing, lEvento)

                ' Both parcels must fit on this one page, so no further page is requested.
                Assert.False(lEvento.HasMorePages)
                Dim lLeitor As New ZXing.BarcodeReader
                lLeitor.Options.PossibleFormats = {ZXing.BarcodeFormat.CODE_128}
                lLeitor.Options.TryHarder = True
                ' The decoded texts are sorted before comparing, so the assertion does not depend
                ' on the order in which ZXing finds the barcodes.
                Assert.Equal({"901", "902"}, lLeitor.DecodeMultiple(lPagina).Select(Function(r) r.Text).OrderBy(Function(t) t))
            End Using
        End Using
    End Sub

End Class
