Imports CentralDranolix.Net
Imports CentralNFe.Net

' The label of the builder path (ProcessarNovo), one A6 per sheet or two per A4 landscape.
Public Class EtiquetaTests

    ''' <summary>
    ''' The PDF is produced by ProcessarNovo. The path returned is built from the key in the fixture
    ''' XML, in the same folder as nota.pdf.
    ''' </summary>
    Private Shared Function Etiqueta(byAmbiente As Ambiente, byMeiaFolha As Boolean) As String
        Dim lDb As New Connection
        Dim lCommander As New Commander
        Cenario.Filial(lDb)
        ' For the half-sheet layout, both entries are set before the label is built.
        If byMeiaFolha Then lCommander.GravaEntradaPadrao("NFEImpressaoModoMeiaFolha", "1", lDb)
        If byMeiaFolha Then lCommander.GravaEntradaPadrao("NFEImpressaoAdicionaItens", "1", lDb)
        Dim lNota = Pdf.NotaEProtocolo("nfe55-autorizada.xml")

        ' The two elements from NotaEProtocolo are passed as the note and the protocol.
        Call New PDFNFeEtiqueta(lCommander, lDb).ProcessarNovo(Path.Combine(byAmbiente.Pasta, "nota.pdf"), Path.Combine(byAmbiente.Caminho, "nfe"),
                                                               lNota(0), lNota(1), Path.Combine(byAmbiente.Caminho, "NFE", "logotipo1.jpg"), 1, 0)
        Return Path.Combine(byAmbiente.Pasta, "35261212345678000195550010000001241000001244_etiqueta.pdf")
    End Function

    <Fact>
    Public Sub EtiquetaA6TrazChaveProtocoloEmitenteEDestinatario()
        Using lAmbiente As New Ambiente
            Dim lArquivo = Etiqueta(lAmbiente, False)

            ' A page of 297 x 420 points is A6 (105 × 148 mm) at 72 points per inch.
            Assert.Contains("Page size:       297 x 420 pts", Pdf.Info(lArquivo))
            Dim lTexto = Pdf.Texto(lArquivo)
            For Each lParte In {"35261212345678000195550010000001241000001244", "135260000001244", "EMPRESA TESTE LTDA", "CLIENTE DESTINO COMERCIO LTDA"}
                Assert.Contains(lParte, lTexto)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub EtiquetaMeiaFolhaImprimeDuasNaFolhaA4Deitada()
        Using lAmbiente As New Ambiente
            Dim lArquivo = Etiqueta(lAmbiente, True)

            ' A4 with the width larger than the height is the landscape sheet.
            Assert.Contains("Page size:       842 x 595 pts (A4)", Pdf.Info(lArquivo))
            Dim lTexto = Pdf.Texto(lArquivo)
            ' Splitting on a name gives one piece more than its occurrences. For example, two
            ' occurrences give three pieces, and 3 − 1 = 2.
            Assert.Equal(2, lTexto.Split({"CLIENTE DESTINO COMERCIO LTDA"}, StringSplitOptions.None).Length - 1)
            ' With the items box, each label shows the recipient's details once, then the total.
            Assert.Equal(2, lTexto.Split({"CNPJ/CPF:"}, StringSplitOptions.None).Length - 1)
            Assert.Contains("Valor Total", lTexto)
            Assert.Contains("35261212345678000195550010000001241000001244", lTexto)
        End Using
    End Sub

End Class
