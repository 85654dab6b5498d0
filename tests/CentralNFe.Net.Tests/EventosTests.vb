Imports CentralDranolix.Net
Imports CentralNFe.Net

' Lot results, cancellation, number voiding and correction letter, each from the state that
' selects it to the one the code records.
Public Class EventosTests

    ''' <summary>A branch and one NF-e (Controle 100) authorised by a pass.</summary>
    Private Shared Function NotaAutorizada(byDb As Connection) As NFE
        ' Later tests start from this asserted state. They reuse the returned instance for their
        ' next pass.
        Cenario.Filial(byDb, Cenario.CertificadoValido)
        Cenario.Venda(byDb, 100, 55, Cenario.ProximaNota())
        Dim lNFe As New NFE(New Commander, byDb)
        lNFe.Processa()
        Assert.Equal(3L, Cenario.Nota(byDb, 100)("Status"))
        Return lNFe
    End Function

    <Fact>
    Public Sub CancelamentoAceitoCancelaAVenda()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lNFe = NotaAutorizada(lDb)
            Cenario.Altera(lDb, "MovimentoNFE", "Controle = 100", "StatusCancelar", 1, "MotivoCancelar", "Cancelamento por erro na digitacao do pedido")

            ' The same instance runs a second pass, which picks up the cancellation that
            ' StatusCancelar 1 requests.
            lNFe.Processa()

            Dim lNota = Cenario.Nota(lDb, 100)
            Assert.Equal(4L, lNota("StatusCancelar"))
            Assert.Equal(15, CStr(lNota("ProtocoloCancelar")).Length)
            Dim lXML As New Recordset
            lXML.Open("SELECT XMLDistribuicaoCancelamento FROM NFE..NFE WHERE Controle = 100", lDb)
            Assert.Contains("<tpEvento>110111</tpEvento>", lXML("XMLDistribuicaoCancelamento"))
            Assert.Contains("<cStat>135</cStat>", lXML("XMLDistribuicaoCancelamento"))
        End Using
    End Sub

    <Fact>
    Public Sub CancelamentoDeChaveDesconhecidaFicaComErro()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb, Cenario.CertificadoValido)
            ' The row is inserted already at Status 3 with a key and protocol that no pass
            ' produced, so the service has no record of the key.
            Cenario.Insere(lDb, "MovimentoNFE", "Controle", 300, "Servico", 0, "Status", 3, "StatusCancelar", 1, "FilialNFE", 1, "ModeloNFe", 55, "Versao", "4.00",
                           "Ambiente", 2, "tpEmis", 1, "Chave", "35261212345678000195550010000009991000009990", "Protocolo", 135260000009999L,
                           "MotivoCancelar", "Cancelamento de nota que o servico nao conhece")

            Call New NFE(New Commander, lDb).Processa()

            Dim lNota = Cenario.Nota(lDb, 300)
            Assert.Equal(2L, lNota("StatusCancelar"))
            Assert.Contains("Erro cancelando NF-e", lNota("MensagemErro"))
        End Using
    End Sub

    <Fact>
    Public Sub ReciboDeLoteAssincronoEResolvidoParaAutorizada()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb, Cenario.CertificadoValido)
            Cenario.Venda(lDb, 100, 55, Cenario.ProximaNota())
            Dim lNFe As New NFE(New Commander, lDb)
            ' The note is built and stored, but the service does not answer the synchronous send.
            Sefaz.ForaDoAr(AddressOf lNFe.Processa)
            Assert.Equal(5L, Cenario.Nota(lDb, 100)("Status"))

            ' A host sends the stored note again in an asynchronous lot, then a pass reads the receipt.
            Dim lXML As New Recordset, lFilial As New Recordset
            lXML.Open("SELECT XML FROM NFE..NFE WHERE Controle = 100", lDb)
            lFilial.Open("SELECT * FROM CRP0001..Filial WHERE Codigo = 1", lDb)
            Dim lEnvio As New Xml.XmlDocument
            ' The stored note is wrapped in a lot with indSinc 0 and idLote 100.
            lEnvio.LoadXml("<enviNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00""><idLote>100</idLote><indSinc>0</indSinc>" & lXML("XML") & "</enviNFe>")
            lNFe.NFeAutorizacao4(lFilial, lEnvio, 100, "4.00", 2, "55", 1, 100)
            Assert.Equal(1L, Cenario.Nota(lDb, 100)("Status"))
            Assert.Equal(15, CStr(Cenario.Nota(lDb, 100)("Recibo")).Length)

            ' The next pass takes Status 1 and its receipt, then records Status 3 and a
            ' 15-character protocol.
            lNFe.Processa()
            Dim lNota = Cenario.Nota(lDb, 100)
            Assert.Equal(3L, lNota("Status"))
            Assert.Equal(15, CStr(lNota("Protocolo")).Length)
        End Using
    End Sub

    <Fact>
    Public Sub InutilizacaoDeNumeroLivreEHomologadaEDeNumeroUsadoRecusada()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            NotaAutorizada(lDb)
            ' The third number's reason holds an ampersand, which goes into the request escaped.
            Dim lNumeros = {Cenario.ProximaNota(), CLng(Cenario.Nota(lDb, 100)("NotaNFE")), Cenario.ProximaNota()}
            Dim lMotivos = {"Numeracao pulada por falha no sistema", "Numeracao pulada por falha no sistema", "Numeracao pulada por falha de rede & energia"}
            For i = 0 To 2
                Dim lNumero = lNumeros(i)
                ' Rows 1000 to 1002 are created at Status 7, each with its own reason in
                ' MotivoCancelar.
                Cenario.Insere(lDb, "MovimentoNFE", "Controle", 1000 + i, "Servico", 0, "Status", 7, "StatusCancelar", 0, "FilialNFE", 1, "ModeloNFe", 55, "Versao", "4.00",
                               "Ambiente", 2, "tpEmis", 1, "NotaNFE", lNumero, "SerieNFE", "1", "DataNFE", Today, "MotivoCancelar", lMotivos(i))
            Next

            Call New NFE(New Commander, lDb).Processa()

            Dim lLivre = Cenario.Nota(lDb, 1000)
            Assert.Equal(7L, lLivre("StatusCancelar"))
            Assert.Equal(15, CStr(lLivre("ProtocoloInutilizar")).Length)
            Dim lUsado = Cenario.Nota(lDb, 1001)
            Assert.Equal(2L, lUsado("StatusCancelar"))
            Assert.Contains("241", lUsado("MensagemErro"))
            Dim lComEComercial = Cenario.Nota(lDb, 1002)
            Assert.True(7L.Equals(lComEComercial("StatusCancelar")), CStr(lComEComercial("MensagemErro")))
            ' Only the two accepted voidings write a -Inut.xml file. The refused one writes none.
            Assert.Equal(2, Directory.GetFiles(lAmbiente.Caminho, "*-Inut.xml", SearchOption.AllDirectories).Length)
        End Using
    End Sub

    <Fact>
    Public Sub CartaDeCorrecaoERegistradaComProtocolo()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lNFe = NotaAutorizada(lDb)
            Dim lChave As String = Cenario.Nota(lDb, 100)("Chave")
            ' The correction letter starts at StatusEvento 1 with sequence 1, against the
            ' authorised note's key.
            Cenario.Insere(lDb, "MovimentoCCe", "ChaveEvento", lChave, "SequenciaEvento", 1, "TipoEvento", "110110", "VersaoEvento", "1.00",
                           "DescricaoEvento", "Carta de Correcao", "xCorrecao", "Corrige a especie dos volumes para caixa",
                           "xCondUso", "A Carta de Correcao e disciplinada pelo paragrafo 1o-A do art. 7o do Convenio S/N", "DataEvento", Now, "StatusEvento", 1)

            lNFe.Processa()

            Dim lCCe As New Recordset
            lCCe.Open("SELECT StatusEvento, ProtocoloEvento, XMLDistribuicao FROM MovimentoCCe", lDb)
            Assert.Equal(3L, lCCe("StatusEvento"))
            Assert.Equal(15, CStr(lCCe("ProtocoloEvento")).Length)
            ' The pattern allows other attributes before versao in the procEventoNFe element.
            Assert.Matches("<procEventoNFe[^>]* versao=""1.00""", lCCe("XMLDistribuicao"))
            Assert.Single(Directory.GetFiles(lAmbiente.Caminho, lChave & "-CCe.xml", SearchOption.AllDirectories))
        End Using
    End Sub

End Class
