Imports CentralDranolix.Net
Imports CentralNFe.Net

' A pass of NFE.Processa writes the DANFE, the label and the CC-e PDF of an authorised
' NF-e with DANFE = 1, through SalvarPDF → SalvarNFE → PDFNFe, as the host's program does.
Public Class DanfeTests

    ''' <summary>
    ''' The key contains the branch CNPJ digits 12345678000195 and matches the NotaNFE 124 written
    ''' below.
    ''' </summary>
    Private Const Chave As String = "35261212345678000195550010000001241000001244"

    ''' <summary>
    ''' A byProtocolo of Nothing builds a retConsReciNFe around the sample's protocol; an empty
    ''' string is kept as it is, which leaves the note with no protocol.
    ''' </summary>
    Private Shared Sub NotaAutorizada(byDb As Connection, byProtocolo As String)
        Dim lNota = Pdf.NotaEProtocolo("nfe55-autorizada.xml")
        ' No certificate is passed; rendering the PDFs needs only the stored XMLs.
        Cenario.Filial(byDb)
        Cenario.Insere(byDb, "Movimento", "Controle", 124, "Filial", 1, "Nivel", 0, "Nota", 124)
        ' Status 3 with DANFE 1 selects the note for PDF output; the December 2026 DataNFE
        ' produces the 2026-12 folder that Pasta expects.
        Cenario.Insere(byDb, "MovimentoNFE", "Controle", 124, "Servico", 0, "Status", 3, "StatusCancelar", 0, "FilialNFE", 1, "ModeloNFe", 55,
                       "Chave", Chave, "Versao", "4.00", "NotaNFE", 124, "DataNFE", New Date(2026, 12, 15), "DANFE", 1)
        Cenario.Insere(byDb, "NFE..NFE", "Controle", 124, "XML", lNota(0),
                       "retConsReciNFe", If(byProtocolo, "<retConsReciNFe versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe""><cStat>104</cStat>" & lNota(1) & "</retConsReciNFe>"))
        ' The CC-e row shares the key, and its cce55.xml is the source of the -CCe.pdf.
        Cenario.Insere(byDb, "MovimentoCCe", "ChaveEvento", Chave, "SequenciaEvento", 1, "TipoEvento", "110110", "StatusEvento", 3,
                       "XMLDistribuicao", File.ReadAllText(Path.Combine(Pdf.Dados, "cce55.xml")))
    End Sub

    Private Shared Function Pasta(byAmbiente As Ambiente) As String
        ' The path is the installation folder, then Repositorio, then the branch CNPJ digits, then
        ' the month yyyy-MM, then NF-e.
        Return Path.Combine(byAmbiente.Caminho, "Repositorio", "12345678000195", "2026-12", "NF-e")
    End Function

    <Fact>
    Public Sub PassagemSalvaDanfeEtiquetaECartaDeCorrecaoDaNotaAutorizada()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            NotaAutorizada(lDb, Nothing)

            Dim lNFe As New NFE(New Commander With {.IDTerminal = 0}, lDb)
            lNFe.Processa()

            Dim lDanfe = Pdf.Texto(Path.Combine(Pasta(lAmbiente), Chave & ".pdf"))
            ' The DANFE prints the key in groups of four digits.
            Assert.Contains("3526 1212 3456 7800 0195 5500 1000 0001 2410 0000 1244", lDanfe)
            Assert.Contains("135260000001244", lDanfe)
            Assert.Contains("CLIENTE DESTINO COMERCIO LTDA", lDanfe)
            For Each lItem In {"PARAFUSO SEXTAVADO ACO INOX 10MM", "FURADEIRA DE IMPACTO PROFISSIONAL", "LIVRO MANUAL DE FERRAMENTAS"}
                Assert.Contains(lItem, lDanfe)
            Next
            Assert.True(File.Exists(Path.Combine(Pasta(lAmbiente), Chave & "_etiqueta.pdf")))
            Assert.Contains("O numero do pedido do cliente informado nos dados adicionais e 4513", Pdf.Texto(Path.Combine(Pasta(lAmbiente), Chave & "-CCe.pdf")))

            Dim lMovimento As New Recordset
            lMovimento.Open("SELECT DANFE FROM MovimentoNFE WHERE Controle = 124", lDb)
            ' Once the PDFs are written DANFE moves from 1 to 3, and DOCE..PDF gets one row per
            ' document, read in Tipo order.
            Assert.Equal(3L, lMovimento("DANFE"))
            Dim lRegistros As New Recordset
            lRegistros.Open("SELECT Tipo FROM DOCE..PDF WHERE ControleOrigem = 124 ORDER BY Tipo", lDb)
            Assert.Equal("NF-e", lRegistros("Tipo"))
            lRegistros.MoveNext()
            Assert.Equal("NF-e CC-e", lRegistros("Tipo"))
        End Using
    End Sub

    <Fact>
    Public Sub NotaSemProtocoloNaoGeraDanfe()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            NotaAutorizada(lDb, "")

            Dim lNFe As New NFE(New Commander With {.IDTerminal = 0}, lDb)
            lNFe.Processa()

            Assert.False(File.Exists(Path.Combine(Pasta(lAmbiente), Chave & ".pdf")))
            Dim lMovimento As New Recordset
            lMovimento.Open("SELECT Status, MensagemErro FROM MovimentoNFE WHERE Controle = 124", lDb)
            ' Without a protocol the note ends at Status 5 with the message, and no DANFE file is
            ' written.
            Assert.Equal(5L, lMovimento("Status"))
            Assert.Contains("Protocolo de autorização não encontrado", lMovimento("MensagemErro"))
        End Using
    End Sub

    <Fact>
    Public Sub PDFNFeRecusaNotaSemProtocoloECartaSemCorrecao()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lNota = Pdf.NotaEProtocolo("nfe55-autorizada.xml")
            Dim lArquivo = Path.Combine(lAmbiente.Pasta, "danfe.pdf")
            Dim lSchema = Path.Combine(lAmbiente.Caminho, "nfe")

            ' Called directly with only the note XML and empty strings, Processar fails on the
            ' missing protocol; ProcessarCCe, given a protocol where a CC-e belongs, fails naming
            ' xCorrecao; neither leaves a danfe.pdf file behind.
            Dim lErro = Assert.ThrowsAny(Of Exception)(Sub() Call New PDFNFe(New Commander, lDb).Processar(lArquivo, lSchema, lNota(0), "", "", 0, 0))
            Assert.Contains("Protocolo de autorização não encontrado", lErro.Message)
            lErro = Assert.ThrowsAny(Of Exception)(Sub() Call New PDFNFe(New Commander, lDb).ProcessarCCe(lArquivo, lSchema, lNota(0), lNota(1)))
            Assert.Contains("xCorrecao", lErro.Message)
            Assert.Empty(Directory.GetFiles(lAmbiente.Pasta, "danfe.pdf*"))
        End Using
    End Sub

End Class
