' Logs NFCom processing messages to a daily text file and stores them on MovimentoNFE rows, moving
' note and order status as it goes. It also builds the QR code consultation URL, with an optional
' RSA-SHA1 signature of the access key, and signs the XML document with an enveloped XML-DSig
' signature. It validates the XML against the versioned XSD and collects complementary and fiscal
' texts from MovimentoTexto. Schema errors go through ValidationEventHandler into Imprime,
' addressed by the shared ferrControle field, so validaXML relies on that field naming the note
' being validated. Option Compare Text makes string = and <> comparisons here case-insensitive.
Option Compare Text

Partial Public Class NFCom

    ''' <summary>
    ''' Controle of the MovimentoNFE row that schema validation errors are written to; only
    ''' ValidationEventHandler reads it.
    ''' </summary>
    Private ferrControle As Double
    Private t As Long()

    ''' <summary>
    ''' Always appends the message to the day's log file. When byGravar is set, it also puts the
    ''' message, with a timestamp, on top of MensagemErro for the target rows. Those rows are either
    ''' every servico 0 row of byLote, or the single row byControle when byLote is 0. When byErro is
    ''' set it also writes status or statuscancelar and may move the linked order's status.
    ''' </summary>
    Public Overloads Sub Imprime(ByRef byMSG As String, ByVal byControle As String, Optional ByVal byLote As Long = 0, Optional ByVal byErro As Boolean = True, Optional ByVal byGravar As Boolean = True,
                             Optional ByVal byCancelar As Boolean = False, Optional ByVal byStatusErro As Byte = 0)

        Dim TblNota As New CentralDranolix.Net.Recordset
        Dim SQL As String
        Dim Registro As New CentralDranolix.Net.Recordset
        Dim NumArquivo As Integer
        Dim FlgSetaPedido As Boolean = False
        Dim FlgSetaPedidoAnalise As Boolean = False

        NumArquivo = FreeFile()

        Try
            ' Closing the free file number first keeps a handle left open on that number from
            ' blocking FileOpen; the Catch also closes it, so a logging failure never stops the
            ' database update below.
            FileClose(NumArquivo)
            ' One file per day, named from Today in yyyy-MM-dd form, opened for append with shared
            ' access so other writers can add lines at the same time.
            FileOpen(NumArquivo, fCommander.Caminho & "\log\" & "NFCom " & Format(Today, "yyyy-MM-dd") & ".txt", OpenMode.Append, OpenAccess.ReadWrite, OpenShare.Shared)
            PrintLine(NumArquivo, "(" & TimeOfDay & ") " & byMSG)
            FileClose(NumArquivo)
        Catch ex As Exception
            FileClose(NumArquivo)
        End Try

        If byGravar Then

            If byLote > 0 Then
                SQL = "select mensagemerro, controle" & _
                    " from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE" & _
                    " where servico = 0" & _
                    " and lote = " & CStr(byLote)
                ' With a terminal configured, only that terminal's rows of the batch are touched.
                If fTerminal > 0 Then
                    SQL = SQL & " and movimentoNFE.Terminal = " & CStr(fTerminal)
                End If
                TblNota.Open(SQL, dbNFCom, True)
            Else
                TblNota.Open("select mensagemerro, controle" & _
                    " from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE" & _
                    " where controle = " & byControle, dbNFCom, True)
            End If

            While Not TblNota.EOF

                Registro.Clear()
                ' Once the stored history passes 2000 characters it is replaced by the new message
                ' alone, which bounds the column's growth. Otherwise the new message goes above
                ' the old text, separated by blank lines. Single quotes are doubled as in an SQL
                ' string literal.
                If Len(TblNota.Fields("MensagemErro")) > 2000 Then
                    Registro.Add("mensagemerro", FormatDateTime(Now) & vbNewLine & Replace(byMSG, "'", "''") & vbNewLine & vbNewLine & vbNewLine, CentralDranolix.Net.Recordset.TP.Text)
                Else
                    Registro.Add("mensagemerro", FormatDateTime(Now) & vbNewLine & Replace(byMSG, "'", "''") & vbNewLine & vbNewLine & vbNewLine & TblNota.Fields("MensagemErro"), CentralDranolix.Net.Recordset.TP.Text)
                End If

                ' Status choice: when cancelling, statuscancelar gets byStatusErro, or 2 when it
                ' is 0. Otherwise status gets byStatusErro, or 2. Example: byStatusErro 0 sets
                ' status 2 and flags the order for the error status; 3 or 4 flags the order to
                ' return to its previous status.
                If byErro Then
                    If byCancelar Then
                        If byStatusErro > 0 Then
                            Registro.Add("statuscancelar", byStatusErro)
                        Else
                            Registro.Add("statuscancelar", 2)
                        End If
                    Else
                        If byStatusErro > 0 Then
                            Registro.Add("status", byStatusErro)
                            If byStatusErro = 2 Then
                                FlgSetaPedido = True
                            End If
                            If byStatusErro = 3 Or byStatusErro = 4 Then
                                FlgSetaPedidoAnalise = True
                            End If
                        Else
                            Registro.Add("status", 2)
                            FlgSetaPedido = True
                        End If
                    End If
                End If
                ' Adds the change date and operator fields to the same update.
                fCommander.AtribuirDataOperador(Registro)

                ' Cancellations and byStatusErro 5 update the row unconditionally. Any other call
                ' skips rows already at status 3 or 4, so a plain error cannot overwrite them; the
                ' order-status calls below still run for that controle either way.
                If byCancelar Then
                    dbNFCom.Execute("update " + fBaseCupom + ".MovimentoNFE " & Registro.Update & " where controle = " & TblNota.Fields("controle"))
                ElseIf byStatusErro = 5 Then
                    dbNFCom.Execute("update " + fBaseCupom + ".MovimentoNFE " & Registro.Update & " where controle = " & TblNota.Fields("controle"))
                Else
                    dbNFCom.Execute("update " + fBaseCupom + ".MovimentoNFE " & Registro.Update & " where controle = " & TblNota.Fields("controle") & " and Status <> 3 and Status <> 4")
                End If

                If FlgSetaPedido Then
                    SetaStatusPedidoErro(TblNota.Fields("controle"))
                End If

                If FlgSetaPedidoAnalise Then
                    SetaStatusPedidoAnteriorAoErro(TblNota.Fields("controle"))
                End If

                TblNota.MoveNext()

            End While

        End If

    End Sub

    ''' <summary>
    ''' Runs one T-SQL batch. It gets a status code from BuscaCodigoStatusTipo with type 8 and takes
    ''' the operator from Movimento.OperadorALT. When the code is positive, it stamps it as the
    ''' order status with current dates and records the change through GravaHistoricoPedido with
    ''' this terminal's id. When the code is null or 0, nothing changes.
    ''' </summary>
    Public Sub SetaStatusPedidoErro(ByVal byControle As Double)
        Dim SQL As String

        ' BuscaCodigoStatusTipo runs before @Operador is read from Movimento, so it receives 0 as
        ' the operator.
        SQL = vbNewLine & "            BEGIN" & vbNewLine & _
            vbTab & "            DECLARE @StatusPedido SMALLINT" & vbNewLine & _
            vbTab & "            DECLARE @Operador INT" & vbNewLine & vbNewLine & _
            vbTab & "            SET @StatusPedido = 0" & vbNewLine & _
            vbTab & "            SET @Operador = 0" & vbNewLine & _
            vbTab & "            EXEC BuscaCodigoStatusTipo 8, @StatusPedido OUTPUT, @Operador" & vbNewLine & vbNewLine & _
            vbTab & "            SELECT @Operador = OperadorALT FROM " & fBaseCupom & ".Movimento WHERE Controle = " & CStr(byControle) & vbNewLine & vbNewLine & _
            vbTab & "            IF ISNULL(@StatusPedido,0) > 0 BEGIN" & vbNewLine & _
            vbTab & vbTab & "            UPDATE " & fBaseCupom & ".Movimento SET StatusPedidoData = GETDATE(), StatusPedido = @StatusPedido, StatusPedidoOperador = @Operador, DataAlt = GETDATE(), DataTransmissao = GETDATE(), OperadorAlt = @Operador" & vbNewLine & _
            vbTab & vbTab & "            WHERE Controle = " & CStr(byControle) & vbNewLine & _
            vbTab & vbNewLine & _
            vbTab & vbTab & "            EXEC GravaHistoricoPedido @Operador, " & fCommander.IDTerminal & ", " & CStr(byControle) & ", @StatusPedido, 0, '', 0" & vbNewLine & _
            vbTab & "            END " & vbNewLine & _
            "            END" & vbNewLine

        dbNFCom.Execute(SQL)

    End Sub

    ''' <summary>
    ''' Undoes the error status. The batch acts only when the order's current StatusPedido equals
    ''' the code from BuscaCodigoStatusTipo type 8. It then restores the most recent
    ''' StatusPedidoHistorico entry for that item, by DataAlt, whose status differs from that code,
    ''' and logs the restore through GravaHistoricoPedido.
    ''' </summary>
    Public Sub SetaStatusPedidoAnteriorAoErro(ByVal byControle As Double)
        Dim SQL As String

        ' @@ROWCOUNT after the SELECT serves as the test for whether the order currently has the
        ' error status.
        SQL = "BEGIN" & vbNewLine & _
            vbTab & "        DECLARE @StatusPedidoErro SMALLINT" & vbNewLine & _
            vbTab & "        DECLARE @Operador INT" & vbNewLine & _
            vbTab & vbNewLine & _
            vbTab & "        SET @StatusPedidoErro = 0" & vbNewLine & _
            vbTab & "        SET @Operador = 0" & vbNewLine & _
            vbTab & vbNewLine & _
            vbTab & "        SELECT @Operador = OperadorALT FROM " & fBaseCupom & ".Movimento WHERE Controle = " & CStr(byControle) & vbNewLine & _
            vbTab & vbNewLine & _
            vbTab & "        EXEC BuscaCodigoStatusTipo 8, @StatusPedidoErro OUTPUT, @Operador" & vbNewLine & _
            vbTab & "        IF ISNULL(@StatusPedidoErro,0) > 0 BEGIN" & vbNewLine & _
            vbTab & vbTab & "        SELECT Controle FROM " & fBaseCupom & ".Movimento WHERE Controle = " & CStr(byControle) & " AND StatusPedido = @StatusPedidoErro" & vbNewLine & _
            vbTab & vbTab & "        IF @@ROWCOUNT > 0 BEGIN" & vbNewLine & _
            vbTab & vbTab & vbTab & "        DECLARE @StatusPedidoAnt SMALLINT" & vbNewLine & _
            vbTab & vbTab & vbTab & vbNewLine & _
            vbTab & vbTab & vbTab & "        SELECT TOP 1 @StatusPedidoAnt = StatusPedido from StatusPedidoHistorico where ItemControle = " & CStr(byControle) & " AND StatusPedido <>  @StatusPedidoErro order by DataAlt desc" & vbNewLine & _
            vbTab & vbTab & vbTab & vbNewLine & _
            vbTab & vbTab & vbTab & "        UPDATE " & fBaseCupom & ".Movimento SET StatusPedidoData = GETDATE(), StatusPedido = @StatusPedidoAnt, StatusPedidoOperador = @Operador, DataAlt = GETDATE(), DataTransmissao = GETDATE(), OperadorAlt = @Operador" & vbNewLine & _
            vbTab & vbTab & vbTab & "        WHERE Controle = " & CStr(byControle) & vbNewLine & _
            vbTab & vbNewLine & _
            vbTab & vbTab & vbTab & "        EXEC GravaHistoricoPedido @Operador, " & fCommander.IDTerminal & ", " & CStr(byControle) & ", @StatusPedidoAnt, 0, '', 0" & vbNewLine & _
            vbTab & vbTab & "        END" & vbNewLine & _
            vbTab & "        END" & vbNewLine & _
            "        END"

        dbNFCom.Execute(SQL)

    End Sub

    ''' <summary>
    ''' Builds the consultation address from the portal base followed by chNFCom and tpAmb; the sign
    ''' parameter is added only when byTpEmis is 2. Example: key K, tpAmb 2, tpEmis 1 gives the base
    ''' plus "chNFCom=K&amp;tpAmb=2" with no signature.
    ''' </summary>
    Private Function MontaQRCode(ByVal byTblFilial As CentralDranolix.Net.Recordset, ByVal byChave As String, ByVal byTpAmb As Integer, ByVal byTpEmis As Integer) As String
        Dim urlConsultaQrcode As String
        urlConsultaQrcode = "https://dfe-portal.svrs.rs.gov.br/Nfcom/QrCode?"
        urlConsultaQrcode = urlConsultaQrcode & "chNFCom=" & byChave & "&"
        urlConsultaQrcode = urlConsultaQrcode & "tpAmb=" & byTpAmb
        If byTpEmis = 2 Then
            urlConsultaQrcode = urlConsultaQrcode & "&sign=" & geraAssinaturaDigitalQrCode(byTblFilial, byChave)
        End If

        Return urlConsultaQrcode
    End Function

    ''' <summary>
    ''' Loads the branch certificate from its stored fields and throws unless it has a private key.
    ''' It then hashes the ASCII bytes of the access key with SHA1, signs that hash with RSA PKCS#1
    ''' v1.5, and returns the signature as Base64.
    ''' </summary>
    Public Function geraAssinaturaDigitalQrCode(ByVal byTblFilial As CentralDranolix.Net.Recordset, ByVal byChave As String) As String

        Dim certificado As System.Security.Cryptography.X509Certificates.X509Certificate2 = ObterCertificado(byTblFilial.Fields("CertificadoBase64"),
                                                                                                              byTblFilial.Fields("Certificado"),
                                                                                                              byTblFilial.Fields("CertificadoSenha"),
                                                                                                              byTblFilial.Fields("CertificadoA3"),
                                                                                                              byTblFilial.Fields("CertificadoA3Senha"))
        If certificado Is Nothing Then
            Throw New System.Exception("Certificado Digital não encontrado")
        End If

        If Not certificado.HasPrivateKey Then
            Throw New System.Exception("Certificado Digital deve possuir chave privada.")
        End If

        Dim cryptoService As New System.Security.Cryptography.RSAPKCS1SignatureFormatter(certificado.PrivateKey)
        Dim hasher As New System.Security.Cryptography.SHA1CryptoServiceProvider

        ' The formatter signs a precomputed hash, so its declared algorithm must match the hasher
        ' used on the next line.
        cryptoService.SetHashAlgorithm("SHA1")
        Dim byteHash As Byte() = hasher.ComputeHash(System.Text.Encoding.ASCII.GetBytes(byChave))
        geraAssinaturaDigitalQrCode = System.Convert.ToBase64String(cryptoService.CreateSignature(byteHash))

    End Function

    ''' <summary>
    ''' Uppercase hex of the UTF-8 bytes with the dashes from BitConverter removed: "AB" gives
    ''' "41-42" and then "4142".
    ''' </summary>
    Private Function StringToHexadecimal(ByVal byTexto As String) As String
        StringToHexadecimal = System.BitConverter.ToString(System.Text.Encoding.UTF8.GetBytes(byTexto)).Replace("-", "")
    End Function

    ''' <summary>
    ''' Same formatting for raw bytes, e.g. {10, 255} gives "0AFF".
    ''' </summary>
    Private Function ByteToHexadecimal(ByVal byValor As Byte()) As String
        ByteToHexadecimal = System.BitConverter.ToString(byValor).Replace("-", "")
    End Function

    ''' <summary>
    ''' Returns the 20-byte SHA1 of the text's UTF-8 bytes; the parameter has no declared type, so
    ''' callers pass a string.
    ''' </summary>
    Private Function CalculaHash(ByVal byTexto) As Byte()
        Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
        Dim rawData As Byte() = enc.GetBytes(byTexto)

        Dim sha As New System.Security.Cryptography.SHA1CryptoServiceProvider
        CalculaHash = sha.ComputeHash(rawData)
    End Function

    ''' <summary>
    ''' Loads nfcom_v{version}.xsd from Caminho\Schema for the nfcom namespace. For example, version
    ''' "1.00" loads nfcom_v1.00.xsd. It then reads the document's InnerXml through a validating
    ''' reader. The empty loop only drives validation. Because handlers are attached, schema errors
    ''' are reported as events, not thrown, and each event calls both handlers.
    ''' </summary>
    Public Sub validaXML(ByVal byXML As System.Xml.XmlDocument, ByVal byXSD As String, ByVal byVersaoNFE As String)

        Dim schemaSet As New System.Xml.Schema.XmlSchemaSet
        schemaSet.Add("http://www.portalfiscal.inf.br/nfcom", fCommander.Caminho & "\Schema\nfcom_v" & byVersaoNFE & ".xsd")

        Dim settings As New System.Xml.XmlReaderSettings()
        settings.ValidationType = System.Xml.ValidationType.Schema
        settings.Schemas = schemaSet
        AddHandler settings.ValidationEventHandler, AddressOf ValidationEventHandler
        AddHandler settings.ValidationEventHandler, AddressOf ValidationCallBack

        Dim reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(New System.IO.StringReader(byXML.InnerXml), settings)
        Do While (reader.Read())
        Loop
        reader.Close()

    End Sub

    Public Sub ValidationCallBack(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
    End Sub

    ''' <summary>
    ''' Formats the error with line and column and logs it through Imprime against ferrControle with
    ''' lote 0, which selects the row by controle and, with default flags, sets status 2 unless the
    ''' row is at 3 or 4. It then sets Lote to 0 on that row. Warnings arrive here too, since
    ''' severity is not checked.
    ''' </summary>
    Public Sub ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)

        Dim tblMovimentoNFE As New CentralDranolix.Net.Recordset
        Dim mensagem As String = ("Erro na linha: " & e.Exception.LineNumber & ", coluna: " & e.Exception.LinePosition & ", mensagem: " & e.Exception.Message).ToString

        Imprime(mensagem, ferrControle, 0)

        tblMovimentoNFE.Clear()
        tblMovimentoNFE.Add("Lote", 0, CentralDranolix.Net.Recordset.TP.IntegerSigned)
        fCommander.AtribuirDataOperador(tblMovimentoNFE)

        dbNFCom.Execute("update " + fBaseCupom + ".MovimentoNFE " & tblMovimentoNFE.Update & " where controle = " & ferrControle)

    End Sub

    ''' <summary>
    ''' Signs oDocNFE with an enveloped XML-DSig signature. The reference points at the element
    ''' whose Id is "NFCom" plus the key and uses enveloped and C14N transforms. Digest and
    ''' signature methods are set to SHA1 and RSA-SHA1, the certificate goes in KeyInfo, and the
    ''' Signature element is appended to the document root.
    ''' </summary>
    Private Sub geraAssinaturaDigitalXML(ByVal bytblFilial As CentralDranolix.Net.Recordset, ByVal byChave As String, ByRef oDocNFE As System.Xml.XmlDocument)

        Dim certificado As System.Security.Cryptography.X509Certificates.X509Certificate2 = ObterCertificado(bytblFilial.Fields("CertificadoBase64"),
                                                                                                              bytblFilial.Fields("Certificado"),
                                                                                                              bytblFilial.Fields("CertificadoSenha"),
                                                                                                              bytblFilial.Fields("CertificadoA3"),
                                                                                                              bytblFilial.Fields("CertificadoA3Senha"))
        If certificado Is Nothing Then
            Throw New System.Exception("Certificado Digital não encontrado")
        End If

        If Not certificado.HasPrivateKey Then
            Throw New System.Exception("Certificado Digital deve possuir chave privada.")
        End If

        Dim rsaKey As System.Security.Cryptography.RSACryptoServiceProvider

        ' Possibilitar o acesso a certificados A1 no App
        If bytblFilial.Fields("CertificadoA3") <> "" Then
            rsaKey = certificado.PrivateKey
        Else
            ' Copies the certificate's private key into a new provider built from
            ' CspParameters(24); ExportParameters(True) requires the key to be exportable, or this
            ' step throws.
            Dim cspParams As System.Security.Cryptography.CspParameters

            cspParams = New System.Security.Cryptography.CspParameters(24)
            Dim auxRsaKey = DirectCast(certificado.PrivateKey, System.Security.Cryptography.RSACryptoServiceProvider)

            rsaKey = New System.Security.Cryptography.RSACryptoServiceProvider(cspParams)
            rsaKey.ImportParameters(auxRsaKey.ExportParameters(True))
        End If

        Dim sig As System.Security.Cryptography.Xml.Reference = New System.Security.Cryptography.Xml.Reference()
        sig.Uri = "#NFCom" & byChave
        sig.AddTransform(New System.Security.Cryptography.Xml.XmlDsigEnvelopedSignatureTransform())
        sig.AddTransform(New System.Security.Cryptography.Xml.XmlDsigC14NTransform())

        Dim signedXml As System.Security.Cryptography.Xml.SignedXml = New System.Security.Cryptography.Xml.SignedXml(oDocNFE)
        signedXml.SigningKey = rsaKey
        signedXml.AddReference(sig)

        ' Setting the digest after AddReference still takes effect, because the reference object
        ' is read only when ComputeSignature runs.
        sig.DigestMethod = "http://www.w3.org/2000/09/xmldsig#sha1"
        signedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"

        signedXml.ComputeSignature()

        Dim KeyInfo As System.Security.Cryptography.Xml.KeyInfo = New System.Security.Cryptography.Xml.KeyInfo()
        KeyInfo.AddClause(New System.Security.Cryptography.Xml.KeyInfoX509Data(certificado))

        signedXml.KeyInfo = KeyInfo

        Dim xmlDigitalSignature As System.Xml.XmlElement = signedXml.GetXml()

        ' GetXml returns an element owned by another document, so it must be imported before it
        ' can be appended here.
        oDocNFE.DocumentElement.AppendChild(oDocNFE.ImportNode(xmlDigitalSignature, True))

    End Sub

    ''' <summary>
    ''' Same signing flow, except it uses the certificate's PrivateKey directly and keeps
    ''' SignedXml's default digest and signature methods.
    ''' </summary>
    Private Sub geraAssinaturaDigitalXMLOld(ByVal bytblFilial As CentralDranolix.Net.Recordset, ByVal byChave As String, ByRef oDocNFE As System.Xml.XmlDocument)

        Dim certificado As System.Security.Cryptography.X509Certificates.X509Certificate2 = ObterCertificado(bytblFilial.Fields("CertificadoBase64"),
                                                                                                              bytblFilial.Fields("Certificado"),
                                                                                                              bytblFilial.Fields("CertificadoSenha"),
                                                                                                              bytblFilial.Fields("CertificadoA3"),
                                                                                                              bytblFilial.Fields("CertificadoA3Senha"))
        If certificado Is Nothing Then
            Throw New System.Exception("Certificado Digital não encontrado")
        End If

        If Not certificado.HasPrivateKey Then
            Throw New System.Exception("Certificado Digital deve possuir chave privada.")
        End If

        Dim sig As System.Security.Cryptography.Xml.Reference = New System.Security.Cryptography.Xml.Reference()
        sig.Uri = "#NFCom" & byChave
        sig.AddTransform(New System.Security.Cryptography.Xml.XmlDsigEnvelopedSignatureTransform())
        sig.AddTransform(New System.Security.Cryptography.Xml.XmlDsigC14NTransform())

        Dim signedXml As System.Security.Cryptography.Xml.SignedXml = New System.Security.Cryptography.Xml.SignedXml(oDocNFE)
        signedXml.SigningKey = certificado.PrivateKey
        signedXml.AddReference(sig)
        signedXml.ComputeSignature()

        Dim KeyInfo As System.Security.Cryptography.Xml.KeyInfo = New System.Security.Cryptography.Xml.KeyInfo()
        KeyInfo.AddClause(New System.Security.Cryptography.Xml.KeyInfoX509Data(certificado))

        signedXml.KeyInfo = KeyInfo

        Dim xmlDigitalSignature As System.Xml.XmlElement = signedXml.GetXml()

        oDocNFE.DocumentElement.AppendChild(oDocNFE.ImportNode(xmlDigitalSignature, True))

    End Sub

    ''' <summary>
    ''' Appends the item's MovimentoTexto texts to the caller's strings: tipoobs 3 to infAdFisco,
    ''' and tipoobs 2 to infCpl, plus tipoobs 6 when the romaneio setting is 1. Each text is
    ''' followed by " ** ". Example: infCpl "A" with texts "B" and "C" becomes "AB ** C ** ", then
    ''' "AB ** C" after trimming.
    ''' </summary>
    Public Sub CarregarTextos(ByVal byControle As Long, ByRef infCpl As String, ByRef infAdFisco As String)

        Dim tblMovimentoTexto As New CentralDranolix.Net.Recordset
        Dim SQL As String

        ' Only the value 1 for this setting adds tipoobs 6 to both the query and infCpl.
        Dim byImprimirRomaneioEmbarque As Byte = fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaochkImprimirRomaneioEmbarque", dbNFCom), "**")
        ' Starting lengths are kept so the trim below removes a separator only when this call
        ' added text.
        Dim iLenAdFisco As Integer = Len(infAdFisco)
        Dim iLenCpl As Integer = Len(infCpl)

        SQL = "select *"
        SQL = SQL & " from " & fBaseCupom & ".MovimentoTexto as MovimentoTexto"
        SQL = SQL & " where ("
        SQL = SQL & " tipoobs = 2"
        SQL = SQL & " or tipoobs = 3"
        If byImprimirRomaneioEmbarque = 1 Then
            SQL = SQL & " or tipoobs = 6"
        End If
        SQL = SQL & " )"
        SQL = SQL & " and ItemControle =  " & CStr(byControle)
        ' When NotaSaidaOrdemTexto has any value, texts follow ordem and controle only; otherwise
        ' entries with informado come first.
        If fCommander.BuscaEntradaPadrao("NotaSaidaOrdemTexto", dbNFCom) <> "" Then
            SQL = SQL & " order by ordem, controle"
        Else
            SQL = SQL & " order by informado desc, ordem, controle"
        End If

        tblMovimentoTexto.Open(SQL, dbNFCom, True)
        If Not tblMovimentoTexto.EOF Then
            While Not tblMovimentoTexto.EOF
                If tblMovimentoTexto.Fields("tipoobs") = 3 Then
                    infAdFisco = infAdFisco & tblMovimentoTexto.Fields("Texto") & " ** "
                End If
                If tblMovimentoTexto.Fields("tipoobs") = 2 Or (byImprimirRomaneioEmbarque = 1 And tblMovimentoTexto.Fields("tipoobs") = 6) Then
                    infCpl = infCpl & tblMovimentoTexto.Fields("Texto") & " ** "
                End If
                tblMovimentoTexto.MoveNext()
            End While
            ' Drops the trailing " ** ", which is 4 characters, from each value this order added
            ' text to.
            If Len(infAdFisco) > iLenAdFisco Then
                infAdFisco = Microsoft.VisualBasic.Left(infAdFisco, Len(infAdFisco) - 4)
            End If

            If Len(infCpl) > iLenCpl Then
                infCpl = Microsoft.VisualBasic.Left(infCpl, Len(infCpl) - 4)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Replaces every comma with a dot, so "1,5" gives "1.5".
    ''' </summary>
    Public Function CPonto(ByVal byValor As String) As String
        CPonto = Replace(byValor, ",", ".")
    End Function

    ''' <summary>
    ''' Truncates and does not round, splitting on the comma. "12,3456" with 2 gives "12,34", while
    ''' "12" with 2 gives "12,00". "12,3" with 2 stays "12,3", because an existing fraction is never
    ''' padded.
    ''' </summary>
    Public Function CCasaDecimais(ByVal byValor As String, ByVal byQtdCasas As Integer) As String
        Dim byValores As String() = byValor.Split(",")
        If byValores.Length > 1 Then
            CCasaDecimais = byValores(0) + "," + Microsoft.VisualBasic.Left(byValores(1), byQtdCasas)
        Else
            CCasaDecimais = byValores(0) + "," + "0".PadLeft(byQtdCasas, "0")
        End If

    End Function

End Class
