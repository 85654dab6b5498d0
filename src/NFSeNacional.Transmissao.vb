' Sends one service invoice (NFS-e) to the national endpoint, stores what comes back, checks it
' and polls for pending notes. TransmiteNFSe marks the note as Status 5, compresses the XML into
' JSON and posts it with the branch's client certificate. On HTTP 201 it unpacks the returned XML,
' saves it to the database and the repository folder, runs TrataRetorno and
' CancelaNotaSubstituida, and then runs VerificaDiferencaValoresNFSe. RetornoNFSe runs on every
' 15th call for a branch and passes each note still in Status 5 to RetornoWEBNFSeEvento. Option
' Compare Text makes string comparisons and Select Case case-insensitive.
Option Compare Text

Imports System.Globalization
Imports System.Xml
Imports System.Xml.Serialization
Imports CentralDranolix.Net
Imports TP = CentralDranolix.Net.Recordset.TP
Imports RestSharp
Imports Newtonsoft.Json
Imports System.Web
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography.X509Certificates

Partial Public Class NFSeNacional

    ''' <summary>
    ''' The function has no As clause, and its result is rewritten with a step name before each
    ''' stage, so callers get the last step reached rather than a success flag. The catch handler
    ''' uses the same value to report where the failure happened.
    ''' </summary>
    Function TransmiteNFSe(ByVal bytblFilial As Recordset, ByVal bytblNFe As Recordset, ByVal docXML As XmlDocument)
        Dim bycertificado As New X509Certificate2
        Dim byXMLRetorno As New XmlDocument
        Dim byDSNFe As New DataSet
        Dim bytblNFSeErro As New Recordset
        Dim byMsg As String = ""
        Dim byTblNFe2 As New Recordset
        Dim byLink As String
        Dim byWC As New System.Net.WebClient
        Dim bytemp As New EnvioDPS
        Dim byJSON As String
        Dim byRetorno As New RetornoDPS
        TransmiteNFSe = ""
        Try
            TransmiteNFSe = "Obtendo link"
            byLink = ""
            ' If GetURL returns False, the function returns "Obtendo link" with nothing logged and
            ' the note's status left unchanged.
            If Not GetURL(1, byLink, bytblNFe("Ambiente")) Then
                Exit Function
            End If
            TransmiteNFSe = "Obtendo certificado"
            bycertificado = ObterCertificado(bytblFilial("CertificadoBase64"), bytblFilial("certificado"), bytblFilial("CertificadoSenha"), bytblFilial("CertificadoA3"), bytblFilial("CertificadoA3Senha"))
            ' An expired certificate stops the run before the status update, so the note keeps its
            ' earlier status and is never sent.
            If bycertificado.NotAfter < Now Then
                Imprime("CERTIFICADO VENCEU EM [" & bycertificado.NotAfter.ToString & "].", bytblNFe("Controle"), Imprime_Modo.LogMensagem)
                Exit Function
            End If
            'Atualiza para 5 processando
            byTblNFe2.Clear()
            ' Status 5 is the state RetornoNFSe queries for. It is set before sending, so a note
            ' whose send fails stays in 5 and is picked up again while Tentativa is at most 100.
            byTblNFe2.Add("Status", 5, TP.Número)
            byTblNFe2.Add("Recibo", 0, TP.Número)
            fCommander.AtribuirDataOperador(byTblNFe2)
            fDB.Execute("UPDATE MovimentoNFe " & byTblNFe2.Update & " WHERE MovimentoNFe.Controle = " & bytblNFe("Controle"))
            TransmiteNFSe = "Convertendo para GZIP"
            ' The XML is UTF-8 encoded, gzipped and Base64 encoded, and the result becomes the
            ' dpsXmlGZipB64 field of the JSON body.
            Dim byXMLBinario As Byte() = Encoding.UTF8.GetBytes(docXML.OuterXml)
            Dim byXMLGzip As String
            Using ms As New IO.MemoryStream
                ' leaveOpen True keeps ms usable after the gzip stream is disposed. The inner
                ' Using must close before ms.ToArray so the gzip trailer is flushed; otherwise the
                ' payload would be truncated.
                Using zip As New IO.Compression.GZipStream(ms, IO.Compression.CompressionMode.Compress, True)
                    zip.Write(byXMLBinario, 0, byXMLBinario.Length)
                End Using
                byXMLGzip = Convert.ToBase64String(ms.ToArray())
            End Using
            TransmiteNFSe = "Criando JSON"
            bytemp.dpsXmlGZipB64 = byXMLGzip
            byJSON = JsonConvert.SerializeObject(bytemp)
            TransmiteNFSe = "Envio/Retorno"
            Dim client As RestClient = New RestClient(byLink)
            Dim request As RestRequest = New RestRequest(Method.POST)
            Dim response = New RestResponse
            ' The branch certificate is attached to the client so it is presented during the TLS
            ' handshake of the POST.
            client.ClientCertificates = New X509CertificateCollection()
            client.ClientCertificates.Add(bycertificado)
            request.AddParameter("application/json; charset=utf-8", byJSON, ParameterType.RequestBody)
            request.RequestFormat = RestSharp.DataFormat.Json
            response = client.Execute(request)
            TransmiteNFSe = "Processando retorno"
            If IsNothing(response) Then
                Imprime("Problema ao conectar com servidor NFSe Nacional. Retorno esta vazio.", bytblNFe("Controle"), Imprime_Modo.LogMensagemStatus, 2)
            ElseIf response.StatusCode = 201 Then
                TransmiteNFSe = "Retornou com sucesso"
                byRetorno = JsonConvert.DeserializeObject(Of RetornoDPS)(response.Content)
                TransmiteNFSe = "Descompactando GZIP"
                Dim bytesxmldescompactado As Byte()
                Dim byXMLComValores As String
                Dim byRepositorio As String
                Dim byTblTrabalho As Recordset
                Dim bystmXML As StreamWriter
                Dim bymsgDiferenca As String
                ' This reverses the request encoding for nfseXmlGZipB64: Base64 decode, gunzip,
                ' then UTF-8 decode.
                Using ms2 As New IO.MemoryStream(Convert.FromBase64String(byRetorno.nfseXmlGZipB64))
                    Using gzip2 As IO.Compression.GZipStream = New IO.Compression.GZipStream(ms2, IO.Compression.CompressionMode.Decompress)
                        Using ms3 As New IO.MemoryStream
                            gzip2.CopyTo(ms3)
                            bytesxmldescompactado = ms3.ToArray()
                        End Using
                    End Using
                    byXMLComValores = Encoding.UTF8.GetString(bytesxmldescompactado)
                End Using
                ' Any trailing zero bytes decode to null characters; LoadXml fails on those,
                ' so they are trimmed first.
                byXMLRetorno.LoadXml(byXMLComValores.TrimEnd(ControlChars.NullChar))
                'Salvando XML com valores e impostos
                TransmiteNFSe = "Salvando XML SQL"
                byTblNFe2.Clear()
                ' The returned XML, not the one that was sent, is stored in XMLDistribuicao. The
                ' update reaches nfe.dbo.nfe through its join on controle with movimentonfe.
                byTblNFe2.Add("XMLDistribuicao", byXMLRetorno.OuterXml, TP.Memorando)
                fCommander.AtribuirDataOperador(byTblNFe2)
                fDB.Execute("update nfe.dbo.nfe " & byTblNFe2.Update & " from nfe.dbo.nfe as nfe inner join  movimentonfe on nfe.controle = movimentonfe.controle where movimentonfe.controle = " & bytblNFe("Controle"))
                TrataRetorno(bytblNFe, byXMLRetorno.OuterXml)
                CancelaNotaSubstituida(bytblFilial, bytblNFe)
                TransmiteNFSe = "Salvando XML Repositorio"
                ' The path is built as fRepositorio, then the branch Documento with every
                ' non-alphanumeric character removed ("AB-12/3" becomes "AB123"), then the yyyy-MM
                ' folder of DataNFE, then NFS-e.
                byRepositorio = fRepositorio & Regex.Replace(bytblFilial("Documento").ToString(), "[^a-zA-Z0-9]", "") & "\" & Format(bytblNFe("DataNFE"), "yyyy-MM") & "\NFS-e\"
                ' Directory creation errors are swallowed. If the folder is still missing, the
                ' StreamWriter below throws, and the outer catch logs it under "Salvando XML
                ' Repositorio".
                Try
                    If Not System.IO.Directory.Exists(byRepositorio) Then    'Verifica se existe o diretório
                        System.IO.Directory.CreateDirectory(byRepositorio)  'Senão existir vou criar
                    End If
                Catch ex As Exception

                End Try
                byTblTrabalho = New Recordset
                byTblTrabalho.Open("SELECT Chave FROM MovimentoNFE WHERE Controle = " & bytblNFe("Controle"), fDB)
                ' The file is named after the note's Chave read from MovimentoNFE. Append False
                ' overwrites an earlier copy, and UTF8Encoding(False) writes the file without a
                ' byte-order mark.
                bystmXML = New StreamWriter(byRepositorio & byTblTrabalho("Chave") & ".xml", False, New System.Text.UTF8Encoding(False), 512)
                bystmXML.Write(byXMLRetorno.OuterXml)
                bystmXML.Close()
                bymsgDiferenca = ""
                ' A value divergence is only logged; the note's status and the stored XML are left
                ' as they are.
                bymsgDiferenca = VerificaDiferencaValoresNFSe(byXMLRetorno.OuterXml, bytblNFe("Controle"))
                If bymsgDiferenca <> "" Then
                    Imprime(bymsgDiferenca, bytblNFe("Controle"), Imprime_Modo.LogMensagem)
                End If
            Else
                byMsg = ""
                ' For 500 and 503 a fixed message with the link is built and the body is not
                ' parsed. Every other non-201 code is read as a RetornoDPS error list.
                If response.StatusCode = 500 Then
                    byMsg = "Ocorreu um erro no servidor da receita. Servidor da SEFAZ com instabilidade, tente novamente mais tarde." & vbCrLf & "Link: " & byLink
                ElseIf response.StatusCode = 503 Then
                    byMsg = "Erro no Retorno da Tranmissão NFSe Nacional: 503 - Service Unavailable" & vbCrLf & "Link: " & byLink
                Else
                    TransmiteNFSe = "Retornou com erro"
                    byRetorno = JsonConvert.DeserializeObject(Of RetornoDPS)(response.Content)
                    ' Each error adds its code and description with CRLFs removed, then its
                    ' complement if that is non-empty, then a blank line, so several errors become
                    ' separate paragraphs of one message.
                    For i = 0 To byRetorno.erros.Count - 1
                        byMsg &= "Codigo: " & byRetorno.erros(i).Codigo & " - Mensagem: " & Replace(byRetorno.erros(i).Descricao, vbCrLf, "")
                        If Replace(byRetorno.erros(i).Complemento, vbCrLf, "") <> "" Then
                            byMsg &= " " & Replace(byRetorno.erros(i).Complemento, vbCrLf, "")
                        End If
                        byMsg &= vbCrLf & vbCrLf
                    Next
                End If
            End If
            ' byMsg is filled only by the error branches. An empty response is logged directly
            ' above, and a 201 leaves byMsg empty.
            If byMsg.Length > 0 Then
                TransmiteNFSe = "Erro salvando erros do retorno"
                Imprime(byMsg, bytblNFe("Controle"), Imprime_Modo.LogMensagemStatus, 2)
            End If
        Catch ex As Exception
            ' The step name kept in the function result is logged together with the exception
            ' text.
            Imprime("Erro TransmiteNFSe: " & TransmiteNFSe & " - " & ex.Message, bytblNFe("Controle"), Imprime_Modo.LogMensagemStatus, 2, 0)
        End Try
    End Function

    ''' <summary>
    ''' Reads the returned NFS-e XML into a DataSet and compares its totals and rates with the
    ''' figures held in the database. It returns an empty string when nothing differs, a prefixed
    ''' divergence message when something does, or an error text when loading or querying fails.
    ''' </summary>
    Function VerificaDiferencaValoresNFSe(byXML As String, byControle As Long) As String
        Dim byDs As New DataSet
        Dim byTbl As New Recordset
        Dim bySql As String = ""
        Dim byReturn As String
        Dim divergencia As Boolean
        Dim byValoresXML As DataRow
        Dim byValoresLiquido As DataRow
        Dim byValoresIBSCBS As DataRow
        Dim byValoresISSQN As DataRow
        Dim byValoresPIS As DataRow
        Try
            ' DataSet.ReadXml infers tables from the nested elements. The PegarRow helpers then
            ' take the rows for infNFSe, valores, IBSCBS values, tribMun and piscofins, and any of
            ' these may be Nothing.
            byDs.ReadXml(XmlReader.Create(New StringReader(byXML)))
            byValoresXML = PDFNComFuncoes.PegarRowFilho("NFSe", "infNFSe", byDs)
            byValoresLiquido = PDFNComFuncoes.PegarRowFilho("infNFSe", "valores", byDs)
            byValoresIBSCBS = PDFNComFuncoes.PegarRowNeto("infNFSe", "IBSCBS", "Valores", byDs)
            byValoresISSQN = PDFNComFuncoes.PegarRowFilho("trib", "tribMun", byDs)
            byValoresPIS = PDFNComFuncoes.PegarRowNeto("trib", "tribFed", "piscofins", byDs)
        Catch ex As Exception
            Return "Erro ao Comparar Valores NFSeNacional: Carregar XML: " + ex.Message
        End Try
        ' If there is no infNFSe row, nothing is compared and an empty string is returned, which
        ' reads the same as "no divergence".
        If byValoresXML Is Nothing Then
            Return ""
        Else
            Try
                ' One row is produced per ValorNota/vBC pair. PIS and COFINS amounts are summed
                ' across items, rates take the item maximum, and the ISSQN rate falls back to 0
                ' when every item is null. If no row comes back, the function returns an empty
                ' string.
                bySql = String.Format("SELECT Movimento.ValorNota AS ValorNota, MovimentoTributo.vBC AS vBC, ISNULL(MAX(MovimentoItem.AliqISSQN),0) AS AliqISSQN, SUM(MovimentoItem.ValorPIS) AS vPIS, SUM(MovimentoItem.ValorCOFINS) AS vCOFINS,
                MAX(MovimentoItem.PercPIS) AS AliqPIS, MAX(MovimentoItem.PercCOFINS) AS AliqCOFINS
                FROM Movimento
                INNER JOIN MovimentoNFE ON Movimento.Controle = MovimentoNFE.ControleOriginal
                INNER JOIN MovimentoTributo ON Movimento.Controle = MovimentoTributo.ItemControle
                INNER JOIN MovimentoItem ON Movimento.Controle = MovimentoItem.Itemcontrole
                WHERE MovimentoNFE.Controle = {0}
                GROUP BY ValorNota,vBC", byControle)
                byTbl.Open(bySql, fDB)
                byReturn = ""
                divergencia = False
                If Not byTbl.EOF Then
                    ' Each check runs only when the element exists as a column, so a missing tag
                    ' is skipped rather than counted as a divergence.
                    If Not byValoresLiquido Is Nothing AndAlso byValoresLiquido.Table.Columns.Contains("vLiq") Then
                        ' XML values are parsed with the invariant culture and compared as exact
                        ' decimals. vLiq "1500.00" matches ValorNota 1500, while "1499.99" appends
                        ' "Valor Liquido: XML:1499.99 Sistema:1500, ".
                        If Convert.ToDecimal(byValoresLiquido("vLiq"), CultureInfo.InvariantCulture) <> CDec(byTbl("ValorNota")) Then
                            byReturn &= $"Valor Liquido: XML:{byValoresLiquido("vLiq")} Sistema:{byTbl("ValorNota")}, "
                            divergencia = True
                        End If
                    End If
                    If Not byValoresIBSCBS Is Nothing AndAlso byValoresIBSCBS.Table.Columns.Contains("vbc") Then
                        If Convert.ToDecimal(byValoresIBSCBS("vbc"), CultureInfo.InvariantCulture) <> CDec(byTbl("vbc")) Then
                            byReturn &= $"Valor base de cálculo ibscbs: xml:{byValoresIBSCBS("vbc")} sistema:{byTbl("vbc")}, "
                            divergencia = True
                        End If
                    End If
                    If Not byValoresISSQN Is Nothing AndAlso byValoresISSQN.Table.Columns.Contains("pAliq") Then
                        If Convert.ToDecimal(byValoresISSQN("pAliq"), CultureInfo.InvariantCulture) <> CDec(byTbl("AliqISSQN")) Then
                            byReturn &= $"Valor alíquota do ISSQN: xml:{byValoresISSQN("pAliq")} sistema:{byTbl("AliqISSQN")}"
                            divergencia = True
                        End If
                    End If
                    ' The same piscofins row supplies the PIS and COFINS rates and amounts, each
                    ' checked only when its own column is present.
                    If Not byValoresPIS Is Nothing AndAlso byValoresPIS.Table.Columns.Contains("pAliqPis") Then
                        If Convert.ToDecimal(byValoresPIS("pAliqPis"), CultureInfo.InvariantCulture) <> CDec(byTbl("AliqPis")) Then
                            byReturn &= $"Valor alíquota do PIS: xml:{byValoresPIS("pAliqPis")} sistema:{byTbl("AliqPis")}"
                            divergencia = True
                        End If
                    End If
                    If Not byValoresPIS Is Nothing AndAlso byValoresPIS.Table.Columns.Contains("pAliqCOFINS") Then
                        If Convert.ToDecimal(byValoresPIS("pAliqCOFINS"), CultureInfo.InvariantCulture) <> CDec(byTbl("AliqCOFINS")) Then
                            byReturn &= $"Valor alíquota do COFINS: xml:{byValoresPIS("pAliqCOFINS")} sistema:{byTbl("AliqCOFINS")}"
                            divergencia = True
                        End If
                    End If
                    If Not byValoresPIS Is Nothing AndAlso byValoresPIS.Table.Columns.Contains("vPis") Then 'SOMENTE PIS/COFINS 50,51 TERÁ *vPIS*
                        If Convert.ToDecimal(byValoresPIS("vPis"), CultureInfo.InvariantCulture) <> CDec(byTbl("vPis")) Then
                            byReturn &= $"Valor do PIS: xml:{byValoresPIS("vPis")} sistema:{byTbl("vPis")}"
                            divergencia = True
                        End If
                    End If
                    If Not byValoresPIS Is Nothing AndAlso byValoresPIS.Table.Columns.Contains("vCofins") Then
                        If Convert.ToDecimal(byValoresPIS("vCofins"), CultureInfo.InvariantCulture) <> CDec(byTbl("vCofins")) Then
                            byReturn &= $"Valor do COFINS: xml:{byValoresPIS("vCofins")} sistema:{byTbl("vCofins")}"
                            divergencia = True
                        End If
                    End If
                End If
                ' The warning prefix is added only when at least one check failed, so a clean
                ' comparison returns an empty string.
                If divergencia Then
                    byReturn = "ATENÇÃO: Existe Divergência entre os valores Retornados pelo SEFAZ e os valores gravados no Sistema: " & byReturn
                End If
                Return byReturn
            Catch ex As Exception
                Return "Erro ao Comparar Valores NFSeNacional: " + ex.Message
            End Try
        End If
    End Function

    ''' <summary>
    ''' Polls for notes of one branch, but only on every 15th call for that branch code. Each
    ''' pending note is handed to the event return routine.
    ''' </summary>
    Sub RetornoNFSe(ByVal byTblFilial As Recordset)
        Dim bySql As String
        Dim byTbl As New Recordset
        ' Static keeps the counters between calls, indexed by branch Codigo from 0 to 10000. On
        ' the 15th call the counter for that branch is reset to 0 and the query runs.
        Static byCont(10000) As Long
        byCont(byTblFilial("Codigo")) = byCont(byTblFilial("Codigo")) + 1
        If byCont(byTblFilial("Codigo")) = 15 Then
            byCont(byTblFilial("Codigo")) = 0
            bySql = "SELECT Chave, RPS, Recibo, Lote, MovimentoNFE.Controle, MovimentoNFE.Status, MovimentoNFE.StatusCancelar, MovimentoNFE.DataNFE, MovimentoNFE.Ambiente, MovimentoNFE.MensagemErro"
            bySql += " FROM MovimentoNFE "
            bySql += " WHERE MovimentoNFE.Servico = 1 "
            ' This picks service notes (Servico = 1) that are waiting on a send or a cancellation
            ' in state 5, with at most 100 attempts, for this branch plus the fRestricao filter.
            bySql += " AND (Status = 5 OR StatusCancelar = 5) "
            bySql += " AND Tentativa <= 100"
            bySql += " AND MovimentoNFE.FilialNFE = " & byTblFilial("Codigo") & fRestricao
            byTbl.Open(bySql, fDB)
            If Not byTbl.EOF Then
                Do While Not byTbl.EOF
                    ' fControle is set to the current row's Controle before each dispatch.
                    fControle = byTbl("controle")
                    If byTbl("StatusCancelar") = 5 Then
                    End If
                    ' Only versions 1.00 and 1.01 dispatch; rows for other versions are passed
                    ' over without any action.
                    Select Case byTblFilial("VersaoNFSe")
                        Case "1.00", "1.01"
                            RetornoWEBNFSeEvento(byTblFilial, byTbl, 0)
                    End Select
                    byTbl.MoveNext()
                Loop
            End If
        End If
    End Sub
End Class
