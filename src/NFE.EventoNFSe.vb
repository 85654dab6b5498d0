' Sends NFS-e manifestation events to the national NFS-e service, builds distribution XML for
' event records, and polls pending NF-e rows for authorization and cancellation results.
' TransmiteEventoNFSe builds a pedRegEvento XML, signs it, gzips and Base64-encodes it into a JSON
' body, and posts it with the client certificate. On HTTP 201 it writes the returned event XML
' back to ManifestoNFE. GerarXMLDistribuicaoCCE wraps an event and its first retEvento under one
' procEventoNFe root. RetornoNFE is called repeatedly per branch and uses a call counter to query
' cancellations less often than authorizations.
Option Compare Text

Imports System.IO

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Net
Imports System.Xml
Imports CentralDranolix.Net
Imports System.Dynamic
Imports System.Net.Security
Imports System.Xml.XPath
Imports RestSharp

Imports System.Text.RegularExpressions

Imports System.IO.Compression


Partial Public Class NFE


    ''' <summary>
    ''' Returns True only when the row already has cStat 201 or the service answers 201. Every other
    ''' outcome returns False and explains why in byMensagemEvento, which is passed ByRef.
    ''' </summary>
    Public Function TransmiteEventoNFSe(ByVal bytblManifesto As Recordset, ByRef byMensagemEvento As String) As Boolean
        Dim dsXML As New System.Data.DataSet
        Dim objXML As New System.Xml.XmlDocument
        Dim objXMLRetorno As New System.Xml.XmlDocument
        Dim byUF As String = bytblManifesto.Fields("UF")
        Dim tblNFSeEmpresa As New Recordset
        Dim tblTerminal As New Recordset
        Dim tblRetorno As New Recordset
        Dim User As X509Certificate2 = New X509Certificate2
        Dim objXMLAssinado As New System.Xml.XmlDocument

        Dim byStrXML As String
        ' Only the first six characters of tpEvento are kept. That code picks the description
        ' branch below and names the wrapper element, e.g. "203202" gives <e203202>.
        Dim byEvento As String = Mid(bytblManifesto.Fields("tpEvento"), 1, 6)
        Dim byEventoDesc As String = bytblManifesto.Fields("DescEvento")
        Dim byEventoDH As String = bytblManifesto.Fields("dhEvento")
        Dim bytppAmb As Long = bytblManifesto.Fields("FilialAmbienteNFSe")
        Dim fCNPJ As String = System.Text.RegularExpressions.Regex.Replace(bytblManifesto.Fields("FilialDocumento").ToString(), "[^0-9a-zA-Z]", "")
        Dim bytVersao As String = bytblManifesto.Fields("FilialVersaoNFSe")

        Dim pCertificado As X509Certificate2 = New X509Certificate2
        Dim tblEmail As New Recordset
        Dim byMessageErro As String = ""

        Dim tblProcesso As New Recordset
        Dim dbNFeEmpresa As New System.Net.WebClient
        Dim pedidoRegistroEvento As New EnvioEvento
        Dim pedidoRegistroEventoJSON As String
        Dim IDEvento As String = ""

        Dim byVersao As String = ValNull(bytblManifesto.Fields("FilialVersaoNFSe"), "1.00")

        Dim pURL As String = ""

        If bytblManifesto.Fields("cStat") = 201 Then
            Return True 'Evento já inserido na Sefaz
        End If

        If ValNull(bytblManifesto.Fields("HorarioVerao"), 0) = 1 Then
        End If

        Try
            ' The Id is "PRE" plus the access key plus the full tpEvento. The same string is
            ' passed to the signing call as the reference to sign, so both must stay equal.
            IDEvento = "PRE" & bytblManifesto.Fields("Chave") & bytblManifesto.Fields("tpEvento")

            byStrXML = "<?xml version=""1.0"" encoding=""UTF-8""?>"

            byStrXML = byStrXML & String.Format("<pedRegEvento xmlns=""http://www.sped.fazenda.gov.br/nfse"" versao = ""{0}"">", byVersao)
            byStrXML = byStrXML & String.Format("<infPedReg Id=""{0}"">", IDEvento)
            byStrXML = byStrXML & String.Format("<tpAmb>{0}</tpAmb>", bytppAmb)
            byStrXML = byStrXML & "<verAplic>1.00</verAplic>"
            ' The event time comes from the current clock with a fixed -03:00 offset, not from the
            ' row's dhEvento field.
            byStrXML = byStrXML & String.Format("<dhEvento>{0}-03:00</dhEvento>", Format(Now, "yyyy-MM-ddTHH:mm:ss"))
            byStrXML = byStrXML & String.Format("<CNPJAutor>{0}</CNPJAutor>", fCNPJ)
            byStrXML = byStrXML & String.Format("<chNFSe>{0}</chNFSe>", bytblManifesto.Fields("Chave"))
            byStrXML = byStrXML & String.Format("<e{0}>", byEvento)

            ' Each rejection code (203206, 202205, 204207) also adds cMotivo 9 and the row's xJust
            ' text. The confirmation codes add only xDesc.
            Select Case byEvento
                Case "203202"
                    byStrXML = byStrXML & "<xDesc>Manifestação de NFS-e - Confirmação do Tomador</xDesc>"

                Case "203206"
                    byStrXML = byStrXML & "<xDesc>Manifestação de NFS-e - Rejeição do Tomador</xDesc>"
                    byStrXML = byStrXML & "<cMotivo>9</cMotivo>"
                    ' SecurityElement.Escape replaces <, >, &, quotes and apostrophes with
                    ' entities, so free-text justification cannot break the hand-built XML.
                    byStrXML = byStrXML & String.Format("<xMotivo>{0}</xMotivo>", System.Security.SecurityElement.Escape(Convert.ToString(bytblManifesto.Fields("xJust"))))

                Case "202201"
                    byStrXML = byStrXML & "<xDesc>Manifestação de NFS-e - Confirmação do Prestador</xDesc>"

                Case "202205"
                    byStrXML = byStrXML & "<xDesc>Manifestação de NFS-e - Rejeição do Prestador</xDesc>"
                    byStrXML = byStrXML & "<cMotivo>9</cMotivo>"
                    byStrXML = byStrXML & String.Format("<xMotivo>{0}</xMotivo>", System.Security.SecurityElement.Escape(Convert.ToString(bytblManifesto.Fields("xJust"))))

                Case "204203"
                    byStrXML = byStrXML & "<xDesc>Manifestação de NFS-e - Confirmação do Intermediário</xDesc>"

                Case "204207"
                    byStrXML = byStrXML & "<xDesc>Manifestação de NFS-e - Rejeição do Intermediário</xDesc>"
                    byStrXML = byStrXML & "<cMotivo>9</cMotivo>"
                    byStrXML = byStrXML & String.Format("<xMotivo>{0}</xMotivo>", System.Security.SecurityElement.Escape(Convert.ToString(bytblManifesto.Fields("xJust"))))

                Case Else
                    byStrXML = byStrXML & "<xDesc>???</xDesc>"

            End Select

            byStrXML = byStrXML & String.Format("</e{0}>", byEvento)

            byStrXML = byStrXML & "</infPedReg>"
            byStrXML = byStrXML & "</pedRegEvento>"


            ' Parsing here rejects malformed XML before signing. The exception lands in the outer
            ' Catch and returns False.
            objXML.LoadXml(byStrXML)


            '******Assinatura Evento NC
            fNFSeNac.geraAssinaturaDigitalXML(objXML, IDEvento, bytblManifesto)
            Dim byJsonEvento As String

            'BUSCAR URL (RECEBER EVENTO)
            pURL = ""
            ' Code 3 selects the event-reception endpoint for the environment. If it fails, the
            ' function exits with the Boolean default False and no message set.
            If (Not fNFSeNac.GetURL(3, pURL, bytppAmb)) Then
                Exit Function
            End If

            ' Every "{chaveAcesso}" placeholder in the URL is replaced with the access key,
            ' matched case-insensitively.
            pURL = Trim(Replace(pURL, "{chaveAcesso}", bytblManifesto.Fields("Chave"), 1, -1, CompareMethod.Text))

            Try
                ' The certificate is built from either the Base64/file fields or the A3 fields of
                ' the row. Any load error is reported separately from transmission errors.
                User = ObterCertificado(bytblManifesto.Fields("CertificadoBase64"),
                     bytblManifesto.Fields("Certificado"),
                     bytblManifesto.Fields("CertificadoSenha"),
                     bytblManifesto.Fields("CertificadoA3"),
                     bytblManifesto.Fields("CertificadoA3Senha"))

                If User.NotAfter < Now Then
                    ' This message is appended with &=, while the other exits overwrite
                    ' byMensagemEvento.
                    byMensagemEvento &= "CERTIFICADO VENCEU EM [" & User.NotAfter.ToString & "]."

                    Return False
                End If
            Catch ex As Exception
                byMensagemEvento = "Erro lendo certificado :" & ex.Message
                Return False
            End Try

            ' The signed document, not the unsigned string, is serialized to UTF-8 bytes for
            ' compression.
            Dim byZIPDados As Byte() = System.Text.Encoding.UTF8.GetBytes(objXML.OuterXml)

            Dim byXMLZip As String
            Using ms As New MemoryStream()
                ' leaveOpen True keeps ms usable after the gzip stream is disposed. Disposing it
                ' first flushes the final compressed block, so ToArray at the next step sees the
                ' complete gzip data.
                Using gzip As New GZipStream(ms, CompressionMode.Compress, True)
                    gzip.Write(byZIPDados, 0, byZIPDados.Length)
                End Using
                byXMLZip = Convert.ToBase64String(ms.ToArray())
            End Using

            pedidoRegistroEvento.pedidoRegistroEventoXmlGZipB64 = byXMLZip


            '******ENVIAR EVENTO
            pedidoRegistroEventoJSON = Newtonsoft.Json.JsonConvert.SerializeObject(pedidoRegistroEvento)
            Dim client = New RestClient(pURL)
            Dim request = (New RestRequest(Method.POST))
            Dim response As RestSharp.RestResponse = New RestResponse

            client.ClientCertificates = New X509CertificateCollection
            ' The certificate is attached to the client so the HTTPS connection authenticates with
            ' it.
            client.ClientCertificates.Add(User)

            ' The JSON string is sent as the raw body with that content type.
            request.AddParameter("application/json; charset=utf-8", pedidoRegistroEventoJSON, ParameterType.RequestBody)
            request.RequestFormat = DataFormat.Json


            response = client.Execute(request)


            If IsNothing(response) Then
                byMensagemEvento = "Problema ao conectar com servidor NFSe Nacional. Retorno está vazio."

                Return False
            End If

            Dim retornoEvento As New RetornoEvento
            ' The same RetornoEvento shape is read for success and error replies. eventoXmlGZipB64
            ' is used on 201, and the erro list on 400 and 401.
            retornoEvento = Newtonsoft.Json.JsonConvert.DeserializeObject(Of RetornoEvento)(response.Content)

            If response.StatusCode = 201 Then
                'Sucesso
                Dim xmlRetornoDescomprimido As String
                ' The reply's event XML comes back gzipped and Base64-encoded, the reverse of the
                ' request. Loading it into a document raises an exception if the decompressed text
                ' is not well-formed.
                xmlRetornoDescomprimido = fNfeDistDFe.DescomprimirXML(retornoEvento.eventoXmlGZipB64)

                objXMLRetorno = New System.Xml.XmlDocument
                objXMLRetorno.LoadXml(xmlRetornoDescomprimido)

                tblRetorno.Clear()
                tblRetorno.Add("xml", xmlRetornoDescomprimido, Recordset.TP.Texto)
                tblRetorno.Add("cstat", response.StatusCode, Recordset.TP.Numerico)
                tblRetorno.Add("xMotivo", response.StatusDescription, Recordset.TP.Texto)
                ' These four columns are turned into the assignment part of an UPDATE. It targets
                ' the single manifest row identified by Chave, tpEvento and Sequencial.
                tblRetorno.Add("dhRegEvento", retornoEvento.dataHoraProcessamento, Recordset.TP.Datahora)

                'SEFAZ GERA EVENTO E RETORNA O XML
                dbNFE.Execute("UPDATE ManifestoNFE  " & tblRetorno.Update(False) & " WHERE Chave = '" & bytblManifesto.Fields("Chave") & "' AND tpEvento = " &
                              bytblManifesto.Fields("tpEvento") & " AND Sequencial = " & bytblManifesto.Fields("Sequencial"))

                byMensagemEvento = "201 - O Evento da NFS-e Foi Registrado com Sucesso"
                Return True
            ElseIf response.StatusCode = 400 Or response.StatusCode = 401 Then
                ' Each reported error becomes one line "Erros: code - description - complement",
                ' and the lines are joined into the final message.
                For Each Erro As MensagemProcessamento In retornoEvento.erro
                    byMessageErro = byMessageErro & String.Format("Erros: {0} - {1} - {2}", Erro.Codigo, Erro.Descricao, Erro.Complemento) & vbNewLine
                Next

                byMensagemEvento = String.Format("{0} - {1} - {2}", Int32.Parse(response.StatusCode), response.StatusDescription, byMessageErro)

                Return False
            ElseIf response.StatusCode = 503 Then
                ' 503 gets its own message so the caller can tell a temporary outage, worth
                ' retrying, from a rejection.
                byMensagemEvento = "Erro no retorno do Manifesto com status: 503 - Service Unavailable (Instabilidada), Tente Novamente."
                Return False
            Else
                byMensagemEvento = String.Format("{0} - {1}", Int32.Parse(response.StatusCode), response.StatusDescription)

                Return False
            End If

        Catch ex As Exception
            ' Err.Description carries the message of the exception caught here.
            byMensagemEvento = "Erro ao trasnmitir Evento de Manifestação do Destinatário: " & Err.Description
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the serialized procEventoNFe document with the version attribute, the event XML,
    ''' and, when byXMLProt is not blank, its first retEvento element.
    ''' </summary>
    Public Function GerarXMLDistribuicaoCCE(ByVal byXML As String, ByVal byXMLProt As String, ByVal byVersao As String) As String
        Dim objXMLSaida As New System.Xml.XmlDocument
        Dim objXMLNode As System.Xml.XmlElement
        Dim pNodoRaiz As XmlElement = objXMLSaida.CreateElement("procEventoNFe", xmlNameSpace)
        Dim xmlDocFrag As XmlDocumentFragment = objXMLSaida.CreateDocumentFragment
        Dim objXMLRet As New System.Xml.XmlDocument
        Dim objXMLNodeRet As System.Xml.XmlElement = Nothing
        Dim byStrXML As String
        Dim totalXmlRetEvento As Long
        Dim x As Long

        objXMLSaida.AppendChild(objXMLSaida.CreateProcessingInstruction("xml", "version='1.0' encoding='UTF-8'"))
        pNodoRaiz.SetAttribute("versao", byVersao)
        objXMLSaida.AppendChild(pNodoRaiz)

        xmlDocFrag = objXMLSaida.CreateDocumentFragment
        ' Assigning InnerXml to a fragment parses byXML in the output document's context, so its
        ' nodes can be appended without importing.
        xmlDocFrag.InnerXml = byXML
        pNodoRaiz.AppendChild(xmlDocFrag)

        If Trim(byXMLProt) <> "" Then
            objXMLRet.LoadXml(byXMLProt)

            ' The count is reduced by one so it can serve as the last zero-based index.
            totalXmlRetEvento = objXMLRet.GetElementsByTagName("retEvento").Count - 1
            x = 0

            ' Exit Do ends the loop on its first pass, so only item 0, the first retEvento, is
            ' taken.
            Do While x <= totalXmlRetEvento
                objXMLNodeRet = objXMLRet.GetElementsByTagName("retEvento").Item(x)
                Exit Do
            Loop

            xmlDocFrag = objXMLSaida.CreateDocumentFragment
            xmlDocFrag.InnerXml = objXMLNodeRet.OuterXml
            pNodoRaiz.AppendChild(xmlDocFrag)
        End If

        Return objXMLSaida.OuterXml


    End Function

    ''' <summary>
    ''' Handles one branch per call. Authorization receipts are checked on every call, while the
    ''' cancellation/inutilização query runs only on every 15th call for that branch.
    ''' </summary>
    Public Sub RetornoNFE(ByVal bytblfilial As Recordset)

        Dim tblMovimento As New Recordset
        Dim SQL As String

        DebugLog("Inicio: RetornoNFe")

        ' Static keeps the counters between calls, one slot per branch code from 0 to 10000.
        Static ContFilial(10000) As Long ' Processa de 15 em 15 para evitar travamento no servidor. 
        Dim nomeTabela As String
        Dim Cancelamento As Boolean = False
        Dim totReg As Long
        Dim byScript As String
        Dim byWSChamar As String


        ContFilial(bytblfilial.Fields("Codigo")) += 1

        ' For example, a branch whose counter was 14 reaches 15 here. It runs the block and resets
        ' to 0, so the block runs on calls 15, 30, 45 and so on.
        If ContFilial(bytblfilial.Fields("Codigo")) = 15 Then
            ContFilial(bytblfilial.Fields("Codigo")) = 0
            '*****************************************************************************
            'NFE
            '*****************************************************************************

            'Retorno cancelamento/inutilizacao
            SQL = "SELECT MovimentoNFE.Chave, MovimentoNFE.Controle, MovimentoNFE.Status, MovimentoNFE.StatusCancelar, MovimentoNFE.Versao, MovimentoNFE.Ambiente,"
            SQL = SQL & " MovimentoNFE.ModeloNFe, MovimentoNFE.DataNFE, MovimentoNFE.tpEmis, notanfe"
            SQL = SQL & " FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE"
            SQL = SQL & " LEFT JOIN " & fBaseCupom & ".Movimento AS Movimento ON Movimento.Controle = MovimentoNFE.Controle"
            ' Selects rows whose status or cancel status is 5 and that have at most 100 attempts.
            SQL = SQL & " WHERE MovimentoNFE.Servico = 0 AND (MovimentoNFE.Status = 5 OR MovimentoNFE.StatusCancelar = 5) AND MovimentoNFE.Tentativa <= 100"
            SQL = SQL & " AND MovimentoNFE.FilialNFE = " & bytblfilial.Fields("Codigo")
            SQL = SQL & fRestricao

            If fTerminal > 0 Then
                SQL = SQL & " AND MovimentoNFE.Terminal = " & CStr(fTerminal)
            End If

            tblMovimento.Open(SQL, dbNFE, True)
            If tblMovimento.EOF <> True Then
                Do While tblMovimento.EOF <> True
                    ' fControle is set before each consultation, so the called routine sees the
                    ' current row's control number.
                    fControle = tblMovimento.Fields("controle")
                    Cancelamento = False
                    ' The flag tells NFeConsulta4 to check the cancellation result rather than the
                    ' authorization.
                    If tblMovimento.Fields("StatusCancelar") = 5 Then Cancelamento = True

                    ' Only version "4.00" rows are consulted. Other versions are skipped but the
                    ' cursor still advances.
                    If tblMovimento.Fields("Versao") = "4.00" Then
                        NFeConsulta4(bytblfilial, tblMovimento, Cancelamento)
                    End If

                    tblMovimento.MoveNext()
                Loop
            End If
        End If

        ' Status 1 rows already have a receipt and lot and are awaiting the authorization result.
        ' This query filters by Movimento.filial, while the one above uses MovimentoNFE.FilialNFE.
        byScript = "select MovimentoNFE.Controle, RECIBO,lote,Versao,Ambiente,ModeloNFe, tpEmis from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE inner join " & fBaseCupom & ".Movimento as Movimento on movimento.controle = movimentonfe.controle where Movimentonfe.servico = 0 and status = 1 " &
                  " and movimento.filial = " & bytblfilial.Fields("Codigo") & fRestricao

        If fTerminal > 0 Then
            byScript = byScript & " and movimentonfe.terminal = " & CStr(fTerminal)
        End If

        ' The same Recordset is reopened with the new query, replacing the cancellation results.
        tblMovimento.Open(byScript, dbNFE, True)

        If tblMovimento.EOF <> True Then
            Do While tblMovimento.EOF <> True
                If tblMovimento.Fields("Versao") = "4.00" Then
                    NFeRetAutorizacao4(bytblfilial, tblMovimento)
                End If

                tblMovimento.MoveNext()
            Loop
        End If

        DebugLog("Fim: RetornoNFe")
    End Sub


End Class
