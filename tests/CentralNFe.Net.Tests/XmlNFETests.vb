' A caller reads an NF-e XML into DadosNota through the XmlNFE module.
Public Class XmlNFETests

    <Fact>
    Public Sub LeNotaDoXmlParaDadosNota()
        Dim lXml = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dados", "nfe55.xml"))
        ' RetornaDadosNfeXml is the only call that takes the XML. The calls after it take no
        ' document, so they read what this first call loaded and must come after it.
        Dim lNota As New DadosNota With {.NFE = XmlNFE.RetornaDadosNfeXml(lXml, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "nfe"))}
        lNota.Identificacao = XmlNFE.RetornaDadosIdentificacaoNfeXml(False)
        lNota.Emitente = XmlNFE.RetornaDadosEmitenteNfe(False)
        ' The recipient's data is read according to the version of the note just loaded.
        lNota.Destinatario = XmlNFE.RetornaDadosDestinatario(lNota.NFE.Versao)
        lNota.Itens = XmlNFE.RetornaDadosItens()
        lNota.Volume = XmlNFE.RetornaDadosVolume()

        Assert.Equal("35261212345678000195550010000001231000001230", lNota.NFE.Chave)
        Assert.Equal(AmbienteNFE.Homologacao, lNota.Identificacao.Ambiente)
        Assert.Equal("12.345.678/0001-95", lNota.Emitente.Documento)
        Assert.Equal("123.456.789-09", lNota.Destinatario.Documento)
        ' The recipient's street, number, complement and district are joined into one address
        ' line.
        Assert.Equal("AV B, 200 - SALA 3 - JARDIM", lNota.Destinatario.Endereco.Endereco)
        Assert.Equal({"P1", "P2"}, lNota.Itens.Select(Function(i) i.Codigo))
        Assert.Equal("L-77", lNota.Itens(0).Lote)
        ' The second item has no batch, so its Lote stays Nothing rather than becoming an empty
        ' string.
        Assert.Null(lNota.Itens(1).Lote)
        Assert.Equal(3, lNota.Volume.Quantidade)
        Assert.True(lNota.NotaSemClienteDefinido() = False)
    End Sub

End Class
