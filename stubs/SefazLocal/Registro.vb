' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' what the stand-in authorised, cancelled, voided and registered, kept in memory for the process.

''' <summary>An NF-e/NFC-e the stand-in authorised, with what later services need from it.</summary>
Friend Class NotaRegistrada
    Public Chave, TpAmb, Emitente, Modelo, Serie, Numero As String
    Public NProt, DhRecbto, DigVal As String
    ' Recipient's CNPJ/CPF (as written in dest) and e-mail, for events and the DF-e distribution.
    Public Destinatario, EmailDestinatario As String
    Public Autorizacao As DateTime
    Public XmlNFe As String
    Public ProtNFe As XElement
    ' cStat of the cancellation event (135 or 155); 0 while the note stands.
    Public Cancelamento As Integer
    ' nSeqEvento of the last correction letter (CC-e); the next one must follow it.
    Public UltimaCCe As Integer
    ' procEventoNFe of every event registered for the key, in order.
    Public Eventos As New List(Of XElement)
End Class

''' <summary>A voided range (inutilização) of one issuer, model and series.</summary>
Friend Class FaixaInutilizada
    Public Emitente, Modelo As String
    Public Serie, Inicio, Fim As Integer
    Public NProt As String
End Class

''' <summary>A lot received with indSinc=0, answered later by consReciNFe.</summary>
Friend Class LoteRecebido
    Public CUF As String
    Public Protocolos As New List(Of XElement)
End Class

Friend Module Registro

    Public Const NsNFe As String = "http://www.portalfiscal.inf.br/nfe"
    Public Const VerAplic As String = "SEFAZLOCAL_1.0"

    ' Every service runs under this lock, so the collections below need no other guard.
    Public ReadOnly Trava As New Object
    Public ReadOnly Notas As New Dictionary(Of String, NotaRegistrada)
    Public ReadOnly Faixas As New List(Of FaixaInutilizada)
    Public ReadOnly Lotes As New Dictionary(Of String, LoteRecebido)
    ' Keys "tpEvento|chNFe|nSeqEvento" of the events registered, to find duplicates.
    Public ReadOnly EventosRegistrados As New HashSet(Of String)
    Private fSequencia As Long

    ''' <summary>15 digits: 1 + authority code (cUF or 91) + year + sequence.</summary>
    Public Function NovoProtocolo(byOrgao As String) As String
        fSequencia += 1
        Return "1" & byOrgao.PadLeft(2, "0"c) & Now.ToString("yy") & fSequencia.ToString("0000000000")
    End Function

    ''' <summary>15 digits: cUF + 1 + sequence.</summary>
    Public Function NovoRecibo(byCUF As String) As String
        fSequencia += 1
        Return byCUF.PadLeft(2, "0"c) & "1" & fSequencia.ToString("000000000000")
    End Function

    Public Function Agora() As String
        Return Now.ToString("yyyy-MM-ddTHH:mm:sszzz", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Text of the first descendant named byNome in byNs (the NF-e namespace unless told), or "".</summary>
    Public Function Campo(byPai As XmlElement, byNome As String, Optional byNs As String = NsNFe) As String
        Dim lNo = Filho(byPai, byNome, byNs)
        Return If(lNo Is Nothing, "", lNo.InnerText.Trim())
    End Function

    Public Function Filho(byPai As XmlElement, byNome As String, Optional byNs As String = NsNFe) As XmlElement
        If byPai Is Nothing Then Return Nothing
        Return byPai.GetElementsByTagName(byNome, byNs).OfType(Of XmlElement).FirstOrDefault()
    End Function

    ''' <summary>CNPJ or CPF under byPai, padded to 14 digits as in the access key.</summary>
    Public Function Documento(byPai As XmlElement) As String
        Dim lDoc = Campo(byPai, "CNPJ")
        If lDoc = "" Then lDoc = Campo(byPai, "CPF")
        Return If(lDoc = "", "", lDoc.PadLeft(14, "0"c))
    End Function

    ''' <summary>byTexto as UTF-8, gzipped, in Base64 (docZip, NFCom reception, NFS-e JSON).</summary>
    Public Function Compactar(byTexto As String) As String
        Dim lBytes = Encoding.UTF8.GetBytes(byTexto)
        Using lMemoria As New MemoryStream
            Using lZip As New Compression.GZipStream(lMemoria, Compression.CompressionMode.Compress, True)
                lZip.Write(lBytes, 0, lBytes.Length)
            End Using
            Return Convert.ToBase64String(lMemoria.ToArray())
        End Using
    End Function

    ''' <summary>The XML document gzipped in byBase64, its whitespace kept for the signature.</summary>
    Public Function Descompactar(byBase64 As String) As XmlDocument
        Using lZip As New Compression.GZipStream(New MemoryStream(Convert.FromBase64String(byBase64)), Compression.CompressionMode.Decompress)
            Using lLeitor As New StreamReader(lZip, Encoding.UTF8)
                Dim lDoc As New XmlDocument With {.PreserveWhitespace = True}
                lDoc.LoadXml(lLeitor.ReadToEnd())
                Return lDoc
            End Using
        End Using
    End Function

    ''' <summary>Modulo 11 over the 43 digits, weights 2 to 9 from the right; 10 and 11 become 0.</summary>
    Public Function DigitoChave(byChave43 As String) As Integer
        Dim lSoma = 0, lPeso = 2
        For i = byChave43.Length - 1 To 0 Step -1
            lSoma += (AscW(byChave43(i)) - 48) * lPeso
            lPeso = If(lPeso = 9, 2, lPeso + 1)
        Next
        Dim lDigito = 11 - (lSoma Mod 11)
        Return If(lDigito > 9, 0, lDigito)
    End Function

    Public Function ChaveValida(byChave As String) As Boolean
        Return byChave.Length = 44 AndAlso byChave.All(AddressOf Char.IsDigit) AndAlso DigitoChave(byChave.Substring(0, 43)) = AscW(byChave(43)) - 48
    End Function

    ''' <summary>
    ''' Checks the enveloped signature of byNo against the certificate in its KeyInfo. Returns 0,
    ''' 297 (assinatura difere do calculado), 298 (not the system's signature pattern: missing, or
    ''' not referencing byId) or 291 (certificate out of its validity).
    ''' </summary>
    Public Function ConferirAssinatura(byNo As XmlElement, byId As String, ByRef byDigest As String) As Integer
        ' A document of its own keeps the digest independent of the envelope around it.
        Dim lDoc As New XmlDocument With {.PreserveWhitespace = True}
        lDoc.AppendChild(lDoc.ImportNode(byNo, True))
        Dim lElemento = lDoc.DocumentElement.ChildNodes.OfType(Of XmlElement).FirstOrDefault(Function(e) e.LocalName = "Signature" AndAlso e.NamespaceURI = SignedXml.XmlDsigNamespaceUrl)
        If lElemento Is Nothing Then Return 298
        Try
            Dim lAssinatura As New SignedXml(lDoc)
            lAssinatura.LoadXml(lElemento)
            If lAssinatura.SignedInfo.References.Count <> 1 OrElse CType(lAssinatura.SignedInfo.References(0), Reference).Uri <> "#" & byId Then Return 298
            byDigest = Convert.ToBase64String(CType(lAssinatura.SignedInfo.References(0), Reference).DigestValue)
            Dim lCertificado As X509Certificate2 = Nothing
            For Each lClausula In lAssinatura.KeyInfo
                If TypeOf lClausula Is KeyInfoX509Data AndAlso CType(lClausula, KeyInfoX509Data).Certificates?.Count > 0 Then
                    lCertificado = New X509Certificate2(CType(CType(lClausula, KeyInfoX509Data).Certificates(0), X509Certificate))
                End If
            Next
            If lCertificado Is Nothing Then Return 298
            If Now < lCertificado.NotBefore OrElse Now > lCertificado.NotAfter Then Return 291
            Return If(lAssinatura.CheckSignature(lCertificado, True), 0, 297)
        Catch ex As Exception
            ' A signature that does not even load is not the system's pattern.
            Return 298
        End Try
    End Function

    ''' <summary>Texts of the codes this stand-in answers (public manual, MOC 7.0), without accents.</summary>
    Public Function Motivo(byCStat As Integer) As String
        Select Case byCStat
            Case 100 : Return "Autorizado o uso da NF-e"
            Case 101 : Return "Cancelamento de NF-e homologado"
            Case 102 : Return "Inutilizacao de numero homologado"
            Case 103 : Return "Lote recebido com sucesso"
            Case 104 : Return "Lote processado"
            Case 106 : Return "Lote nao localizado"
            Case 107 : Return "Servico em Operacao"
            Case 128 : Return "Lote de Evento Processado"
            Case 135 : Return "Evento registrado e vinculado a NF-e"
            Case 151 : Return "Cancelamento de NF-e homologado fora de prazo"
            Case 155 : Return "Cancelamento homologado fora de prazo"
            Case 206 : Return "Rejeicao: NF-e ja esta inutilizada na Base de dados da SEFAZ"
            Case 217 : Return "Rejeicao: NF-e nao consta na base de dados da SEFAZ"
            Case 218 : Return "Rejeicao: NF-e ja esta cancelada na base de dados da SEFAZ"
            Case 222 : Return "Rejeicao: Protocolo de Autorizacao de Uso difere do cadastrado"
            Case 225 : Return "Rejeicao: Falha no Schema XML"
            Case 236 : Return "Rejeicao: Chave de Acesso com digito verificador invalido"
            Case 241 : Return "Rejeicao: Um numero da faixa ja foi utilizado"
            Case 253 : Return "Rejeicao: Digito Verificador da chave de acesso composta invalida"
            Case 256 : Return "Rejeicao: Uma NF-e da faixa ja esta inutilizada na Base de dados da SEFAZ"
            Case 291 : Return "Rejeicao: Certificado Assinatura Data Validade"
            Case 297 : Return "Rejeicao: Assinatura difere do calculado"
            Case 298 : Return "Rejeicao: Assinatura difere do padrao do Sistema"
            Case 452 : Return "Rejeicao: Solicitada resposta sincrona para Lote com mais de uma NF-e (indSinc=1)"
            Case 491 : Return "Rejeicao: O tpEvento informado invalido"
            Case 494 : Return "Rejeicao: Chave de Acesso inexistente"
            Case 502 : Return "Rejeicao: Erro na Chave de Acesso - Campo Id nao corresponde a concatenacao dos campos correspondentes"
            Case 563 : Return "Rejeicao: Ja existe pedido de Inutilizacao com a mesma faixa de inutilizacao"
            Case 572 : Return "Rejeicao: Erro Atributo ID do evento nao corresponde a concatenacao dos campos (""ID"" + tpEvento + chNFe + nSeqEvento)"
            Case 573 : Return "Rejeicao: Duplicidade de Evento"
            Case 574 : Return "Rejeicao: O autor do evento diverge do emissor da NF-e"
            Case 575 : Return "Rejeicao: O autor do evento diverge do destinatario da NF-e"
            Case 594 : Return "Rejeicao: O numero de sequencia do evento informado e maior que o permitido"
            Case 650 : Return "Rejeicao: Manifestacao do destinatario conflitante com manifestacao ja registrada"
        End Select
        Return "Rejeicao"
    End Function

End Module
