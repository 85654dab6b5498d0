' Combines an inutNFe request and its retInutNFe response into one procInutNFe document, cancels a
' movement, and appends enveloped XML signatures to NF-e documents.
' SalvarXMLDistribuicaoInutilizacao builds the combined XML, saves it in the NFE row for the
' CONTROLE value, and then writes the same text to a file. CancelarNota either updates
' MovimentoNFE status fields directly or runs the CANCELARNOTA procedure and passes its message to
' Imprime. Both signing methods load the filial's certificate, reference the element whose Id is
' "ID" plus the key, sign it, and attach the Signature inside the root. Option Compare Text makes
' the string comparisons here case-insensitive.
Option Compare Text

Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports CentralDranolix.Net.Recordset.TP
Imports CentralDranolix.Net
Imports System.Net.Mime.MediaTypeNames
Imports System.Web.Services.Description
Imports MimeKit
Imports System.Runtime.InteropServices

#Disable Warning BC42302
#Disable Warning BC42303
#Disable Warning BC42304
Partial Public Class NFE


#Region "Uteis"

    ''' <summary>
    ''' Builds procInutNFe with the versao attribute and puts the first inutNFe element of
    ''' byXMLinuNFe inside it, then optionally one retInutNFe element. The result goes to the NFE
    ''' row for byControle and to byArquivo. byXMLinuNFe must contain an inutNFe element.
    ''' </summary>
    Public Sub SalvarXMLDistribuicaoInutilizacao(byXMLinuNFe As String, byXMLretinuNFe As String, byArquivo As String, byVersao As String, byControle As Double)
        Dim oDocNFE As New XmlDocument
        Dim oEleNFE As XmlElement = oDocNFE.CreateElement("procInutNFe", xmlNameSpace)
        Dim oNodoNFe As XmlDocumentFragment = oDocNFE.CreateDocumentFragment()

        Dim oDocRetNFE As New XmlDocument
        Dim oEleRetNFE As XmlElement = Nothing
        Dim i As Long
        Dim rsMovimento As New Recordset
        Dim rsConsulta As New Recordset

        ' The declaration says UTF-8, which matches the UTF8Encoding used when the file is written
        ' below.
        oDocNFE.AppendChild(oDocNFE.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'"))
        oEleNFE.SetAttribute("versao", byVersao)
        oDocNFE.AppendChild(oEleNFE)
        oDocRetNFE.LoadXml(byXMLinuNFe)
        oNodoNFe = oDocNFE.CreateDocumentFragment
        ' Setting InnerXml on a fragment of oDocNFE parses the copied markup again as nodes owned
        ' by oDocNFE, so it can be appended without ImportNode.
        oNodoNFe.InnerXml = oDocRetNFE.GetElementsByTagName("inutNFe").Item(0).OuterXml
        oEleNFE.AppendChild(oNodoNFe)

        ' A blank or whitespace-only response skips this block, so procInutNFe then holds only the
        ' request.
        If Trim(byXMLretinuNFe) <> "" Then
            oDocRetNFE.LoadXml(byXMLretinuNFe)
            ' Takes the first retInutNFe whose cStat text is 102. If none matches, the loop ends
            ' with oEleRetNFE on the last element, and that element is saved instead. At least one
            ' retInutNFe element is expected here.
            For i = 0 To oDocRetNFE.GetElementsByTagName("retInutNFe").Count - 1
                oEleRetNFE = oDocRetNFE.GetElementsByTagName("retInutNFe").Item(i)
                If oEleRetNFE.GetElementsByTagName("cStat").Item(0).InnerText = "102" Then
                    Exit For
                End If
            Next
            oNodoNFe = oDocNFE.CreateDocumentFragment
            oNodoNFe.InnerXml = oEleRetNFE.OuterXml
            oEleNFE.AppendChild(oNodoNFe)
        End If

        rsMovimento.Clear()
        rsMovimento.Add("CONTROLE", byControle)
        rsMovimento.Add("XMLDistribuicaoInutilizacao", oDocNFE.OuterXml, Recordset.TP.memo)
        fCommander.AtribuirDataOperador(rsMovimento)
        ' If a row for this CONTROLE exists it is updated, otherwise a new one is inserted. Both
        ' statements are built from the same rsMovimento fields.
        rsConsulta.Open("select * from " & fBaseNFE & ".nfe where controle  = " & byControle, dbNFE, True, 0, 10, 0, "")
        If rsConsulta.EOF Then
            dbNFE.Execute("insert into " & fBaseNFE & ".NFE " & _
            rsMovimento.Insert(False))
        Else
            dbNFE.Execute("UPDATE " & fBaseNFE & ".NFE " & _
            rsMovimento.Update(False) & " WHERE CONTROLE = " & byControle)
        End If
        ' Append False overwrites any existing file, and UTF8Encoding(False) leaves out the
        ' byte-order mark. The file is written only after the database statement has run, so a
        ' failed insert or update leaves no file.
        Dim arq As StreamWriter = New StreamWriter(byArquivo, False,
                                            New UTF8Encoding(False), 512)
        arq.Write(oDocNFE.OuterXml)
        arq.Close()

    End Sub

    ''' <summary>
    ''' byStatus is read only when Movimento has no row for byControle. Otherwise the cancellation
    ''' goes through the CANCELARNOTA procedure.
    ''' </summary>
    Public Sub CancelarNota(byControle As Double, byStatus As Integer)
        Dim Msg As String
        Dim EX As String
        Dim rsDadosMovimento As New Recordset
        Dim rsMovimento As New Recordset
        rsMovimento.Open("SELECT Movimento.Controle, MovimentoNFE.OperadorCancelar FROM " & fBaseCupom & ".Movimento AS Movimento LEFT JOIN " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE ON Movimento.Controle = MovimentoNFE.Controle WHERE Movimento.Controle = " & byControle,
            dbNFE, True, 0, 10, 0, "")
        ' With no Movimento row, MovimentoNFE is updated directly. A status of 6 or 7 is copied to
        ' StatusCancelar; any other value, for example 5, sets both Status and StatusCancelar to
        ' 4.
        If rsMovimento.EOF Then
            rsDadosMovimento.Clear()
            If byStatus = 6 Then
                rsDadosMovimento.Add("StatusCancelar", 6)
            ElseIf byStatus = 7 Then
                rsDadosMovimento.Add("StatusCancelar", 7)
            Else
                rsDadosMovimento.Add("Status", 4)
                rsDadosMovimento.Add("StatusCancelar", 4)
            End If

            fCommander.AtribuirDataOperador(rsDadosMovimento)
            dbNFE.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & rsDadosMovimento.Update(False) & " WHERE Controle = " & byControle)
            Exit Sub
        End If
        ' Builds one T-SQL batch that runs CANCELARNOTA with confirmation flag 1 and byControle as
        ' the cupom number. It then selects the output message, so the message comes back as the
        ' first column of the result.
        Msg = "BEGIN"
        Msg += "   DECLARE @MENSAGEM NVARCHAR(4000)"
        '-- @Modelo varchar(12)              - Código FISCAL
        '-- @Operador varchar(12)            - Código Operador
        '-- @Terminal VARCHAR(12)            - Terminal Que está rodando
        '-- @Cupom numeric(18)              - Número do CUPOM
        '-- @Confirmar Smallint             - Flag Confirmar 0=Não 1=Sim
        '-- @Mensagem NVARCHAR(4000) OUTPUT - Retorno informacoes caso seja diferente de 1
        Msg += "   EXEC CANCELARNOTA 'CRP0001', " & fCommander.ValNull(rsMovimento.Fields("OperadorCancelar"), "**") & ", " & fCommander.IDTerminal & ", " & byControle & ",1,@MENSAGEM OUTPUT"
        Msg += "   SELECT @MENSAGEM "
        Msg += "END"

        rsDadosMovimento.Open(Msg, dbNFE, True, 0, 10, 0, "")

        ' Imprime is called only when the procedure returns a non-empty message.
        If Not rsDadosMovimento.EOF Then
            EX = rsDadosMovimento.Fields(0)
            If EX <> "" Then
                Imprime(EX, byControle, 0, True, True, True, 2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same steps as geraAssinaturaDigitalXMLID. It signs the element whose Id is "ID"
    ''' plus byChave, so byChave 12345 gives the reference #ID12345, and appends the Signature as
    ''' the last child of the root element.
    ''' </summary>
    Private Sub geraAssinaturaDigitalXMLIDAjuste(ByVal bytblFilial As Recordset, ByRef oDocNFE As XmlDocument, ByVal byChave As String)
        Dim oCertificado As X509Certificate2 = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))
        ' Signing needs the private key. A missing certificate, or one without a private key,
        ' raises an exception before oDocNFE is changed.
        If oCertificado Is Nothing Then Throw New Exception("Certificado Digital não encontrado")
        If oCertificado.HasPrivateKey = False Then Throw New Exception("Certificado Digital deve possuir chave privada.")
        Dim signedXmlReference As New Reference
        signedXmlReference.Uri = "#ID" + byChave
        ' The enveloped transform leaves the Signature out of the digest, so the digest stays
        ' valid once the Signature is appended inside the document. C14N then canonicalizes the
        ' referenced element.
        signedXmlReference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        signedXmlReference.AddTransform(New XmlDsigC14NTransform())
        signedXmlReference.DigestMethod = "http://www.w3.org/2000/09/xmldsig#sha1"

        Dim signedXml As New SignedXml(oDocNFE)
        signedXml.SigningKey = oCertificado.PrivateKey
        ' The digest and the signature both use fixed SHA-1 based algorithms, whatever the
        ' certificate's own algorithm is.
        signedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"

        signedXml.AddReference(signedXmlReference)
        signedXml.ComputeSignature()

        ' KeyInfo is set after ComputeSignature. It is not part of SignedInfo, so it is not
        ' signed, but it still appears in GetXml and carries the certificate used for
        ' verification.
        Dim keyInfo As New KeyInfo
        keyInfo.AddClause(New KeyInfoX509Data(oCertificado))
        signedXml.KeyInfo = keyInfo

        Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()
        ' ImportNode copies the Signature into oDocNFE before it is appended, and oDocNFE is
        ' changed in place.
        oDocNFE.DocumentElement.AppendChild(oDocNFE.ImportNode(xmlDigitalSignature, True))
    End Sub

    '<summary>
    'Geração de assinatura digital
    '</summary>
    Private Sub geraAssinaturaDigitalXMLID(ByVal bytblFilial As Recordset, ByRef oDocNFE As XmlDocument, ByVal byChave As String)
        ' The certificate is taken from the filial's CertificadoBase64, Certificado,
        ' CertificadoSenha and A3 fields through ObterCertificado.
        Dim oCertificado As X509Certificate2 = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))
        'caso não exista certificado para a filial escolhida finaliza a função
        If oCertificado Is Nothing Then Throw New Exception("Certificado Digital não encontrado")
        If oCertificado.HasPrivateKey = False Then Throw New Exception("Certificado Digital deve possuir chave privada.")
        Dim signedXmlReference As New Reference
        ' SignedXml resolves this fragment URI to the element whose Id attribute equals "ID" plus
        ' byChave. If no element matches, ComputeSignature fails.
        signedXmlReference.Uri = "#ID" + byChave
        signedXmlReference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        signedXmlReference.AddTransform(New XmlDsigC14NTransform())
        signedXmlReference.DigestMethod = "http://www.w3.org/2000/09/xmldsig#sha1"

        Dim signedXml As New SignedXml(oDocNFE)
        signedXml.SigningKey = oCertificado.PrivateKey
        signedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"

        signedXml.AddReference(signedXmlReference)
        signedXml.ComputeSignature()

        Dim keyInfo As New KeyInfo
        keyInfo.AddClause(New KeyInfoX509Data(oCertificado))
        signedXml.KeyInfo = keyInfo

        Dim xmlDigitalSignature As XmlElement = signedXml.GetXml()
        oDocNFE.DocumentElement.AppendChild(oDocNFE.ImportNode(xmlDigitalSignature, True))
    End Sub

#End Region

End Class
