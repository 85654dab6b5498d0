' Writes issued NFCom documents to disk and to the database, and loads the NFCom schema. SalvarNFE
' reads one record by Controle and hands each row to SalvarXMLDistribuicao, which wraps the stored
' XML with its authorization protocol, saves it, renders the PDF and sets the DANFE flag;
' cancellations go through SalvarXMLDistribuicaoCancelamento. GravaNFERepositorioControle calls
' SalvarNFE once for each destination folder. Option Compare Text makes every string = and <> here
' case-insensitive, including key matches and file-name checks.
Option Compare Text

Imports System.Xml.Serialization
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports CentralDranolix.Net
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Text

Partial Public Class NFCom

    ''' <summary>
    ''' Version whose schema is held in ds; CarregaXSDeSchema reloads only when asked for a
    ''' different version, and sets this only after a successful read.
    ''' </summary>
    Dim fVersaoCarregada As String
    ''' <summary>
    ''' Namespace given to the root elements NFComProc and procCancNFe that both distribution
    ''' builders create.
    ''' </summary>
    Dim xmlNameSpace As String
    ''' <summary>
    ''' Schema DataSet filled by CarregaXSDeSchema and replaced each time a new version is loaded.
    ''' </summary>
    Dim ds As DataSet

    ''' <summary>
    ''' Used as the database prefix of FilialRepositorioXML in GravaNFERepositorioControle.
    ''' </summary>
    Dim fBaseCRP As String 'Grupo de tabelas de CRP

    ''' <summary>
    ''' Joins NFE and MovimentoNFE on byControle. Rows with Status 3, 4 or 6 go to
    ''' SalvarXMLDistribuicao. For other rows, a DANFE of 1 is reset to 0. Unless bySomentePDF is
    ''' set, a cancellation XML is also written. When no row exists, DANFE is set to 2 and a message
    ''' is printed.
    ''' </summary>
    Public Sub SalvarNFE(ByVal byCaminho As String, ByVal byControle As Double, ByVal bySomentePDF As Boolean)
        Dim tblNFE As New CentralDranolix.Net.Recordset
        Dim tblUpdate As New CentralDranolix.Net.Recordset

        'Verificando se o caminho existe
        If Not Directory.Exists(byCaminho) Then
            Directory.CreateDirectory(byCaminho)
        End If
        ' Chr(92) is a backslash, so "C:\Rep" becomes "C:\Rep\", while "C:\Rep\" and "C:/Rep/" are
        ' left as they are; file names are then appended directly.
        If Right(byCaminho, 1) = Chr(92) Or Right(byCaminho, 1) = "/" Then Else byCaminho = byCaminho + "\"

        'Selecionando NFE
        tblNFE.Open("SELECT MovimentoNFE.Controle, MovimentoNFE.QRCodeLink, MovimentoNFE.ModeloNFe" &
                    ", MovimentoNFE.FilialNFE" &
                    ", NFE.XMLDistribuicaoCancelamento" &
                    ", Protocolo" &
                    ", Versao" &
                    ", Chave" &
                    ", xml" &
                    ", MensagemErro" &
                    ", RetConsReciNFe" &
                    ", RetConsSitNFe" &
                    ", RetCancNFe" &
                    ", CancNFe" &
                    ", StatusCancelar" &
                    ", Status" &
                    ", NotaNFe" &
                    ", ProtocoloCancelar" &
                    ", DataNFE" &
                    ", DANFE " &
                    "FROM " & fBaseNFE & ".NFE AS NFE " &
                    "INNER JOIN " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE " &
                    "ON MovimentoNFE.Controle = NFE.Controle " &
                    "WHERE MovimentoNFE.Controle = " & byControle, dbNFCom)
        'Salvando XML de distribuição - Grava apenas para xml´s aprovados, alinha DANFE
        If Not tblNFE.EOF Then
            Do Until tblNFE.EOF
                ' Status 6 is also let through here because SalvarXMLDistribuicao accepts it even
                ' when no authorization protocol is found.
                If tblNFE.Fields("Status") = 3 Or tblNFE.Fields("Status") = 4 Or tblNFE.Fields("Status") = 6 Then
                    SalvarXMLDistribuicao(tblNFE, byCaminho, bySomentePDF)
                Else
                    If tblNFE.Fields("DANFE") = 1 Then
                        ' tblUpdate builds the text placed between the table name and WHERE: Add()
                        ' starts it, named Adds give the columns, and AtribuirDataOperador adds
                        ' its own fields.
                        tblUpdate.Add()
                        tblUpdate.Add("DANFE", 0)
                        fCommander.AtribuirDataOperador(tblUpdate)
                        dbNFCom.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblUpdate.Update & " where controle = " & byControle)
                    End If
                End If

                'Xml´s de cancelamento, sem DANFE
                If Not bySomentePDF Then
                    ' A cancellation is rebuilt from cancnfe and retCancNFe only when no finished
                    ' xmldistribuicaocancelamento is stored; otherwise the stored text is written
                    ' verbatim to <Chave>-Canc.xml.
                    If tblNFE.Fields("Statuscancelar") = 3 Or tblNFE.Fields("Statuscancelar") = 4 Then
                        If Trim(tblNFE.Fields("xmldistribuicaocancelamento")) = "" Then
                            SalvarXMLDistribuicaoCancelamento(tblNFE.Fields("cancnfe"), tblNFE.Fields("retCancNFe"), tblNFE.Fields("Chave"), byCaminho & tblNFE.Fields("Chave") & "-Canc.xml", tblNFE.Fields("Versao"))
                        Else
                            ' False overwrites any existing file, and UTF8Encoding(False) writes
                            ' UTF-8 without a byte-order mark.
                            Dim sw = New System.IO.StreamWriter(byCaminho & tblNFE.Fields("Chave") & "-Canc.xml", False, New UTF8Encoding(False), 512)
                            sw.Write(tblNFE.Fields("xmldistribuicaocancelamento"))
                            sw.Close()
                        End If
                    End If
                End If

                ' Without this advance the Do Until loop would never reach EOF.
                tblNFE.MoveNext()
            Loop
        Else
            tblUpdate.Add()
            tblUpdate.Add("DANFE", 2) '2 - Erro
            fCommander.AtribuirDataOperador(tblUpdate)
            dbNFCom.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblUpdate.Update & " where controle = " & byControle)
            Imprime("Não foi possível salvar XML/DANFE. Erro: XML não encontrado", byControle, 0, False)
        End If
    End Sub

    ''' <summary>
    ''' The untyped return value doubles as a progress label: each stage assigns its name, so the
    ''' Catch message reports the stage reached. It returns "Montando PDF" after a full run, or
    ''' "Criando node com xml" when it leaves for lack of a protocol.
    ''' </summary>
    Public Function SalvarXMLDistribuicao(ByVal byTblNFe As CentralDranolix.Net.Recordset, ByVal byCaminho As String, Optional ByVal bySomentePDF As Boolean = False)
        Dim oDocNFE As New XmlDocument
        Dim oNFeProc As XmlElement = oDocNFE.CreateElement("NFComProc", xmlNameSpace)
        Dim oDocNode As XmlDocumentFragment = oDocNFE.CreateDocumentFragment
        Dim oRetConsNFe As New XmlDocument
        Dim oProtenviNFe As XmlElement = Nothing
        Dim I As Long
        Dim XMLNFe As String
        Dim Arquivo As String
        Dim XMLTemp As String
        Dim Autorizado As Boolean = False
        Dim tblUpdate As New CentralDranolix.Net.Recordset

        SalvarXMLDistribuicao = ""
        Try
            SalvarXMLDistribuicao = "Lendo xml"
            XMLNFe = byTblNFe.Fields("xml")
            Arquivo = byCaminho & byTblNFe.Fields("Chave")

            'Reescrevendo cabeçalho para bater com as demais NFe que recebemos
            oDocNFE.AppendChild(oDocNFE.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'"))
            ' The root's versao attribute is copied from the record's Versao column.
            oNFeProc.SetAttribute("versao", byTblNFe.Fields("Versao")) 'PL_008i2
            oDocNFE.AppendChild(oNFeProc)

            'Inserindo XML da NFe
            oDocNode = oDocNFE.CreateDocumentFragment
            ' Parsing the stored document as a fragment places it as the first child of NFComProc;
            ' text that is not well formed throws, and the Catch sets DANFE to 2.
            oDocNode.InnerXml = XMLNFe
            oNFeProc.AppendChild(oDocNode)

            SalvarXMLDistribuicao = "Lendo xml retorno consulta"
            Autorizado = False
            ' A null column becomes "", so a blank reply is skipped instead of handed to LoadXml.
            XMLTemp = fCommander.ValNull(byTblNFe.Fields("retconsrecinfe"), "")
            If Trim(XMLTemp) <> "" Then
                oRetConsNFe.LoadXml(XMLTemp)

                'Verificar se existe o protocolo de autorização
                For I = 0 To oRetConsNFe.GetElementsByTagName("protNFCom").Count - 1
                    oProtenviNFe = oRetConsNFe.GetElementsByTagName("protNFCom").Item(I)
                    If (oProtenviNFe.GetElementsByTagName("cStat").Item(0).InnerText = "100" Or
                            oProtenviNFe.GetElementsByTagName("cStat").Item(0).InnerText = "150") And
                            oProtenviNFe.GetElementsByTagName("chNFCom").Item(0).InnerText = byTblNFe.Fields("Chave") Then
                        Autorizado = True
                        Exit For
                    End If
                Next
            End If

            SalvarXMLDistribuicao = "Lendo xml retorno transmissao"
            ' retconssitnfe is consulted only when retconsrecinfe gave no match; LoadXml replaces
            ' the earlier content of oRetConsNFe, and the same match rules apply.
            If Autorizado = False Then
                XMLTemp = fCommander.ValNull(byTblNFe.Fields("retconssitnfe"), "")
                If Trim(XMLTemp) <> "" Then
                    oRetConsNFe.LoadXml(XMLTemp)

                    'Verificar se existe o protocolo de autorização
                    For I = 0 To oRetConsNFe.GetElementsByTagName("protNFCom").Count - 1
                        oProtenviNFe = oRetConsNFe.GetElementsByTagName("protNFCom").Item(I)
                        If (oProtenviNFe.GetElementsByTagName("cStat").Item(0).InnerText = "100" Or
                                oProtenviNFe.GetElementsByTagName("cStat").Item(0).InnerText = "150") And
                                oProtenviNFe.GetElementsByTagName("chNFCom").Item(0).InnerText = byTblNFe.Fields("Chave") Then
                            Autorizado = True
                            Exit For
                        End If
                    Next
                End If
            End If

            SalvarXMLDistribuicao = "Criando node com xml"
            ' oProtenviNFe still holds the matched protNFCom after Exit For, so it is appended
            ' right after the document inside NFComProc.
            If Autorizado Then
                oDocNode = oDocNFE.CreateDocumentFragment
                oDocNode.InnerXml = oProtenviNFe.OuterXml
                oNFeProc.AppendChild(oDocNode)
            Else
                'Não havendo retorno do protocolo, não foi calculádo, necessário autorizar antes de gerar distribuição
                If byTblNFe.Fields("Status") <> 6 Then
                    Imprime("Protocolo de autorização não encontrado no XML.", byTblNFe.Fields("controle"), 0, True, True, False, 5)
                    Exit Function
                End If
            End If

            SalvarXMLDistribuicao = "Somente PDF"
            ' bySomentePDF skips only the .xml file; XMLDistribuicao is still stored and the PDF
            ' is still produced.
            If Not bySomentePDF Then
                Dim sw = New System.IO.StreamWriter(Arquivo & ".xml", False, New UTF8Encoding(False), 512)
                sw.Write(oDocNFE.OuterXml)
                sw.Close()
            End If

            SalvarXMLDistribuicao = "Salvando XMLDistribuicao"
            tblUpdate.Add()
            tblUpdate.Add("XMLDistribuicao", oDocNFE.OuterXml)
            fCommander.AtribuirDataOperador(tblUpdate)
            dbNFCom.Execute("update " & fBaseNFE & ".NFE " & tblUpdate.Update & " where controle = " & byTblNFe.Fields("Controle"))

            'PDF
            SalvarXMLDistribuicao = "Montando PDF"
            ' Success means Processar's result does not contain "Erro PDFNFCom"; InStr follows
            ' Option Compare Text, so case is ignored. The PDF is then registered through
            ' SalvaDOCEPDF and DANFE becomes 3.
            If InStr(New PDFNFCom(fCommander, dbNFCom, byTblNFe, Arquivo & ".pdf").Processar, "Erro PDFNFCom") = 0 Then
                fCommander.SalvaDOCEPDF(byTblNFe.Fields("Controle"), "NF-e", Arquivo & ".pdf", dbNFCom, fCommander)
                tblUpdate.Add()
                tblUpdate.Add("DANFE", 3) 'Autorizada
                fCommander.AtribuirDataOperador(tblUpdate)
                dbNFCom.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & tblUpdate.Update & " WHERE Controle = " & byTblNFe.Fields("Controle"))

                If fCommander.ValNull(byTblNFe.Fields("StatusCancelar"), "0") <> "0" Then
                End If
            Else
                tblUpdate.Add()
                tblUpdate.Add("DANFE", 2) '2 - Erro
                fCommander.AtribuirDataOperador(tblUpdate)
                dbNFCom.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & tblUpdate.Update & " WHERE Controle = " & byTblNFe.Fields("Controle"))
            End If
        Catch ex As Exception
            ' Any exception in the stages above leaves the record with DANFE 2 and reports the
            ' label of the stage that failed.
            tblUpdate.Add()
            tblUpdate.Add("DANFE", 2) '2 - Erro
            fCommander.AtribuirDataOperador(tblUpdate)
            dbNFCom.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & tblUpdate.Update & " WHERE Controle = " & byTblNFe.Fields("Controle"))

            Imprime("Erro SalvarXMLDistribuicao: " & SalvarXMLDistribuicao & " - " & ex.Message, byTblNFe.Fields("Controle"), 0, False)
        End Try
    End Function

    ''' <summary>
    ''' Signs the document with the branch's certificate and appends the Signature element to the
    ''' root. It throws when no certificate is found or when the certificate has no private key.
    ''' </summary>
    Private Sub geraAssinaturaDigitalXMLID(ByVal bytblFilial As CentralDranolix.Net.Recordset, ByRef oDocNFE As XmlDocument, byChave As String)
        Dim oCertificado As X509Certificate2
        Dim xmlDS As XmlElement
        Dim oReference As Reference
        Dim oSignedXml As SignedXml
        Dim oKeyInfo As KeyInfo
        Dim oKeyInfoData As KeyInfoX509Data

        oCertificado = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))

        If oCertificado Is Nothing Then
            Throw New System.Exception("Certificado Digital não encontrado")
        End If

        If Not oCertificado.HasPrivateKey Then
            Throw New System.Exception("Certificado Digital deve possuir chave privada.")
        End If

        oReference = New Reference()
        ' The URI wraps byChave in a fixed prefix and suffix, so a key "X" gives "#ID110111X001".
        ' The signed element must carry that exact Id.
        oReference.Uri = "#ID110111" & byChave & "001"
        ' The enveloped transform leaves the Signature element out of the digest, which is needed
        ' because the signature is appended inside the very document it covers.
        oReference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        oReference.AddTransform(New XmlDsigC14NTransform())

        oSignedXml = New SignedXml(oDocNFE)
        oSignedXml.SigningKey = oCertificado.PrivateKey
        oSignedXml.AddReference(oReference)
        oSignedXml.ComputeSignature()

        ' KeyInfo can be attached after ComputeSignature because it lies outside SignedInfo;
        ' GetXml still includes it.
        oKeyInfo = New KeyInfo()
        oKeyInfoData = New KeyInfoX509Data(oCertificado)
        oKeyInfo.AddClause(oKeyInfoData)
        oSignedXml.KeyInfo = oKeyInfo

        xmlDS = oSignedXml.GetXml()
        ' ImportNode makes the signature node owned by oDocNFE before it is appended as the root's
        ' last child.
        oDocNFE.DocumentElement.AppendChild(oDocNFE.ImportNode(xmlDS, True))
    End Sub

    ''' <summary>
    ''' Decodes Base64 to bytes, gunzips them fully and returns the text as UTF-8. Invalid Base64
    ''' throws before the Try, and trailing null characters are removed.
    ''' </summary>
    Public Shared Function Unzip(ByVal value As String) As String
        'Transform string into byte[]  
        Dim gzBuffer As Byte() = Convert.FromBase64String(value)
        Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream(gzBuffer)
        Dim buffer As Byte()

        Try
            Using zip As New GZipStream(ms, CompressionMode.Decompress)
                ' The whole decompressed stream is copied, however many reads it takes.
                Using saida As New System.IO.MemoryStream()
                    zip.CopyTo(saida)
                    buffer = saida.ToArray()
                End Using
            End Using

            Return Encoding.UTF8.GetString(buffer).TrimEnd(ControlChars.NullChar)
        Finally
            If ms IsNot Nothing Then
                CType(ms, IDisposable).Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Finds MovimentoNFE by key, doubling quotes so the key stays one SQL literal. Only the first
    ''' row is used, and an unknown key does nothing.
    ''' </summary>
    Public Sub GravaNFERepositorioChave(ByVal byChave As String, ByVal byTblFilial As CentralDranolix.Net.Recordset)
        Dim tblNFE As New CentralDranolix.Net.Recordset

        tblNFE.Open("SELECT Controle, DataNFE, ModeloNFe FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE WHERE Chave = '" & Replace(byChave, "'", "''") & "'", dbNFCom)
        If Not tblNFE.EOF Then
            GravaNFERepositorioControle(tblNFE.Fields("Controle"), byTblFilial, tblNFE)
        End If
    End Sub

    ''' <summary>
    ''' Saves one document to several folders, each through SalvarNFE: the main repository, every
    ''' matching branch folder and the customer's folder. The first failure stops the remaining
    ''' copies, but copies already written stay.
    ''' </summary>
    Public Sub GravaNFERepositorioControle(ByVal byControle As Double, ByVal byTblFilial As CentralDranolix.Net.Recordset, ByVal byTblNFE As CentralDranolix.Net.Recordset)
        Dim tblFilialXMLFilial As New CentralDranolix.Net.Recordset
        Dim tblForcli As New CentralDranolix.Net.Recordset
        Dim fCaminhoRepositorioCNPJMes As String

        Try
            'Gravação do XML no repositório -> CNPJ\ANO\TIPO-MES
            fCaminhoRepositorioCNPJMes = fRepositorio & Regex.Replace(byTblFilial.Fields("Documento").ToString, "[^a-zA-Z0-9]", "") & "\" & Format(byTblNFE.Fields("DataNFE"), "yyyy-MM")
            fCaminhoRepositorioCNPJMes = fCaminhoRepositorioCNPJMes & "\NFCom\"
            SalvarNFE(fCaminhoRepositorioCNPJMes, byControle, False)

            tblFilialXMLFilial.Open("SELECT Caminho, GrupoProduto FROM " & fBaseCRP & ".FilialRepositorioXML AS FilialRepositorioXML" &
                                " WHERE Modelo = 'NF-e' AND Filial = " & byTblFilial.Fields("Codigo"), dbNFCom)
            Do Until tblFilialXMLFilial.EOF
                ' GrupoProduto is placed verbatim inside IN ( ), so it is read as a list of group
                ' codes; the copy is made only when at least one item belongs to those groups.
                If Trim(CStr(tblFilialXMLFilial.Fields("GrupoProduto"))) <> "" Then 'Caso existir repositório para grupo, entregar em caminho diferente
                    'Ao existir repositório pro grupo, verificar se a NF-e possui itens referente a este grupo de produtos
                    Dim tblGrupo As New CentralDranolix.Net.Recordset
                    tblGrupo.Open("SELECT Movimento.Controle FROM " & fBaseCupom & ".Movimento AS Movimento" &
                                                           " INNER JOIN " & fBaseCupom & ".MovimentoItem AS MovimentoItem ON Movimento.Controle = MovimentoItem.ItemControle" &
                                                           " INNER JOIN Produto ON Produto.Codigo = MovimentoItem.produto" &
                                                           " WHERE Movimento.Controle = " & byControle & " AND Produto.Grupo IN (" & tblFilialXMLFilial.Fields("GrupoProduto") & ")", dbNFCom)
                    If Not tblGrupo.EOF Then
                        SalvarNFE(tblFilialXMLFilial.Fields("Caminho"), byControle, False)
                    End If
                Else
                    SalvarNFE(tblFilialXMLFilial.Fields("Caminho"), byControle, False)
                End If
                tblFilialXMLFilial.MoveNext()
            Loop

            tblForcli.Open("SELECT RepositorioXML FROM Forcli INNER JOIN " & fBaseCupom & ".Movimento AS Movimento ON Forcli.Codigo = Movimento.Forcli" &
                " WHERE Movimento.Controle = " & byControle, dbNFCom)
            If Not tblForcli.EOF Then
                ' The customer's path is trimmed and used only when it is not blank.
                If Trim(CStr(tblForcli.Fields("RepositorioXML"))) <> "" Then
                    SalvarNFE(Trim(tblForcli.Fields("RepositorioXML")), byControle, False)
                End If
            End If
        Catch ex As Exception
            Imprime("Erro ao salvar NF-e no repositorio - " & ex.Message, byControle, 0, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds procCancNFe with the first cancNFe found in byXMLcancNFe, then adds the retCancNFe
    ''' whose cStat is 101 or 151 for byChave, and writes the result to byArquivo. It has no handler
    ''' of its own, so errors reach the caller.
    ''' </summary>
    Public Sub SalvarXMLDistribuicaoCancelamento(ByVal byXMLcancNFe As String, ByVal byXMLretCancNFe As String, ByVal byChave As String, ByVal byArquivo As String, ByVal byVersao As String)
        Dim oDocNFE As New XmlDocument
        Dim oNFeProc As XmlElement = oDocNFE.CreateElement("procCancNFe", xmlNameSpace)
        Dim oDocNode As XmlDocumentFragment = oDocNFE.CreateDocumentFragment
        Dim oRetConsNFe As New XmlDocument
        Dim oProtenviNFe As XmlElement = Nothing
        Dim I As Long

        'Reescrevendo cabeçalho para bater com as demais NFe que recebemos
        oDocNFE.AppendChild(oDocNFE.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'"))
        oNFeProc.SetAttribute("versao", byVersao) 'PL_008i2
        oDocNFE.AppendChild(oNFeProc)

        'Inserindo XML de cancelamento do envio
        oRetConsNFe.LoadXml(byXMLcancNFe)
        oDocNode = oDocNFE.CreateDocumentFragment
        ' When byXMLcancNFe has no cancNFe element, Item(0) is Nothing and this line throws.
        oDocNode.InnerXml = oRetConsNFe.GetElementsByTagName("cancNFe").Item(0).OuterXml
        oNFeProc.AppendChild(oDocNode)

        'Inserindo XML de retCancNFe
        If Trim(byXMLretCancNFe) <> "" Then
            oRetConsNFe.LoadXml(byXMLretCancNFe)

            'Comparar chave - Não comparar protocolo, cliente pode ligar e pedir autorização de novo XML que recebeu do pai, cadastrado por exemplo com protocolo errado
            For I = 0 To oRetConsNFe.GetElementsByTagName("retCancNFe").Count - 1
                oProtenviNFe = oRetConsNFe.GetElementsByTagName("retCancNFe").Item(I)
                If (CStr(oProtenviNFe.GetElementsByTagName("cStat").Item(0).InnerText) = "101" Or
                        CStr(oProtenviNFe.GetElementsByTagName("cStat").Item(0).InnerText) = "151") And
                       CStr(oProtenviNFe.GetElementsByTagName("chNFe").Item(0).InnerText) = byChave Then
                    Exit For
                End If
                ' A reply for another key or with another status is not this cancellation's.
                oProtenviNFe = Nothing
            Next

            'Adicionando no XMLDistribuicao de cancelamento
            If oProtenviNFe IsNot Nothing Then
                oDocNode = oDocNFE.CreateDocumentFragment
                oDocNode.InnerXml = oProtenviNFe.OuterXml
                oNFeProc.AppendChild(oDocNode)
            End If
        End If

        'XML OK, grava no HD
        Dim sw = New System.IO.StreamWriter(byArquivo, False, New UTF8Encoding(False), 512)
        sw.Write(oDocNFE.OuterXml)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Returns True at once when byVersaoNFE is already loaded. Otherwise both
    ''' &lt;path&gt;\nfe\nfcom_v&lt;version&gt;.xsd and
    ''' &lt;path&gt;\schema\nfcom_v&lt;version&gt;.xsd must exist, although only the nfe copy is
    ''' read into ds.
    ''' </summary>
    Public Function CarregaXSDeSchema(ByVal byVersaoNFE As String, Optional ByVal byCaminho As String = "") As Boolean
        Dim fCaminho As String = fCommander.Caminho
        If byCaminho <> "" Then
            fCaminho = byCaminho
        End If

        'Tenta carregar o schema da versão cadastrada, não ficar carregando todos a todo instante !!! Deixa estático para evitar BUG em nossa aplicação
        CarregaXSDeSchema = True
        If fVersaoCarregada <> byVersaoNFE Then
            CarregaXSDeSchema = False

            'Frente de caixa no Cliente não possui arquivo NFE 2 - Não é a NFe do cliente final que está sendo emitida, com as informaçòes do comprador
            If UCase(Dir(fCaminho & "\nfe\nfcom_v" & byVersaoNFE & ".xsd")) <> UCase("nfcom_v" & byVersaoNFE & ".xsd") Then
                Imprime("Arquivo [" & fCaminho & "\nfe\nfcom_v" & byVersaoNFE & ".xsd] não encontrado...", 0, 0, True, False, False, 0)
            ElseIf UCase(Dir(fCaminho & "\schema\nfcom_v" & byVersaoNFE & ".xsd")) <> UCase("nfcom_v" & byVersaoNFE & ".xsd") Then
                Imprime("Arquivo [" & fCaminho & "\schema\nfcom_v" & byVersaoNFE & ".xsd] não encontrado. Schema completo é necessário para validar XML.", 0, 0, True, False, False, 0)
            Else
                Try
                    ds = Nothing
                    ds = New DataSet
                    ds.ReadXmlSchema(fCaminho & "\nfe\nfcom_v" & byVersaoNFE & ".xsd")
                Catch ex As Exception
                    Imprime("Erro ao carregar [" & fCaminho & "\nfe\nfcom_v" & byVersaoNFE & ".xsd]: " & ex.Message, 0, 0, True, False, False, 0)
                    ' Leaving here returns False and keeps the old fVersaoCarregada, so the next
                    ' call tries again.
                    Exit Function
                End Try

                fVersaoCarregada = byVersaoNFE
                CarregaXSDeSchema = True
            End If
        End If
    End Function
End Class
