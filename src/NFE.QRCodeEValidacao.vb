' Builds the consumer QR code link for an NFC-e from its signed XML, signs text with the branch's
' certificate, checks the XML against the NF-e schema, and puts an order back to the status it had
' before an error. The two link builders read the XML into a DataSet, pick the state consultation
' address by UF and environment, and join the note's values into a query string. They seal it with
' a SHA-1 hash over the data plus the token through CalculaHash and ByteToHexadecimal, or, for
' layout 3.00 offline, with geraAssinaturaDigitalQrCode. validaXML streams the document through a
' validating reader whose errors reach ValidationEventHandler, which prints them and resets Lote
' on the MovimentoNFE row held in ferrControle. Option Compare Text makes every string =
' comparison here case-insensitive, so a UF of "sp" matches "SP".
Option Compare Text

Imports CentralDranolix.Net
Imports System.Xml
Imports System.Xml.Schema
Imports System.Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports System.Web
Imports System.Security.Cryptography.Xml
Imports System.IO

Partial Public Class NFE


    ''' <summary>
    ''' Runs one T-SQL batch. It reads the operator from Movimento and asks BuscaCodigoStatusTipo
    ''' for the status code of type 8. Only when that code is above zero and the movement currently
    ''' holds it does the batch restore the newest StatusPedidoHistorico status that differs from
    ''' it, stamp dates and operator, and log the change through GravaHistoricoPedido with this
    ''' terminal's IDTerminal. In every other case nothing is updated.
    ''' </summary>
    Public Sub SetaStatusPedidoAnteriorAoErro(ByVal byControle As Double)
        'Regra de negocio na Trigger para mudança de status
        dbNFE.Execute("
        BEGIN
	DECLARE @StatusPedidoErro SMALLINT
	DECLARE @Operador INT
	
	SET @StatusPedidoErro = 0
	SET @Operador = 0
	
	SELECT @Operador = OperadorALT FROM " & fBaseCupom & ".Movimento WHERE Controle = " & byControle & "
	
	EXEC BuscaCodigoStatusTipo 8, @StatusPedidoErro OUTPUT, @Operador
	IF ISNULL(@StatusPedidoErro,0) > 0 BEGIN
		SELECT Controle FROM " & fBaseCupom & ".Movimento WHERE Controle = " & byControle & "	AND StatusPedido = @StatusPedidoErro
		IF @@ROWCOUNT > 0 BEGIN
			DECLARE @StatusPedidoAnt SMALLINT
			
			SELECT TOP 1 @StatusPedidoAnt = StatusPedido from StatusPedidoHistorico where ItemControle = " & byControle & " AND StatusPedido <>  @StatusPedidoErro order by DataAlt desc
			
			UPDATE " & fBaseCupom & ".Movimento SET StatusPedidoData = GETDATE(), StatusPedido = @StatusPedidoAnt, StatusPedidoOperador = @Operador, DataAlt = GETDATE(), DataTransmissao = GETDATE(), OperadorAlt = @Operador
			WHERE Controle = " & byControle & "
	
			EXEC GravaHistoricoPedido @Operador, " & fCommander.IDTerminal & ", " & byControle & ", @StatusPedidoAnt, 0, '', 0
		END
	END
END")
    End Sub
    ''' <summary>
    ''' Builds the older named-parameter link
    ''' (chNFe=...&amp;nVersao=100&amp;...&amp;cHashQRCode=...). The hash covers everything from
    ''' chNFe through cIdToken with the token text appended right after, but the token text itself
    ''' never appears in the returned link.
    ''' </summary>
    Private Function MontaLinkQRCode(ByVal byXml As String, ByVal byNFCeTokenID As Integer, ByVal byNFCeToken As String, ByVal byVersao As String) As String
        Dim wUrlPrincipal, fQRCode, vChave As String
        Dim wNumeroNota, wUrlConsulta, wOpcionalT, wOpcionalP, wTMP As String
        Dim oDataSet As New DataSet
        Dim wHashControle, wDigestValue As String

        Dim wUF As String
        Dim wtpAmb As Long

        wUrlPrincipal = ""
        wUrlConsulta = ""
        wOpcionalT = ""
        wOpcionalP = ""
        wTMP = ""

        'Carrega o xml
        oDataSet.Reset()
        ' The first read uses no schema, only to take the signature's DigestValue. The DataSet is
        ' then reset and reloaded with the XSD for byVersao from the \nfe folder, so the other
        ' tables are shaped by that schema; a missing XSD file makes this call throw.
        oDataSet.ReadXml(XmlReader.Create(New StringReader(byXml)))
        wDigestValue = oDataSet.Tables("Reference").Rows(0).Item("DigestValue")
        oDataSet.Reset()
        oDataSet.ReadXmlSchema(fCommander.Caminho + "\nfe\nfe_v" + byVersao + ".xsd")
        oDataSet.ReadXml(XmlReader.Create(New StringReader(byXml)))

        'fQRCode = urlPrincipal +
        '            chNFe=chaveAcesso&
        '            nVersao=versao&
        '            tpAmb=tipoAmbiente&
        '            cDest=CPFouCNPJdoConsumidor&
        '            dhEmi=dataHoraEmissao&
        '            vNF=valorTotalNota&
        '            vICMS=valorTotalICMS&
        '            digVal=valorDigVal&
        '            cIdToken=identificadorTOken&
        '            cHashQRCode=hashSHA1

        'Recupera os valores do XMl para montar o link de qrcode
        fQRCode = ""
        wtpAmb = oDataSet.Tables("ide").Rows(0).Item("tpAmb")
        wUF = oDataSet.Tables("enderEmit").Rows(0).Item("UF")
        ' The key used as chNFe comes from the infNFe Id attribute as passed through
        ' fCommander.SoNumeros.
        wNumeroNota = fCommander.SoNumeros(oDataSet.Tables("infNFe").Rows(0).Item("Id"), "")
        vChave = oDataSet.Tables("emit").Rows(0).Item("CNPJ")
        wHashControle = ""
        ' The recipient document is chosen in order CNPJ, then CPF, then idEstrangeiro; with no
        ' dest row wHashControle stays empty and cDest is left out of the link.
        If oDataSet.Tables("dest").Rows.Count > 0 Then
            If Not IsDBNull(oDataSet.Tables("dest").Rows(0).Item("CNPJ")) Then
                wHashControle = oDataSet.Tables("dest").Rows(0).Item("CNPJ")
            ElseIf Not IsDBNull(oDataSet.Tables("dest").Rows(0).Item("CPF")) Then
                wHashControle = oDataSet.Tables("dest").Rows(0).Item("CPF")
            Else
                wHashControle = oDataSet.Tables("dest").Rows(0).Item("idEstrangeiro")
            End If
        End If

        Dim wdhEmi As String = oDataSet.Tables("ide").Rows(0).Item("dhEmi")
        Dim wvNF As String = oDataSet.Tables("ICMSTot").Rows(0).Item("vNF")
        Dim wvICMS As String = oDataSet.Tables("ICMSTot").Rows(0).Item("vICMS")

        ' tpAmb 1 selects the production address and any other value the homologation one. A UF
        ' not listed leaves wUrlPrincipal empty, so the link then starts directly with "chNFe=".
        If wtpAmb = 1 Then 'PRODUCAO
            If wUF = "AC" Then wUrlPrincipal = "http://www.sefaznet.ac.gov.br/nfe/NFe.jsp?opc=3"
            If wUF = "AM" Then wUrlPrincipal = "http://sistemas.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?"
            If wUF = "MA" Then wUrlPrincipal = "http://www.nfce.sefaz.ma.gov.br/portal/consultarNFCe.jsp?"
            If wUF = "MT" Then wUrlPrincipal = "http://www.sefaz.mt.gov.br/nfe/portal/consultanfce?"
            If wUF = "RJ" Then wUrlPrincipal = "http://www4.fazenda.rj.gov.br/consultaNFCe/QRCode?"
            If wUF = "RN" Then wUrlPrincipal = "http://www.nfe.rn.gov.br/portal/consultarNFCe.jsp?"
            If wUF = "RS" Then wUrlPrincipal = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?"
            If wUF = "SE" Then wUrlPrincipal = "http://www.nfe.se.gov.br/portal/consultarNFCe.jsp?"
        Else
            If wUF = "AC" Then wUrlPrincipal = "http://hml.sefaznet.ac.gov.br?"
            If wUF = "AM" Then wUrlPrincipal = "http://homnfe.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?"
            If wUF = "MA" Then wUrlPrincipal = "http://www.hom.nfce.sefaz.ma.gov.br/portal/consultarNFCe.jsp?"
            If wUF = "MT" Then wUrlPrincipal = "http://www.hom.nfe.sefaz.mt.gov.br/portal/consultarNFCe.jsp?"
            If wUF = "RJ" Then wUrlPrincipal = "http://www4.fazenda.rj.gov.br/consultaNFCe/QRCode?"
            If wUF = "RN" Then wUrlPrincipal = "http://www.hom.nfe.rn.gov.br/portal/consultarNFCe.jsp?"
            If wUF = "RS" Then wUrlPrincipal = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?"
            If wUF = "SE" Then wUrlPrincipal = "http://www.hom.nfe.se.gov.br/portal/consultarNFCe.jsp?"
        End If

        'Monta o link
        wOpcionalT = "chNFe=" + wNumeroNota

        'Fixo versao 100 
        wOpcionalP = "&nVersao=100"

        wOpcionalP += "&tpAmb=" + CStr(wtpAmb)
        If wHashControle <> "" Then
            wOpcionalP += "&cDest=" + wHashControle
        End If
        ' dhEmi and the DigestValue are sent as uppercase hex of their UTF-8 bytes, so the text
        ' "AB" becomes "4142".
        wOpcionalP += "&dhEmi=" + StringToHexadecimal(wdhEmi)
        wOpcionalP += "&vNF=" + wvNF
        wOpcionalP += "&vICMS=" + wvICMS
        wOpcionalP += "&digVal=" + StringToHexadecimal(wDigestValue)
        'conteudo da tag
        wTMP = "&cIdToken=" + Format(byNFCeTokenID, "000000")

        ' The token ID is zero-padded to six digits (ID 1 gives "&cIdToken=000001"). The token
        ' text is joined only into the hashed string, never into the link.
        Dim wTokenHash As String = wTMP + byNFCeToken

        'Monta o hash do link
        Dim wHashQRCode As String = "&cHashQRCode=" + ByteToHexadecimal(CalculaHash(wOpcionalT & wOpcionalP & wTokenHash))

        'Monta o link do QRCODE somente com os dados obrigatorios
        fQRCode = wUrlPrincipal & wOpcionalT & wOpcionalP & wTMP & wHashQRCode

        'Retorna o link do QRCode
        MontaLinkQRCode = fQRCode

    End Function

    ''' <summary>
    ''' Builds the pipe-separated "p=" link. The branch's NFCeQRCodeVersao field picks layout "3.00"
    ''' or else layout 2, and tpEmis 9 picks the offline form over the online one. The returned text
    ''' is the state address followed by "p=" and the joined fields.
    ''' </summary>
    Private Function MontaLinkQRCode2(ByVal byXml As String, ByVal byNFCeTokenID As Integer, ByVal byNFCeToken As String, ByVal byVersao As String, ByVal bytblFilial As Recordset) As String
        Dim wUrlPrincipal, fQRCode As String
        Dim wUrlConsulta, wOpcionalT, wOpcionalP, wTMP As String
        Dim oDataSet As New DataSet
        Dim wDigestValue As String

        Dim wUF, wChave As String
        Dim wtpAmb As Long
        Dim wTipoDestinatario, wDestinatario, wdhEmi, wvNF, wVicms, wVersaoQrCode As String
        Dim wAssinaturaDigial As String = ""
        Dim wtpEmis As Byte

        wUrlPrincipal = ""
        wUrlConsulta = ""
        wOpcionalT = ""
        wOpcionalP = ""
        wTMP = ""

        'Carrega o xml
        oDataSet.Reset()
        oDataSet.ReadXml(XmlReader.Create(New StringReader(byXml)))
        wDigestValue = oDataSet.Tables("Reference").Rows(0).Item("DigestValue")
        oDataSet.Reset()
        oDataSet.ReadXmlSchema(fCommander.Caminho + "\nfe\nfe_v" + byVersao + ".xsd")
        oDataSet.ReadXml(XmlReader.Create(New StringReader(byXml)))

        'Recupera os valores do XMl para montar o link de qrcode
        fQRCode = ""
        wtpAmb = oDataSet.Tables("ide").Rows(0).Item("tpAmb")
        wUF = oDataSet.Tables("enderEmit").Rows(0).Item("UF")
        wChave = fCommander.SoNumeros(oDataSet.Tables("infNFe").Rows(0).Item("Id"), "")
        Dim wCNPJCPFEmitente As String
        If Not IsDBNull(oDataSet.Tables("emit").Rows(0).Item("CNPJ")) Then
            wCNPJCPFEmitente = oDataSet.Tables("emit").Rows(0).Item("CNPJ")
        Else
            wCNPJCPFEmitente = oDataSet.Tables("emit").Rows(0).Item("CPF")
        End If
        wTipoDestinatario = ""
        wDestinatario = ""
        ' The recipient type code follows the same order of precedence: 1 for CNPJ, 2 for CPF, 3
        ' for idEstrangeiro. Both values stay empty when the XML has no dest row.
        If oDataSet.Tables("dest").Rows.Count > 0 Then
            If Not IsDBNull(oDataSet.Tables("dest").Rows(0).Item("CNPJ")) Then
                wDestinatario = oDataSet.Tables("dest").Rows(0).Item("CNPJ")
                wTipoDestinatario = "1"
            ElseIf Not IsDBNull(oDataSet.Tables("dest").Rows(0).Item("CPF")) Then
                wDestinatario = oDataSet.Tables("dest").Rows(0).Item("CPF")
                wTipoDestinatario = "2"
            Else
                wDestinatario = oDataSet.Tables("dest").Rows(0).Item("idEstrangeiro")
                wTipoDestinatario = "3"
            End If
        End If

        wdhEmi = oDataSet.Tables("ide").Rows(0).Item("dhEmi")
        ' tpEmis is converted to Byte, so a non-numeric value or one above 255 throws here.
        wtpEmis = oDataSet.Tables("ide").Rows(0).Item("tpEmis")
        wvNF = oDataSet.Tables("ICMSTot").Rows(0).Item("vNF")
        wVicms = oDataSet.Tables("ICMSTot").Rows(0).Item("vICMS")

        ' The production and homologation tables cover more states than the older builder (SP, PR,
        ' BA, ES, MG). An unlisted UF again yields a link that begins with "p=".
        If wtpAmb = 1 Then 'PRODUCAO
            If wUF = "AC" Then wUrlPrincipal = "http://www.sefaznet.ac.gov.br/nfce/qrcode?"
            If wUF = "AM" Then wUrlPrincipal = "http://sistemas.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?"
            If wUF = "MA" Then wUrlPrincipal = "http://www.nfce.sefaz.ma.gov.br/portal/consultarNFCe.jsp?"
            If wUF = "MT" Then wUrlPrincipal = "http://www.sefaz.mt.gov.br/nfe/portal/consultanfce?"
            If wUF = "RJ" Then wUrlPrincipal = "http://www4.fazenda.rj.gov.br/consultaNFCe/QRCode?"
            If wUF = "RN" Then wUrlPrincipal = "http://nfce.set.rn.gov.br/consultarNFCe.aspx?"
            If wUF = "RS" Then wUrlPrincipal = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?"
            If wUF = "SE" Then wUrlPrincipal = "http://www.nfce.se.gov.br/nfce/qrcode?"
            If wUF = "SP" Then wUrlPrincipal = "https://www.nfce.fazenda.sp.gov.br/qrcode?"
            If wUF = "PR" Then wUrlPrincipal = "http://www.fazenda.pr.gov.br/nfce/qrcode?"

            If wUF = "BA" Then wUrlPrincipal = "http://nfe.sefaz.ba.gov.br/servicos/nfce/modulos/geral/NFCEC_consulta_chave_acesso.aspx?"

            If wUF = "ES" Then wUrlPrincipal = "http://app.sefaz.es.gov.br/ConsultaNFCe/qrcode.aspx?"
            If wUF = "PR" Then wUrlPrincipal = "http://www.fazenda.pr.gov.br/nfce/qrcode?"
            If wUF = "MG" Then wUrlPrincipal = "https://portalsped.fazenda.mg.gov.br/portalnfce/sistema/qrcode.xhtml?"

        Else 'HOMOLOGACAO
            If wUF = "AC" Then wUrlPrincipal = "http://www.hml.sefaznet.ac.gov.br/nfce/qrcode?"
            If wUF = "AM" Then wUrlPrincipal = "http://homnfce.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?"
            If wUF = "MA" Then wUrlPrincipal = "http://www.hom.nfce.sefaz.ma.gov.br/portal/consultarNFCe.jsp?"
            If wUF = "MT" Then wUrlPrincipal = "http://homologacao.sefaz.mt.gov.br/nfce/consultanfce?"
            If wUF = "RJ" Then wUrlPrincipal = "http://www4.fazenda.rj.gov.br/consultaNFCe/QRCode?"
            If wUF = "RN" Then wUrlPrincipal = "http://hom.nfce.set.rn.gov.br/consultarNFCe.aspx?"
            If wUF = "RS" Then wUrlPrincipal = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?"
            If wUF = "SE" Then wUrlPrincipal = "http://www.hom.nfe.se.gov.br/nfce/qrcode?"
            If wUF = "SP" Then wUrlPrincipal = "https://www.homologacao.nfce.fazenda.sp.gov.br/qrcode?"
            If wUF = "PR" Then wUrlPrincipal = "http://www.fazenda.pr.gov.br/nfce/qrcode?"

            If wUF = "BA" Then wUrlPrincipal = "http://hnfe.sefaz.ba.gov.br/servicos/nfce/modulos/geral/NFCEC_consulta_chave_acesso.aspx?"

            If wUF = "ES" Then wUrlPrincipal = "http://homologacao.sefaz.es.gov.br/ConsultaNFCe/qrcode.aspx?"
            If wUF = "PR" Then wUrlPrincipal = "http://www.fazenda.pr.gov.br/nfce/qrcode?"
            If wUF = "MG" Then wUrlPrincipal = "https://portalsped.fazenda.mg.gov.br/portalnfce/sistema/qrcode.xhtml?"

        End If

        'Monta o link

        If fCommander.ValNull(bytblFilial.Fields("NFCeQRCodeVersao"), "") = "3.00" Then
            ' Layout 3.00 online carries only key|3|tpAmb and has no hash or signature. For
            ' example, a production note gives "<key>|3|1".
            If wtpEmis <> 9 Then
                'Online
                wOpcionalP = wChave & "|"
                wOpcionalP += "3|"
                wOpcionalP &= CStr(wtpAmb)
            Else
                'Offline
                wOpcionalP = wChave & "|"
                wOpcionalP += "3|"
                wOpcionalP += wtpAmb & "|"
                ' Only the two-digit day of emission goes into the string, so a note issued on the
                ' 5th of a month contributes "05".
                wOpcionalP += Format(CDate(wdhEmi), "dd") & "|"
                wOpcionalP += wvNF & "|"
                wOpcionalP += wTipoDestinatario & "|"
                wOpcionalP += wDestinatario

                ' The certificate signature covers the pipe string as built so far, without the
                ' trailing separator; its Base64 result is then appended after one more "|".
                wAssinaturaDigial = geraAssinaturaDigitalQrCode(bytblFilial, wOpcionalP)
                wOpcionalP = wOpcionalP & "|" & wAssinaturaDigial
            End If
        Else
            If wtpEmis <> 9 Then
                'Online
                wOpcionalP = wChave & "|"
                wOpcionalP += "2|"
                wOpcionalP += wtpAmb & "|"
                ' Unlike the older builder, the token ID is not padded here, so ID 1 is written as
                ' "1".
                wOpcionalP += CStr(byNFCeTokenID)

                ' The hash input is the pipe string with the token text appended and no separator
                ' between them. Only the resulting 40-character hex hash is added to the link.
                wAssinaturaDigial = ByteToHexadecimal(CalculaHash(wOpcionalP & byNFCeToken))
            Else
                'Offline
                wOpcionalP = wChave & "|"
                wOpcionalP += "2|"
                wOpcionalP += wtpAmb & "|"
                wOpcionalP += Format(CDate(wdhEmi), "dd") & "|"
                wOpcionalP += wvNF & "|"
                ' The offline layout 2 form also carries the hex-encoded DigestValue before the
                ' token ID, so changing the signed XML changes this field and the hash.
                wOpcionalP += StringToHexadecimal(wDigestValue) & "|"
                wOpcionalP += CStr(byNFCeTokenID)

                wAssinaturaDigial = ByteToHexadecimal(CalculaHash(wOpcionalP & byNFCeToken))

            End If
            ' Both layout 2 branches meet here, each adding its hash as the last pipe field.
            wOpcionalP = wOpcionalP & "|" & wAssinaturaDigial


        End If


        'Monta link final
        fQRCode = wUrlPrincipal + "p=" + wOpcionalP

        'Retorna o link do QRCode
        MontaLinkQRCode2 = fQRCode

    End Function

    ''' <summary>
    ''' Loads the certificate from the branch's certificate fields through ObterCertificado and
    ''' throws when none is found or it has no private key. It then hashes the ASCII bytes of
    ''' byChave with SHA-1, signs that hash with RSA PKCS#1, and returns the signature as Base64.
    ''' Any character outside ASCII is encoded as "?" before hashing.
    ''' </summary>
    Public Function geraAssinaturaDigitalQrCode(ByVal byTblFilial As Recordset, ByVal byChave As String) As String
        Dim wCert As X509Certificate2 = ObterCertificado(byTblFilial.Fields("CertificadoBase64"), byTblFilial.Fields("Certificado"), byTblFilial.Fields("CertificadoSenha"), byTblFilial.Fields("CertificadoA3"), byTblFilial.Fields("CertificadoA3Senha"))
        Dim wSHA1 As SHA1CryptoServiceProvider
        Dim HashAssinar As Byte()
        Dim ByteKey As Byte()
        Dim wResultado As String
        Dim SignedHashValue As Byte()
        Dim FormatadorDeAssinatura As RSAPKCS1SignatureFormatter

        If wCert Is Nothing Then
            Throw New System.Exception("Certificado Digital não encontrado")
        End If

        If Not wCert.HasPrivateKey Then
            Throw New System.Exception("Certificado Digital deve possuir chave privada.")
        End If

        FormatadorDeAssinatura = New RSAPKCS1SignatureFormatter(wCert.PrivateKey)


        wSHA1 = New SHA1CryptoServiceProvider
        ' The formatter's algorithm must name the same hash that produced the bytes passed to
        ' CreateSignature, because the signature embeds the SHA-1 identifier with the digest.
        FormatadorDeAssinatura.SetHashAlgorithm("SHA1")
        HashAssinar = wSHA1.ComputeHash(Encoding.ASCII.GetBytes(byChave))
        ByteKey = HashAssinar

        'Assina o Hash
        SignedHashValue = FormatadorDeAssinatura.CreateSignature(ByteKey)
        wResultado = Convert.ToBase64String(SignedHashValue)
        geraAssinaturaDigitalQrCode = wResultado

    End Function

    ''' <summary>
    ''' Returns uppercase hex of the UTF-8 bytes with BitConverter's dashes removed; "1." gives
    ''' "312E", and an empty string gives an empty result.
    ''' </summary>
    Private Function StringToHexadecimal(ByVal byTexto As String) As String

        StringToHexadecimal = BitConverter.ToString(Encoding.UTF8.GetBytes(byTexto)).Replace("-", "")
    End Function

    Private Function ByteToHexadecimal(ByVal byValor As Byte()) As String
        Dim wValor As String

        wValor = BitConverter.ToString(byValor).Replace("-", "")
        ByteToHexadecimal = wValor
    End Function
    ''' <summary>
    ''' The parameter has no declared type, so it is converted to String when passed to GetBytes.
    ''' The 20-byte SHA-1 result becomes 40 uppercase hex characters through ByteToHexadecimal.
    ''' </summary>
    Private Function CalculaHash(ByVal byTexto) As Byte()
        CalculaHash = (New SHA1CryptoServiceProvider).ComputeHash(Encoding.UTF8.GetBytes(byTexto))
    End Function

    ''' <summary>
    ''' Loads the schema for byVersaoNFE from the \Schema folder, which is a different folder from
    ''' the \nfe one used by the link builders. It then reads the document's InnerXml to the end,
    ''' because a validating reader reports errors only as the nodes are read.
    ''' </summary>
    Public Sub validaXML(ByVal byXML As XmlDocument, ByVal byXSD As String, ByVal byVersaoNFE As String)
        Dim schemas As XmlSchemaSet = New XmlSchemaSet

        schemas.Add("http://www.portalfiscal.inf.br/nfe", fCommander.Caminho & "\Schema\nfe_v" & byVersaoNFE & ".xsd")

        Dim settings As XmlReaderSettings = New XmlReaderSettings
        settings.ValidationType = ValidationType.Schema
        settings.Schemas = schemas

        ' Once a ValidationEventHandler is attached, schema errors and warnings no longer throw.
        ' Each one calls both handlers and reading goes on, so one document can raise several
        ' events.
        AddHandler settings.ValidationEventHandler, AddressOf ValidationEventHandler
        AddHandler settings.ValidationEventHandler, AddressOf ValidationCallBack

        Dim p As XmlReader = XmlReader.Create(New StringReader(byXML.InnerXml), settings)

        Do While p.Read
        Loop
        p.Close()
    End Sub

    Public Sub ValidationCallBack(ByVal sender As Object, ByVal e As ValidationEventArgs)

    End Sub

    ''' <summary>
    ''' Runs once per schema error or warning. It prints the line, column and message through
    ''' Imprime, then sets Lote to 0 on the MovimentoNFE row whose controle is ferrControle,
    ''' stamping date and operator through AtribuirDataOperador. ferrControle must therefore already
    ''' point at the note being validated.
    ''' </summary>
    Public Sub ValidationEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)
        Dim rec As New Recordset
        Dim wMsg As String = ("Erro na linha: " & e.Exception.LineNumber & _
                     ", coluna: " & (e.Exception.LinePosition & (", mensagem: " & e.Exception.Message))).ToString

        Imprime(wMsg, ferrControle, 0, True, True, False, 0)

        rec.Clear()
        rec.Add("Lote", 0, Recordset.TP.TP)
        fCommander.AtribuirDataOperador(rec)
        dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & rec.Update(False) & " where controle = " & ferrControle)
    End Sub

    ''' <summary>
    ''' Signs the element whose Id attribute is "NFe" followed by byChave, using enveloped and C14N
    ''' transforms with SignedXml's default algorithms. It then appends the Signature element to the
    ''' document root, which is why oDocNFE is modified in place.
    ''' </summary>
    Private Sub geraAssinaturaDigitalXMLAntigo(ByVal bytblFilial As Recordset, ByVal byChave As String, ByRef oDocNFE As XmlDocument)
        Dim wCert As X509Certificate2 = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))

        If wCert Is Nothing Then
            Throw New System.Exception("Certificado Digital não encontrado")
        End If

        If Not wCert.HasPrivateKey Then
            Throw New System.Exception("Certificado Digital deve possuir chave privada.")
        End If

        'Referente a tag: infNFe
        Dim wObjReference As New Reference

        'Atribui o Id criado para a tag de assinatura
        wObjReference.Uri = "#NFe" & byChave

        ' The enveloped transform leaves the Signature element out of its own digest; without it,
        ' appending the signature would break the digest it contains.
        wObjReference.AddTransform(New XmlDsigEnvelopedSignatureTransform)
        wObjReference.AddTransform(New XmlDsigC14NTransform)

        'Cria o objeto da assinatura
        Dim wObjSignerXml = New SignedXml(oDocNFE) With {
            .SigningKey = wCert.PrivateKey
        }
        wObjSignerXml.AddReference(wObjReference)
        wObjSignerXml.ComputeSignature()

        'Cria objeto de informacoes da chave
        Dim wObjSign As New KeyInfo
        ' KeyInfo is not part of the signed content, so attaching the certificate after
        ' ComputeSignature still places it in the XML that GetXml returns.
        wObjSign.AddClause(New KeyInfoX509Data(wCert))
        wObjSignerXml.KeyInfo = wObjSign

        'Obtem o nodo criado para o xml assinado e o acrescenta na tag da NFE
        Dim oAssinatura As XmlElement = wObjSignerXml.GetXml
        ' GetXml returns an element owned by another XmlDocument, so it must be imported before it
        ' can be appended to oDocNFE.
        oDocNFE.DocumentElement.AppendChild(oDocNFE.ImportNode(oAssinatura, True))
    End Sub


End Class
