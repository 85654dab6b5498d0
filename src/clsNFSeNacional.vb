' Signs NFS-e XML with XML digital signatures using the certificate named by the bytblFilial
' record, validates XML against schemas, and serializes objects to UTF-8 XML. Each signing routine
' loads the certificate through ObterCertificado and requires it to have a private key. It then
' builds a Reference with enveloped-signature and C14N transforms, computes the signature, and
' appends the Signature element to the document. AssinarElementos and AssinarElementosBKP sign one
' element under each matching parent and point to it by its id attribute, while Assinar and
' geraAssinaturaDigitalXMLID reference a single target. validaXML sends schema errors to
' ValidationEventHandler, which logs them and updates movimentonfe. Option Compare Text makes
' string comparisons in this file case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports RestSharp
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography           'for RSACryptoServiceProvider 
Imports System.Web.Services.Protocols
Imports CentralDranolix.Net

Partial Public Class NFSeNacional

    ''' <summary>
    ''' For each element named ParentElementName, signs its last descendant named ElementName. The
    ''' reference URI is "#" plus that descendant's AttributeName value, so an Id of "X" gives "#X".
    ''' The Signature is appended as the last child of the parent element. Both the digest and the
    ''' signature use SHA-256.
    ''' </summary>
    Public Sub AssinarElementos(bytblFilial As Recordset, Document As XmlDocument, ParentElementName As String, ElementName As String, AttributeName As String)
        Dim ElemetnIDInfRPS As XmlElement
        Dim ElemetnToSign As XmlElement
        Dim infID As String
        Dim Reference As Reference
        Dim DSigRst As SignedXml
        Dim rsaKey As RSACryptoServiceProvider
        Dim keyInfo As New KeyInfo

        ' Registers the RSA-SHA256 signature description under its algorithm identifier, so that
        ' SignedXml can resolve the SignatureMethod set further down.
        CryptoConfig.AddAlgorithm(GetType(RSAPKCS1SHA256SignatureDescription), "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")
        ' If ObterCertificado returns Nothing, or returns a certificate without a private key, the
        ' method throws before any element is signed.
        Dim objCert = ObterCertificado(bytblFilial("CertificadoBase64"), bytblFilial("Certificado"), bytblFilial("CertificadoSenha"), _
                                       bytblFilial("CertificadoA3"), bytblFilial("CertificadoA3Senha"))

        If IsNothing(objCert) Then
            Throw New Exception("Certificado Digital não encontrado")
        ElseIf Not objCert.HasPrivateKey Then
            Throw New Exception("Certificado Digital deve possuir chave privada.")
        End If

        ' The private key is exported with its private parameters and imported into a new provider
        ' built from these CspParameters, and that provider does the signing. The cast throws if
        ' the key is not an RSACryptoServiceProvider, and the export throws if the key cannot be
        ' exported.
        Dim cspParameters As New CspParameters(24)
        Dim rsaKeyTemp = CType(objCert.PrivateKey, RSACryptoServiceProvider)
        rsaKey = New RSACryptoServiceProvider(cspParameters)
        rsaKey.ImportParameters(rsaKeyTemp.ExportParameters(True))
        ' One KeyInfo is shared by every signature made in the loop, so each signature embeds the
        ' same certificate.
        keyInfo.AddClause(New KeyInfoX509Data(objCert))

        'Get the XmlElement with the required tag name
        For Each ElemetnIDInfRPS In Document.GetElementsByTagName(ParentElementName)
            If Not IsNothing(ElemetnIDInfRPS) Then
                ' GetElementsByTagName searches all descendants, and the last match is taken. If
                ' there is no match, the index is -1 and the lookup yields Nothing, so the next
                ' line throws; it also throws when the attribute is missing.
                ElemetnToSign = ElemetnIDInfRPS.GetElementsByTagName(ElementName)(ElemetnIDInfRPS.GetElementsByTagName(ElementName).Count - 1)
                infID = ElemetnToSign.Attributes.GetNamedItem(AttributeName).Value

                DSigRst = New SignedXml(ElemetnToSign) With { _
                    .SigningKey = rsaKey, _
                    .KeyInfo = keyInfo _
                }

                Reference = New Reference
                Reference.Uri = "#" & infID
                Reference.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"

                Reference.AddTransform(New XmlDsigEnvelopedSignatureTransform)
                Reference.AddTransform(New XmlDsigC14NTransform(False))

                DSigRst.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
                DSigRst.AddReference(Reference)
                DSigRst.ComputeSignature()
                ' GetXml builds the Signature in a separate document, so ImportNode is needed
                ' before the element can be appended here.
                ElemetnIDInfRPS.AppendChild(Document.ImportNode(DSigRst.GetXml, True))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Follows the same flow as AssinarElementos, with three differences. The certificate's key is
    ''' cast and used directly. No algorithm is registered. Neither the digest method nor the
    ''' signature method is set.
    ''' </summary>
    Public Sub AssinarElementosBKP(bytblFilial As Recordset, Document As XmlDocument, ParentElementName As String, ElementName As String, AttributeName As String)
        Dim ElemetnIDInfRPS As XmlElement
        Dim ElemetnToSign As XmlElement
        Dim infID As String
        Dim Reference As Reference
        Dim DSigRst As SignedXml
        Dim keyInfo As New KeyInfo

        Dim objCert = ObterCertificado(bytblFilial("CertificadoBase64"), bytblFilial("Certificado"), bytblFilial("CertificadoSenha"), _
                                       bytblFilial("CertificadoA3"), bytblFilial("CertificadoA3Senha"))

        If IsNothing(objCert) Then
            Throw New Exception("Certificado Digital não encontrado")
        ElseIf Not objCert.HasPrivateKey Then
            Throw New Exception("Certificado Digital deve possuir chave privada.")
        End If

        Dim rsaKey = CType(objCert.PrivateKey, RSACryptoServiceProvider)
        keyInfo.AddClause(New KeyInfoX509Data(objCert))

        'Get the XmlElement with the required tag name
        For Each ElemetnIDInfRPS In Document.GetElementsByTagName(ParentElementName)
            If Not IsNothing(ElemetnIDInfRPS) Then
                ElemetnToSign = ElemetnIDInfRPS.GetElementsByTagName(ElementName)(ElemetnIDInfRPS.GetElementsByTagName(ElementName).Count - 1)
                infID = ElemetnToSign.Attributes.GetNamedItem(AttributeName).Value
                DSigRst = New SignedXml(ElemetnToSign)
                DSigRst.SigningKey = rsaKey
                DSigRst.KeyInfo = keyInfo

                Reference = New Reference
                Reference.Uri = "#" & infID

                Reference.AddTransform(New XmlDsigEnvelopedSignatureTransform)
                Reference.AddTransform(New XmlDsigC14NTransform(False))
                DSigRst.AddReference(Reference)

                DSigRst.ComputeSignature()

                ElemetnIDInfRPS.AppendChild(Document.ImportNode(DSigRst.GetXml, True))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parses mensagemXML and signs the whole document, because an empty reference URI covers the
    ''' entire document. The enveloped transform keeps the appended Signature out of the digest. The
    ''' Signature ends up as the last child of the root element.
    ''' </summary>
    Private Function Assinar(mensagemXML As String, certificado As X509Certificate2) As XmlDocument
        Dim xmlDoc As New XmlDocument
        Dim RsaKey As New RSACryptoServiceProvider
        Dim keyInfo As New KeyInfo

        xmlDoc.LoadXml(mensagemXML)
        RsaKey = CType(certificado.PrivateKey, RSACryptoServiceProvider)
        keyInfo.AddClause(New KeyInfoX509Data(certificado))

        Dim signedXml As New SignedXml(xmlDoc) With {
             .SigningKey = RsaKey,
             .KeyInfo = keyInfo
         }
        Dim reference As New Reference
        reference.Uri = String.Empty
        reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        reference.AddTransform(New XmlDsigC14NTransform(False))
        signedXml.AddReference(reference)

        'assina o xml
        signedXml.ComputeSignature()
        'recupera o xml com assinatura
        Dim xmlDigitalSignature As XmlElement = signedXml.GetXml

        'adiciona ao xml
        xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xmlDigitalSignature, True))
        Return xmlDoc
    End Function

    ''' <summary>
    ''' Loads byXSD for the NFS-e namespace and an XML-DSig schema from a file named
    ''' xmldsig-core-schema.xsd in the same folder, then reads the whole document through a
    ''' validating reader. Errors while loading the schemas happen before the Try and reach the
    ''' caller. Exceptions raised while reading are only written to the console.
    ''' </summary>
    Public Sub validaXML(byXML As XmlDocument, byXSD As String, byVersaoNFE As String)
        'adicionar esquema de xsd 
        Dim schemas As New XmlSchemaSet()
        schemas.Add("http://www.sped.fazenda.gov.br/nfse", byXSD)
        ' These settings are used only to read the signature schema file, so that file may contain
        ' a DTD. The document itself is read with DTDs ignored and no resolver.
        Dim settings1 = New XmlReaderSettings() With {
            .DtdProcessing = DtdProcessing.Parse,
            .XmlResolver = New XmlUrlResolver
        }

        Using reader As XmlReader = XmlReader.Create(Path.Combine(Path.GetDirectoryName(byXSD), "xmldsig-core-schema.xsd"), settings1)
            schemas.Add("http://www.w3.org/2000/09/xmldsig#", reader)
        End Using

        Dim settings As New XmlReaderSettings With {
            .DtdProcessing = DtdProcessing.Ignore,
            .XmlResolver = Nothing,
            .ValidationType = ValidationType.Schema,
            .Schemas = schemas
        }
        ' With a handler attached, schema violations raise events instead of exceptions, so
        ' reading continues past each error.
        AddHandler settings.ValidationEventHandler, AddressOf Me.ValidationEventHandler

        AddHandler settings.ValidationEventHandler, AddressOf Me.ValidationCallBack
        Try
            ' InnerXml serializes the document as it is now, so validation also covers any
            ' Signature already appended.
            Using xmlReader As XmlReader = XmlReader.Create(New StringReader(byXML.InnerXml), settings)
                While xmlReader.Read()
                End While
            End Using
        Catch ex As Exception
            Console.WriteLine("Erro ao validar: " & ex.Message)
        End Try
    End Sub

    Public Sub ValidationCallBack(sender As Object, e As ValidationEventArgs)
    End Sub

    ''' <summary>
    ''' Runs once for each validation error or warning. Each call logs the line, column and message
    ''' through Imprime for errControle. It then runs an update on the movimentonfe row whose
    ''' controle equals errControle, using the text built from rsFilial, where Lote is 0.
    ''' </summary>
    Public Sub ValidationEventHandler(sender As Object, e As ValidationEventArgs)
        Dim rsFilial As New Recordset
        Dim MensagemErroXML As String = "Erro na linha: " & e.Exception.LineNumber _
                                        & ", coluna: " & e.Exception.LinePosition & ", mensagem: " & e.Exception.Message
        MensagemErroXML = MensagemErroXML.ToString

        Imprime(MensagemErroXML, errControle, Imprime_Modo.LogMensagem, 0, 0)

        rsFilial.Clear()
        rsFilial.Add("Lote", 0, Recordset.TP.Inteiro)
        fCommander.AtribuirDataOperador(rsFilial)
        'atualiza a linha com erro
        fDB.Execute("update movimentonfe " & rsFilial.Update(False) & " where controle = " & errControle)
    End Sub

    ''' <summary>
    ''' Signs the whole document with the reference "#ID" plus byChave, so byChave "123" gives
    ''' "#ID123". An element with that id must therefore exist in the document. KeyInfo is assigned
    ''' after ComputeSignature; it is not covered by the signed references but still appears in
    ''' GetXml.
    ''' </summary>
    Private Overloads Sub geraAssinaturaDigitalXMLID(bytblFilial As Recordset, ByRef oDocNFE As XmlDocument, byChave As String)
        Dim objCert = ObterCertificado(bytblFilial("CertificadoBase64"), bytblFilial("Certificado"), bytblFilial("CertificadoSenha"), _
                           bytblFilial("CertificadoA3"), bytblFilial("CertificadoA3Senha"))

        If IsNothing(objCert) Then
            Throw New Exception("Certificado Digital não encontrado")
        ElseIf Not objCert.HasPrivateKey Then
            Throw New Exception("Certificado Digital deve possuir chave privada.")
        End If

        Dim reference As New Reference
        reference.Uri = "#ID" + byChave
        reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        reference.AddTransform(New XmlDsigC14NTransform())

        Dim signedXml As New SignedXml(oDocNFE)
        signedXml.SigningKey = objCert.PrivateKey
        signedXml.AddReference(reference)
        signedXml.ComputeSignature()

        Dim keyInfo As New KeyInfo()
        keyInfo.AddClause(New KeyInfoX509Data(objCert))
        signedXml.KeyInfo = keyInfo

        Dim xmlDigitalSignature As XmlElement = signedXml.GetXml
        oDocNFE.DocumentElement.AppendChild(oDocNFE.ImportNode(xmlDigitalSignature, True))
    End Sub

    ''' <summary>
    ''' Replaces every comma with a period, so "1234,56" becomes "1234.56". Existing periods are
    ''' kept, so "1.234,56" becomes "1.234.56".
    ''' </summary>
    Public Function CPonto(ByVal byValor As String) As String
        '-> Coloca o ponto no numero
        Return Replace(byValor, ",", ".")
    End Function

    ''' <summary>
    ''' The namespace map holding only an empty name leaves the xsi and xsd declarations off the
    ''' root element. Utf8StringWriter makes the XML declaration state UTF-8.
    ''' </summary>
    Private Shared Function SerializarXML(obj As Object) As String
        Dim serializer As New XmlSerializer(obj.GetType())
        Using writer As New Utf8StringWriter()
            serializer.Serialize(writer, obj, New XmlSerializerNamespaces({XmlQualifiedName.Empty}))
            Return writer.ToString()
        End Using
    End Function

    Public Enum Imprime_Modo As Integer
        Log = 0
        LogMensagem = 1
        LogMensagemStatus = 2
        LogMensagemStatusCancelar = 3
        LogMensagemDanfe = 4
        LogNaoGravaMensagem = 5
    End Enum

    Public Enum TagTipo As Byte
        Decimal_0 = 0
        Texto_2 = 2
        Data_Hora_3 = 3
    End Enum

End Class

''' <summary>
''' StringWriter reports UTF-16 by default. Overriding Encoding makes writers that read this
''' property, such as XmlSerializer, declare UTF-8, while the text is still held as a .NET string.
''' </summary>
Public Class Utf8StringWriter
    Inherits StringWriter
    Public Overrides ReadOnly Property Encoding() As Encoding
        Get
            Return Encoding.UTF8
        End Get
    End Property
End Class
