' Builds and signs electronic invoice data. geraAssinaturaDigitalXML signs an invoice XmlDocument
' in place with the branch certificate, referencing the element whose Id is "NFe" plus the access
' key. The two key calculators build a 43-character access key from branch, date, document,
' series, note and an 8-digit random number, and append a mod-11 check digit. They then write the
' key, number, batch and digit back to the MovimentoNFE row, so the key must exist before that
' row's XML is signed. Text comparison is on for the whole file, so every string = test and InStr
' here ignore case.
Option Compare Text

Imports System.Drawing
Imports System.Reflection.Assembly
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Windows.Forms.VisualStyles
Imports System.Xml
Imports System.Xml.Serialization
Imports CentralDranolix.Net
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports MessagingToolkit.Barcode
Imports Microsoft.VisualBasic.FileIO
Imports MimeKit
Imports PdfiumViewer
Imports System.Security.Cryptography.Pkcs.SignedCms
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports RestSharp.Authenticators
Imports System.Security

Partial Public Class NFE

#Region "[ Base 64 ]"

#End Region

#Region "[ Assinatura Digital XML ]"
    ''' <summary>
    ''' The document is changed in place: a Signature element is appended as the last child of the
    ''' root. The key must match an Id attribute in the document, or ComputeSignature cannot resolve
    ''' the "#NFe" reference.
    ''' </summary>
    Private Sub geraAssinaturaDigitalXML(bytblFilial As Recordset, byChave As String, ByRef oDocNFE As XmlDocument)
        Dim oCertificado As X509Certificate2
        oCertificado = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))

        ' Signing needs the private key, so a missing certificate and a public-only certificate
        ' both stop here with an exception before any XML is touched.
        If (oCertificado Is Nothing) Then
            Throw New Exception("Certificado Digital não encontrado")
        End If
        If Not (oCertificado.HasPrivateKey) Then
            Throw New Exception("Certificado Digital deve possuir chave privada.")
        End If

        Dim csp As RSACryptoServiceProvider
        ' A non-blank CertificadoA3 field selects the certificate's own key object. Otherwise the
        ' RSA parameters, including private ones (True), are copied into a new provider of type
        ' 24, and that copy becomes the signing key.
        If Not Trim(bytblFilial.Fields("CertificadoA3")) = "" Then

            csp = oCertificado.PrivateKey
        Else
            Dim cp As New System.Security.Cryptography.CspParameters(24)
            Dim rsaKey As RSACryptoServiceProvider = oCertificado.PrivateKey
            csp = New RSACryptoServiceProvider(cp)
            csp.ImportParameters(rsaKey.ExportParameters(True))
        End If
        Dim oReference As New System.Security.Cryptography.Xml.Reference
        oReference.Uri = "#NFe" & byChave
        ' The enveloped transform leaves the Signature element out of the digest once it is
        ' inserted. C14N canonicalizes the referenced node, so whitespace or attribute-order
        ' differences do not change the hash.
        oReference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        oReference.AddTransform(New XmlDsigC14NTransform())
        oReference.DigestMethod = "http://www.w3.org/2000/09/xmldsig#sha1"
        Dim oSignedXml As New SignedXml(oDocNFE)
        oSignedXml.SigningKey = csp
        oSignedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"
        oSignedXml.AddReference(oReference)

        Dim oKeyInfo As New KeyInfo
        ' Embedding the certificate in KeyInfo lets a receiver check the signature without a
        ' separate copy of the public key.
        oKeyInfo.AddClause(New KeyInfoX509Data(oCertificado))
        oSignedXml.KeyInfo = oKeyInfo
        oSignedXml.ComputeSignature()

        Dim xmlDigitalSignature As System.Xml.XmlElement = oSignedXml.GetXml()
        oDocNFE.DocumentElement.AppendChild(oDocNFE.ImportNode(xmlDigitalSignature, True))
    End Sub
#End Region

    ''' <summary>
    ''' Returns the 44-digit key, or an empty string when the branch UF has no row in ufregiao; in
    ''' that case the problem is reported through Imprime and nothing is written. A non-zero stored
    ''' numero for the same controle is reused, so recalculating the key for an existing row gives
    ''' the same random part.
    ''' </summary>
    Public Function CalcularChaveNFE2(bytblNFE As Recordset, bytblFilial As Recordset, byData As String, byNota As Long, bySerieNFE As String, byLote As Long, bytpEmis As Long) As String
        Dim rst As New Recordset
        Dim tblNFE As New Recordset
        Dim tblNFENumeros As New Recordset
        Dim tblNumero As New Recordset
        Dim bynumero As Long
        Dim byKey As String, bythiago As Long, bySoma As Long, byMod As Long
        Dim soTeste As String
        byKey = ""

        fCommander.GravarLog("CalcularChaveNFE2 - 1 " & Now, True)


        rst.Open("select * from ufregiao where estado = '" & Replace(bytblFilial.Fields("UF") & "", "'", "''") & "'", dbNFE)
        If (rst.EOF) Then
            fCommander.GravarLog("CalcularChaveNFE2 - 2 " & Now, True)
            Dim bydescricao As String = "Codigo do IBGE para estado [" & bytblFilial.Fields("UF") & "] não encontrado!"
            Imprime(bydescricao, bytblNFE.Fields("controle"), 0, True, True, False, 0)
        Else
            fCommander.GravarLog("CalcularChaveNFE2 - 3 " & Now, True)
            bynumero = 0
            tblNumero.Open("select numero from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where controle = " & bytblNFE.Fields("controle"), dbNFE)
            If (Not (tblNumero.EOF)) Then
                bynumero = tblNumero.Fields("Numero")
                ' A stored number above 99999999 cannot fit the 8 positions of the key, so it is
                ' treated as absent and a new one is drawn.
                If (bynumero > 99999999) Then
                    bynumero = 0
                End If
            End If

            fCommander.GravarLog("CalcularChaveNFE2 - 4 " & Now, True)

            If (bynumero = 0) Then
                soTeste = "00000000, 11111111, 22222222, 33333333," & vbCrLf &
                          "                                       44444444, 55555555, 66666666, 77777777, 88888888, 99999999, 12345678," & vbCrLf &
                          "                                       23456789, 34567890, 45678901, 56789012, 67890123, 78901234, 89012345," & vbCrLf &
                          "                                       90123456, 01234567"
                ' Draws from 1 to 99999999 and repeats while that number already belongs to
                ' another MovimentoNFE row or occurs inside soTeste. InStr matches substrings of
                ' the unpadded number, so for example 1234 is also rejected because it occurs
                ' inside 12345678.
                Do
                    Randomize()
                    bynumero = Int((99999999 * Rnd()) + 1)
                    tblNumero.Open("select * from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where numero = " & bynumero, dbNFE)
                Loop While Not (tblNumero.EOF And InStr(soTeste, bynumero) = 0)
            End If
            fCommander.GravarLog("CalcularChaveNFE2 - 5 " & Now, True)

            ' Key layout: 2-digit IBGE state code, two-digit year and two-digit month, 14-digit
            ' document, model, 3-digit series, 9-digit note, emission type, 8-digit random number.
            ' The document keeps only its digits and is zero-padded, so "123" becomes
            ' 00000000000123.
            byKey = Format(rst.Fields("codigoibge"), "00") & Format(CDate(byData), "yyMM") & Format(CDbl(fCommander.ValNull(fCommander.SoNumeros(bytblFilial.Fields("Documento")), "**")), "00000000000000") & bytblNFE.Fields("ModeloNFe") & Format(CDbl(bySerieNFE), "000") & Format(byNota, "000000000") & bytpEmis & Format(bynumero, "00000000")

            fCommander.GravarLog("CalcularChaveNFE2 - 6 " & Now, True)


            ' Weights run 2 to 9 from the rightmost digit and then restart at 2. The last digit is
            ' multiplied by 2, the one before by 3, and the ninth from the right by 2 again.
            byMod = 2
            bySoma = 0
            For bythiago = Len(byKey) To 1 Step -1
                bySoma = bySoma + (byMod * CDbl(Mid(byKey, bythiago, 1)))
                byMod = byMod + 1
                If (byMod = 10) Then
                    byMod = 2
                End If
            Next bythiago

            ' The check digit is 11 minus the sum mod 11, and a result of 10 or 11 becomes 0. A
            ' sum of 105 gives 105 mod 11 = 6 and digit 5. A sum of 100 gives remainder 1, so 10,
            ' which becomes 0.
            Dim nDigVerif As Long = 11 - (bySoma Mod 11)
            If nDigVerif > 9 Then
                nDigVerif = 0
            End If

            byKey = byKey & nDigVerif


            tblNFENumeros.Clear()
            tblNFENumeros.Add("chave", byKey, Recordset.TP.S)
            tblNFENumeros.Add("numero", bynumero, Recordset.TP.D)
            tblNFENumeros.Add("lote", byLote, Recordset.TP.D)
            tblNFENumeros.Add("digito", nDigVerif, Recordset.TP.F)
            fCommander.AtribuirDataOperador(tblNFENumeros)
            dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " + tblNFENumeros.Update() + " where controle = " & bytblNFE.Fields("controle"))
            fCommander.GravarLog("CalcularChaveNFE2 - 7 " & Now, True)

            tblNFENumeros.Add("")
            tblNFENumeros.Add("FilialNfe", bytblFilial.Fields("codigo"), Recordset.TP.D)
            tblNFENumeros.Add("NotaNfe", byNota, Recordset.TP.D)
            tblNFENumeros.Add("SerieNfe", bySerieNFE, Recordset.TP.S)
            tblNFENumeros.Add("DataNfe", byData, Recordset.TP.T)
            fCommander.AtribuirDataOperador(tblNFENumeros)
            ' Errors from this second update are ignored. The key, number, batch and digit written
            ' by the first update stay in place even if this one fails.
            On Error Resume Next
            dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " + tblNFENumeros.Update() + " where controle = " & bytblNFE.Fields("controle"))
            On Error GoTo 0
        End If
        fCommander.GravarLog("CalcularChaveNFE2 - 8 " & Now, True)


        Return byKey
    End Function


    ''' <summary>
    ''' Picks the IPI tax situation code by precedence: a non-empty item value wins, then a
    ''' non-empty product value, and otherwise the taxation table's value is returned even when it
    ''' is blank.
    ''' </summary>
    Public Function CSTIPI(bytblItemNFE As Recordset, byTblProduto As Recordset, bytblTributacao As Recordset) As String

        If bytblItemNFE.Fields("cstipi") = "" And byTblProduto.Fields("cstipi") = "" Then
            Return bytblTributacao.Fields("cstipi")
        ElseIf bytblItemNFE.Fields("cstipi") = "" Then
            Return byTblProduto.Fields("cstipi")
        Else
            Return bytblItemNFE.Fields("cstipi")
        End If

    End Function


    ''' <summary>
    ''' Appends texts linked to byControle onto the caller's strings through ByRef. Type 3 goes to
    ''' infAdFisco; type 2, and type 6 when the romaneio setting is 1, go to infCpl. Existing
    ''' content is joined without a separator, so "X" plus text "A" becomes "XA".
    ''' </summary>
    Public Sub CarregarTextos(byControle As Long, ByRef infCpl As String, ByRef infAdFisco As String)
        Dim bytblTexto As New Recordset
        Dim bySQL As String
        Dim iImprimirRomaneioEmbarque As Byte
        ' The starting lengths are kept so that the final trim only happens when this call added
        ' at least one text.
        Dim iLenAdFisco As Integer = Len(infAdFisco)
        Dim iLenCpl As Integer = Len(infCpl)

        iImprimirRomaneioEmbarque = fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaochkImprimirRomaneioEmbarque", dbNFE), "**")
        bySQL = "select *"

        bySQL = bySQL & " from " & fBaseCupom & ".MovimentoTexto as MovimentoTexto"
        bySQL = bySQL & " where ("
        bySQL = bySQL & " tipoobs = 2"
        bySQL = bySQL & " or tipoobs = 3"
        If iImprimirRomaneioEmbarque = 1 Then
            bySQL = bySQL & " or tipoobs = 6"
        End If
        bySQL = bySQL & " )"

        bySQL = bySQL & " and ItemControle =  " & byControle
        ' Any non-empty NotaSaidaOrdemTexto setting sorts by ordem only. Otherwise rows with a
        ' higher informado value come first, then by ordem, with controle breaking ties.
        If fCommander.BuscaEntradaPadrao("NotaSaidaOrdemTexto", dbNFE) <> "" Then
            bySQL = bySQL & " order by ordem, controle"
        Else
            bySQL = bySQL & " order by informado desc, ordem, controle"
        End If

        bytblTexto.Open(bySQL, dbNFE)
        If (Not (bytblTexto.EOF)) Then
            Do While (Not (bytblTexto.EOF))
                If (bytblTexto.Fields("tipoobs") = 3) Then
                    infAdFisco = infAdFisco & bytblTexto.Fields("Texto") & " ** "
                End If
                ' For infCpl starting empty with texts "A" and "B", the loop builds "A ** B ** ".
                If bytblTexto.Fields("tipoobs") = 2 Or (iImprimirRomaneioEmbarque = 1 And bytblTexto.Fields("tipoobs") = 6) Then
                    infCpl = infCpl & bytblTexto.Fields("Texto") & " ** "
                End If
                bytblTexto.MoveNext()
            Loop
            ' Removes the trailing " ** " separator from each value that this record added
            ' text to.
            If Len(infAdFisco) > iLenAdFisco Then infAdFisco = Left(infAdFisco, Len(infAdFisco) - 4)
            If Len(infCpl) > iLenCpl Then infCpl = Left(infCpl, Len(infCpl) - 4)
        End If

    End Sub

    ''' <summary>
    ''' Turns a decimal comma into a dot, e.g. "12,50" becomes "12.50". Every comma is replaced, so
    ''' a thousands separator would turn into a dot as well.
    ''' </summary>
    Public Function CPonto(ByVal byValor As String) As String
        Return Replace(byValor, ",", ".")
    End Function

    ''' <summary>
    ''' Same flow and stored fields as CalcularChaveNFE2. The difference is that the document only
    ''' has ".", "/" and "-" removed, keeping letters, and each key character is weighted by its
    ''' character code minus 48.
    ''' </summary>
    Public Function CalcularChaveNFEAlfaNumerica(bytblNFE As Recordset, bytblFilial As Recordset, byData As String, byNota As Long, bySerieNFE As String, byLote As Long, bytpEmis As Long) As String
        Dim rst As New Recordset
        Dim tblNFE As New Recordset
        Dim tblNFENumeros As New Recordset
        Dim tblNumero As New Recordset
        Dim bychave As String
        Dim bynumero As Long
        Dim byKey(42) As Byte
        Dim bythiago As Integer
        Dim bySoma As Long
        Dim byMod As Long
        Dim nDig As Long

        Dim soTeste As String
        bychave = ""


        fCommander.GravarLog("CalcularChaveNFEAlfaNumerica - 1 " & Now, True)

        rst.Open("select * from ufregiao where estado = '" & Replace(bytblFilial.Fields("UF") & "", "'", "''") & "'", dbNFE)
        If (rst.EOF) Then
            fCommander.GravarLog("CalcularChaveNFEAlfaNumerica - 2 " & Now, True)
            Dim bydescricao As String = "Codigo do IBGE para estado [" & bytblFilial.Fields("UF") & "] não encontrado!"
            Imprime(bydescricao, bytblNFE.Fields("controle"), 0, True, True, False, 0)
        Else
            fCommander.GravarLog("CalcularChaveNFEAlfaNumerica - 3 " & Now, True)
            bynumero = 0
            tblNumero.Open("select numero from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where controle = " & bytblNFE.Fields("controle"), dbNFE)
            If (Not (tblNumero.EOF)) Then
                bynumero = tblNumero.Fields("Numero")
                If (bynumero > 99999999) Then
                    bynumero = 0
                End If
            End If

            fCommander.GravarLog("CalcularChaveNFEAlfaNumerica - 4 " & Now, True)

            If (bynumero = 0) Then
                soTeste = "00000000, 11111111, 22222222, 33333333," & vbCrLf &
                          "                                       44444444, 55555555, 66666666, 77777777, 88888888, 99999999, 12345678," & vbCrLf &
                          "                                       23456789, 34567890, 45678901, 56789012, 67890123, 78901234, 89012345," & vbCrLf &
                          "                                       90123456, 01234567"
                Do
                    Randomize()
                    bynumero = Int((99999999 * Rnd()) + 1)
                    tblNumero.Open("select * from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where numero = " & bynumero, dbNFE)
                Loop While Not (tblNumero.EOF And InStr(soTeste, bynumero) = 0)
            End If
            fCommander.GravarLog("CalcularChaveNFEAlfaNumerica - 5 " & Now, True)

            ' The document is stripped, trimmed and left-padded with "0" to 14 characters; a value
            ' longer than 14 is not cut. This keeps any letters in the document in the key.
            bychave = Format(rst.Fields("codigoibge"), "00") & Format(CDate(byData), "yyMM") & bytblFilial.Fields("documento").ToString.Replace(".", "").Replace("/", "").Replace("-", "").Trim.PadLeft(14, "0"c) & bytblNFE.Fields("ModeloNFe") & Format(CDbl(bySerieNFE), "000") & Format(byNota, "000000000") & bytpEmis & Format(bynumero, "00000000")
            fCommander.GravarLog("CalcularChaveNFEAlfaNumerica - 6 " & Now, True)

            ' Reads positions 0 to 42, so bychave must have at least 43 characters. '0' to '9' map
            ' to 0 to 9 and 'A' maps to 17, so letters take part in the weighted sum.
            For bythiago = 0 To 42
                byKey(bythiago) = CByte(Asc(bychave.Chars(bythiago)) - 48)
            Next bythiago
            byMod = 2
            bySoma = 0
            ' The walk is from the rightmost of the 43 values with weights 2 to 9 repeating. A
            ' result of 10 or 11 becomes 0, as in the numeric version.
            For bythiago = 42 To 0 Step -1
                bySoma = bySoma + Convert.ToInt32(byKey(bythiago)) * byMod
                byMod = byMod + 1
                If (byMod > 9) Then
                    byMod = 2
                End If
            Next bythiago
            nDig = 11 - (bySoma Mod 11)
            If (nDig >= 10) Then
                nDig = 0
            End If
            bychave = bychave & nDig

            tblNFENumeros.Clear()
            tblNFENumeros.Add("chave", bychave, Recordset.TP.S)
            tblNFENumeros.Add("numero", bynumero, Recordset.TP.D)
            tblNFENumeros.Add("lote", byLote, Recordset.TP.D)
            tblNFENumeros.Add("digito", nDig, Recordset.TP.F)
            fCommander.AtribuirDataOperador(tblNFENumeros)
            dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " + tblNFENumeros.Update() + " where controle = " & bytblNFE.Fields("controle"))

            fCommander.GravarLog("CalcularChaveNFEAlfaNumerica - 7 " & Now, True)

            tblNFENumeros.Add("")
            tblNFENumeros.Add("FilialNfe", bytblFilial.Fields("codigo"), Recordset.TP.D)
            tblNFENumeros.Add("NotaNfe", byNota, Recordset.TP.D)
            tblNFENumeros.Add("SerieNfe", bySerieNFE, Recordset.TP.S)
            tblNFENumeros.Add("DataNfe", byData, Recordset.TP.T)
            fCommander.AtribuirDataOperador(tblNFENumeros)
            On Error Resume Next
            dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " + tblNFENumeros.Update() + " where controle = " & bytblNFE.Fields("controle"))
            On Error GoTo 0
        End If

        fCommander.GravarLog("CalcularChaveNFEAlfaNumerica - 8 " & Now, True)


        Return bychave
    End Function

#Region "[ Impressão QrCode ]"

    ''' <summary>
    ''' Checks the service status for every pending request (status 0) of branches that use NF-e and
    ''' are active, for version 4.00 branches only. Afterwards it records the current machine name
    ''' in the RodandoNFe entry.
    ''' </summary>
    Public Sub LerStatus()
        Dim tblNFEStatus As New Recordset
        Dim tblFilial As New Recordset

        tblNFEStatus.Open("select NFeStatusServico.Controle, NFeStatusServico.TpEmisConsulta, NFeStatusServico.Filial, NFeStatusServico.ModeloNFe from NFeStatusServico INNER JOIN CRP0001..Filial ON NFeStatusServico.Filial = Filial.Codigo where NFeStatusServico.status = 0 AND Filial.UsarNFe = 1 AND Filial.Inativo = 0", dbNFE)
        If Not tblNFEStatus.EOF Then
            Do While Not tblNFEStatus.EOF
                tblFilial.Open("select Filial.Codigo, CertificadoSenha, Certificado, CertificadoBase64, CertificadoA3Senha, certificadoA3, ambientenfe,versaonfe,usarnfe,Filial.nome,Filial.razaosocial, filial.endereco,NUMEROENDERECO,filial.bairro,filial.cep, documento,filial.uf, cidade.codigomunicipiofol as CidadeIBGE, cidade.nome as nomecidade, filial.uf, codpais,fone,filial.ie, Filial.TpEmissao from " & fBaseCRP & ".Filial as Filial left join cidade on filial.codigocidade = cidade.codigo where filial.codigo = " & tblNFEStatus.Fields("Filial"), dbNFE)
                ' A missing branch reports on that request and leaves the whole routine. Later
                ' pending rows are not processed and RodandoNFe is not written on that run.
                If tblFilial.EOF Then
                    ImprimeStatusServico(tblNFEStatus.Fields("Controle"), "Filial [" & tblNFEStatus.Fields("Filial") & "] não encontrada...", 2)
                    Exit Sub
                End If

                ' Requests for branches on any other versaonfe value are skipped without a status
                ' update, so their rows keep status 0 unless changed elsewhere.
                If tblFilial.Fields("versaonfe") = "4.00" Then
                    NfeStatusServico4(tblFilial, tblNFEStatus.Fields("Controle"), tblNFEStatus.Fields("ModeloNFe"), fCommander.ValNull(tblNFEStatus.Fields("TpEmisConsulta"), "1"))
                End If

                tblNFEStatus.MoveNext()

            Loop

            fCommander.GravaEntradaPadrao("RodandoNFe", "NFe rodando no computador: " & Environment.MachineName, dbNFE)

        End If
    End Sub

#End Region

#Region "EnviaNFEAssincrono"

#End Region

#Region "EnviaNFCe"

#End Region

#Region "consultaCadastroWs"

#End Region
End Class
