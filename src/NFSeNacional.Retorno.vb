' Queries the national NFSe service for a note's events or its issued document, then applies the
' outcome to the local database and file repository. RetornoWEBNFSeEvento fetches the events by
' access key. A cancellation or substitution event marks the note as cancelled, and any other
' outcome falls through to RetornoWEBNFSeAprovacao. That function downloads the issued NFSe,
' stores its XML in SQL, has TrataRetorno write number, key and status, then saves the file and
' sets the DANFE flag. Each public function keeps its current step label in its own return value,
' so its catch block can report where it failed.
Option Compare Text

Imports System.Xml
Imports RestSharp
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports Newtonsoft.Json

Partial Public Class NFSeNacional

    ''' <summary>
    ''' Realiza o tratamento do retorno da consulta dos eventos a NFSe
    ''' </summary>
    Public Function RetornoWEBNFSeEvento(byTblFilial As CentralDranolix.Net.Recordset, byTblNFE As CentralDranolix.Net.Recordset, Optional ByVal byTipoConsulta As Integer = 0)
        Dim lCertificado As New System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim lXML As New System.Xml.XmlDocument
        Dim lDataSet As New System.Data.DataSet
        Dim lXMLTeste As New XmlDocument
        Dim TblEvento As New CentralDranolix.Net.Recordset
        Dim Tbl As New CentralDranolix.Net.Recordset
        Dim lURL As String = ""
        ' The return value doubles as a progress label: each stage overwrites it, early exits
        ' return the label of the stage that stopped, and the catch block puts it into the error
        ' message.
        RetornoWEBNFSeEvento = ""

        Try
            RetornoWEBNFSeEvento = "Obtendo link"
            ' Type 0, the default, uses URL code 2 and any other value uses code 21. In both cases
            ' the template's {chaveAcesso} placeholder is then replaced with the note's access
            ' key.
            If byTipoConsulta = 0 Then
                GetURL(2, lURL, byTblNFE.Fields("Ambiente")) ' URL consulta
            Else
                GetURL(21, lURL, byTblNFE.Fields("Ambiente")) ' URL - consulta evento que cancelou
            End If

            lURL = lURL.Replace("{chaveAcesso}", byTblNFE.Fields("Chave"))

            RetornoWEBNFSeEvento = "Obtendo certificado"
            Try
                lCertificado = ObterCertificado(byTblFilial.Fields("CertificadoBase64"), byTblFilial.Fields("Certificado"), byTblFilial.Fields("CertificadoSenha"), byTblFilial.Fields("CertificadoA3"), byTblFilial.Fields("CertificadoA3Senha"))
                ' Expiry is compared against local Now. An expired certificate is only logged, and
                ' the function exits without touching the note, returning "Obtendo certificado".
                If lCertificado.NotAfter < Now Then
                    Dim xMsg As String
                    xMsg = "CERTIFICADO VENCEU EM [" & lCertificado.NotAfter.ToString & "]."
                    Imprime(xMsg, byTblNFE.Fields("Controle"), Imprime_Modo.LogMensagem)
                    Exit Function
                End If
            Catch ex As Exception
                Dim xMsg As String
                ' A failure while loading the certificate is logged and ends the call here instead
                ' of reaching the outer catch.
                xMsg = "Erro ao ler Certificado. Verificando Retorno do Protocolo: [" & byTblNFE.Fields("Recibo") & "]"
                Imprime(xMsg, byTblNFE.Fields("Controle"), Imprime_Modo.LogMensagem)
                Exit Function
            End Try

            RetornoWEBNFSeEvento = "Envio/Retorno"
            Dim lRestClient As New RestClient(lURL)
            Dim lRestRequest As New RestRequest(Method.GET)
            Dim lRetorno As New RestResponse
            ' A new collection is assigned before adding, so the request carries only this
            ' filial's certificate as its client certificate.
            lRestClient.ClientCertificates = New System.Security.Cryptography.X509Certificates.X509CertificateCollection()
            lRestClient.ClientCertificates.Add(lCertificado)
            lRetorno = lRestClient.Execute(lRestRequest)

            'Tratamento do Retorno 200 - Sucesso ou 500 - Algum erro -->
            Dim Retorno As New RetornoConsulta
            ' A null response is treated as a connection failure and logged without changing the
            ' note.
            If IsNothing(lRetorno) = True Then
                Dim xMsg As String
                xMsg = "Não foi possível se conectar ao servidor. Retorno vazio."
                Imprime(xMsg, byTblNFE.Fields("Controle"), Imprime_Modo.LogMensagemStatus, 2)
                Exit Function
            Else
                ' Any status other than 200 skips event handling and goes straight to the
                ' issued-document query in the outer Else.
                If lRetorno.StatusCode = 200 Then
                    RetornoWEBNFSeEvento = "Tratando retorno"
                    ' Only the first event is examined. An empty eventos array makes the index
                    ' throw, and the outer catch reports it as "Tratando retorno".
                    Retorno = JsonConvert.DeserializeObject(Of RetornoConsulta)(lRetorno.Content)

                    'Convertendo XML Vindo em Base64
                    Dim byteData As Byte() = Convert.FromBase64String(Retorno.eventos(0).arquivoXml)
                    ' The field is Base64 twice over. The first decode yields Base64 text, read as
                    ' characters with the system default encoding, and the second decode gives the
                    ' gzip bytes decompressed below.
                    byteData = Convert.FromBase64String(System.Text.Encoding.Default.GetString(byteData))
                    Dim xRetornoTexto As String = System.Text.Encoding.Default.GetString(byteData)

                    Dim xRetornoXML As String
                    Using lMemoryStreamResponse = New MemoryStream(byteData)
                        Using lGZipStreamResponse As GZipStream = New GZipStream(lMemoryStreamResponse, CompressionMode.Decompress)
                            ' The whole stream is copied, however many reads it takes.
                            Using lMemoryStreamXml As New MemoryStream()
                                lGZipStreamResponse.CopyTo(lMemoryStreamXml)
                                xRetornoXML = Encoding.UTF8.GetString(lMemoryStreamXml.ToArray())
                            End Using
                        End Using
                    End Using

                    ' Any trailing NUL characters must be trimmed or LoadXml rejects the text.
                    lXML.LoadXml(xRetornoXML.TrimEnd(Chr(0)))

                    ' ReadXml infers one table per repeating or nested element, so the infPedReg
                    ' table used below must exist in the event XML or the lookup throws.
                    lDataSet.ReadXml(XmlReader.Create(New StringReader(lXML.OuterXml))) 'Criando estrutura do Dataset com o XML
                    ' CLng turns Controle into a number before it is concatenated into the SQL. A
                    ' non-numeric value throws and is reported by the outer catch.
                    TblEvento.Open("SELECT MensagemErro FROM MovimentoNFe WHERE Controle = " & CLng(byTblNFE.Fields("Controle")), fDB)

                    ' Codes are matched as substrings of the whole XML text, case-insensitively.
                    ' If both codes appear, the cancellation branch wins because it is tested
                    ' first.
                    If InStr(lXML.OuterXml, "e101101", CompareMethod.Text) > 0 Then 'Codigo para consulta com cancelamento atrelado a NFSe
                        Dim xMsg As String
                        xMsg = "NFSe cancelada na SEFAZ. Chave: " & lDataSet.Tables("infPedReg").Rows(0).Item("chNFSe")
                        Imprime(xMsg, byTblNFE.Fields("Controle"), Imprime_Modo.LogMensagemStatusCancelar, 3, 3)

                        Tbl.Add("")
                        Tbl.Add("DANFE", 1, 1)
                        fCommander.AtribuirDataOperador(Tbl)
                        ' Tbl.Update is placed between the table name and WHERE, so it supplies
                        ' the assignments built from the fields added just above, limited to this
                        ' note's Controle.
                        fDB.Execute("UPDATE MovimentoNFe " & Tbl.Update & " WHERE Controle = " & CLng(byTblNFE.Fields("Controle")))
                        SalvarNFSe(byTblFilial, byTblNFE.Fields("Controle"))
                    ElseIf InStr(lXML.OuterXml, "e105102", CompareMethod.Text) > 0 Then 'Codigo para consulta com substituição atrelado a NFSe
                        Dim xMsg As String
                        xMsg = "NFSe cancelada na SEFAZ por evento de substituição. Chave: " & lDataSet.Tables("infPedReg").Rows(0).Item("chNFSe")
                        Imprime(xMsg, byTblNFE.Fields("Controle"), Imprime_Modo.LogMensagemStatusCancelar, 3, 3)

                        Tbl.Add("")
                        ' For a substitution, the full event XML is first stored in retCancNFe of
                        ' NFE.dbo.NFE, and then the same DANFE update as a plain cancellation is
                        ' applied to MovimentoNFe.
                        Tbl.Add("retCancNFe", lXML.OuterXml, 2)
                        fCommander.AtribuirDataOperador(Tbl)
                        fDB.Execute("UPDATE NFE.dbo.NFE " & Tbl.Update & " WHERE Controle = " & CLng(byTblNFE.Fields("Controle")))

                        Tbl.Add("")
                        Tbl.Add("DANFE", 1, 1)
                        fCommander.AtribuirDataOperador(Tbl)
                        fDB.Execute("UPDATE MovimentoNFe " & Tbl.Update & " WHERE Controle = " & CLng(byTblNFE.Fields("Controle")))
                        SalvarNFSe(byTblFilial, byTblNFE.Fields("Controle"))
                    Else
                        ' When no cancelling event code is present, the issued document is queried
                        ' instead.
                        RetornoWEBNFSeAprovacao(byTblFilial, byTblNFE)
                    End If
                Else
                    RetornoWEBNFSeAprovacao(byTblFilial, byTblNFE)
                End If
            End If
        Catch ex As Exception
            Dim xMsg As String
            ' The message includes the step reached, for example "Envio/Retorno" when the request
            ' itself threw.
            xMsg = "Erro RetornoWEBNFSeEvento: " & RetornoWEBNFSeEvento & " - " & ex.Message
            Imprime(xMsg, byTblNFE.Fields("Controle"), Imprime_Modo.LogMensagemStatusCancelar, 2)
        End Try
    End Function

    ''' <summary>
    ''' Downloads the issued NFSe for the note's key from URL code 5. On status 200 it records the
    ''' XML, the returned data and the file. On any other status it logs the service's error code
    ''' and text.
    ''' </summary>
    Public Function RetornoWEBNFSeAprovacao(byTblFilial As CentralDranolix.Net.Recordset, byTblNFE As CentralDranolix.Net.Recordset)
        Dim lCertificado As New System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim lXML As New System.Xml.XmlDocument

        Dim lDataSet As New System.Data.DataSet
        Dim lXMLTeste As New XmlDocument
        Dim TblNota As New CentralDranolix.Net.Recordset
        Dim TblNFE As New CentralDranolix.Net.Recordset
        Dim lURL As String = ""
        Dim Mensagem_NFSe As String = ""
        RetornoWEBNFSeAprovacao = ""

        Try
            RetornoWEBNFSeAprovacao = "Obtendo link"
            GetURL(5, lURL, byTblNFE.Fields("Ambiente")) ' URL SEFAZ Aprovação
            lURL = lURL.Replace("{chaveAcesso}", byTblNFE.Fields("Chave"))

            RetornoWEBNFSeAprovacao = "Obtendo certificado"
            ' Unlike the event query, certificate errors are not caught separately. They reach the
            ' outer catch with "Obtendo certificado" in the message.
            lCertificado = ObterCertificado(byTblFilial.Fields("CertificadoBase64"), byTblFilial.Fields("Certificado"), byTblFilial.Fields("CertificadoSenha"), byTblFilial.Fields("CertificadoA3"), byTblFilial.Fields("CertificadoA3Senha"))
            If lCertificado.NotAfter < Now Then
                Dim xMsg As String
                xMsg = "CERTIFICADO VENCEU EM [" & lCertificado.NotAfter.ToString & "]."
                Imprime(xMsg, byTblNFE.Fields("Controle"), Imprime_Modo.LogMensagemStatus)
                Exit Function
            End If

            RetornoWEBNFSeAprovacao = "Envio/Retorno"
            Dim lRestClient As New RestClient(lURL)
            Dim lRestRequest As New RestRequest(Method.GET)
            Dim lRetorno As New RestResponse
            lRestClient.ClientCertificates = New System.Security.Cryptography.X509Certificates.X509CertificateCollection()
            lRestClient.ClientCertificates.Add(lCertificado)
            lRetorno = lRestClient.Execute(lRestRequest)

            If IsNothing(lRetorno) = True Then
                Dim xMsg As String
                xMsg = "Não foi possível se conectar ao servidor. Retorno vazio."
                Imprime(xMsg, byTblNFE.Fields("Controle"), Imprime_Modo.LogMensagemStatus, 2)
                Exit Function
            Else
                If lRetorno.StatusCode = 200 Then
                    Dim LoteEnviarNFSeResposta As New RetornoDPS
                    LoteEnviarNFSeResposta = JsonConvert.DeserializeObject(Of RetornoDPS)(lRetorno.Content)

                    'Descompactar GZIP - os dados retornam diferente da consulta da NFSe para download do DFe
                    RetornoWEBNFSeAprovacao = "Descompactando GZIP"
                    ' Here the payload is Base64 only once before the gzip stage, unlike the
                    ' doubly encoded event response.
                    Dim byteData As Byte() = Convert.FromBase64String(LoteEnviarNFSeResposta.nfseXmlGZipB64)
                    Dim xRetornoXML As String
                    Using lMemoryStreamResponse = New MemoryStream(byteData)
                        Using lGZipStreamResponse As GZipStream = New GZipStream(lMemoryStreamResponse, CompressionMode.Decompress)
                            Using lMemoryStreamXml As New MemoryStream()
                                lGZipStreamResponse.CopyTo(lMemoryStreamXml)
                                xRetornoXML = Encoding.UTF8.GetString(lMemoryStreamXml.ToArray())
                            End Using
                        End Using
                    End Using

                    lXML.LoadXml(xRetornoXML.TrimEnd(Chr(0))) 'Salvando na estrutura de XML
                    Dim xNomeArq As String

                    RetornoWEBNFSeAprovacao = "Salvando XML SQL"
                    'Salvando XML local no SQL
                    TblNFE.Clear()
                    TblNFE.Add("XMLDistribuicao", lXML.OuterXml, 2)
                    fCommander.AtribuirDataOperador(TblNFE)
                    ' The update joins nfe.dbo.nfe to movimentonfe on Controle, so a note with no
                    ' MovimentoNFe row leaves the XML unsaved without error. TrataRetorno, called
                    ' next, has no handler of its own, so its failures land in the catch below
                    ' still labelled "Salvando XML SQL".
                    fDB.Execute("update nfe.dbo.nfe " & TblNFE.Update(False) & " from nfe.dbo.nfe as nfe inner join  movimentonfe on nfe.controle = movimentonfe.controle where movimentonfe.controle = " & CLng(byTblNFE.Fields("Controle")))


                    'Trata Retorno
                    TrataRetorno(byTblNFE, lXML.OuterXml)

                    'Salvando XML no repositório
                    RetornoWEBNFSeAprovacao = "Salvando XML Repositorio"
                    ' The folder is the repository root, then the masked filial document, then the
                    ' note's year and month as yyyy-MM, then NFS-e. It ends with a backslash so
                    ' the file name can be appended directly.
                    xNomeArq = fRepositorio & fCommander.TrataMascaraDocumento(byTblFilial.Fields("Documento").ToString) & "\" & Format(byTblNFE.Fields("DataNFE"), "yyyy-MM") & "\NFS-e\"

                    Try
                        ' A failed existence check or creation is ignored. If the folder is then
                        ' missing, the StreamWriter below throws and the outer catch reports
                        ' "Salvando XML Repositorio".
                        If Not Directory.Exists(xNomeArq) Then Directory.CreateDirectory(xNomeArq)
                    Catch ex As Exception ' caso ocorra erro em EXISTS, significa que negaram o acesso ao SQL ao FILESTREAM
                    End Try

                    ' The key is read again after TrataRetorno has written the returned Chave, so
                    ' the file is named with the key from the service.
                    TblNota.Open("SELECT Chave FROM MovimentoNFE WHERE Controle = " & CLng(byTblNFE.Fields("Controle")), fDB)
                    ' Append is False, so an existing file with the same key is overwritten. The
                    ' encoding is UTF-8 without a byte-order mark.
                    Dim NewStreamWriter As New StreamWriter(xNomeArq & TblNota.Fields("Chave") & ".xml", False, New System.Text.UTF8Encoding(False), 512)
                    NewStreamWriter.Write(lXML.OuterXml)
                    NewStreamWriter.Close()

                    Dim xDivergenciaNota As String = ""
                    ' Any non-empty text returned here is logged, and processing continues
                    ' regardless.
                    xDivergenciaNota = VerificaDiferencaValoresNFSe(lXML.OuterXml, byTblNFE.Fields("Controle"))
                    If xDivergenciaNota <> "" Then Imprime(xDivergenciaNota, byTblNFE.Fields("Controle"), Imprime_Modo.LogMensagem)

                    'Standart
                    TblNFE.Add("")
                    TblNFE.Add("DANFE", 1, 1)    'Separação DANFE diferente da parametrização padrão
                    fCommander.AtribuirDataOperador(TblNFE)
                    fDB.Execute("UPDATE MovimentoNFe " & TblNFE.Update(False) & " WHERE Controle = " & CLng(byTblNFE.Fields("Controle")))
                    SalvarNFSe(byTblFilial, byTblNFE.Fields("Controle"))
                Else
                    ' On a non-200 status the body is read as an error object. If erro is absent,
                    ' the member access throws and the outer catch logs that instead.
                    Dim xRetornoEvento As New RetornoEventoAprovacao
                    xRetornoEvento = JsonConvert.DeserializeObject(Of RetornoEventoAprovacao)(lRetorno.Content)
                    RetornoWEBNFSeAprovacao = "Retornou com erro"

                    Mensagem_NFSe = ""
                    ' Line breaks are stripped so the message reads "Codigo: X - Mensagem: Y Z" on
                    ' one line. The complement Z is appended only when non-empty, and two trailing
                    ' newlines separate this entry from later text.
                    Mensagem_NFSe &= "Codigo: " & xRetornoEvento.erro.Codigo & " - Mensagem: " & Replace(xRetornoEvento.erro.Descricao, vbNewLine, "")
                    If Replace(xRetornoEvento.erro.Complemento, vbNewLine, "") <> "" Then
                        Mensagem_NFSe &= " " & Replace(xRetornoEvento.erro.Complemento, vbNewLine, "")
                    End If
                    Mensagem_NFSe &= vbNewLine & vbNewLine
                    Imprime(Mensagem_NFSe, byTblNFE.Fields("Controle"), Imprime_Modo.LogMensagemStatusCancelar, 2)
                End If
            End If
        Catch ex As Exception
            Dim xMsg As String
            xMsg = "Erro RetornoWEBNFSeAprovacao: " & RetornoWEBNFSeAprovacao & " - " & ex.Message
            Imprime(xMsg, byTblNFE.Fields("Controle"), Imprime_Modo.LogMensagemStatus, 3, 4)
        End Try
    End Function

    ''' <summary>
    ''' Writes the issued NFSe's data back to MovimentoNFe, Movimento and the receivable titles. The
    ''' number, processing time and key are taken from the infNFSe and infDPS tables that ReadXml
    ''' infers from the XML. There is no error handling, so a missing table or column throws to the
    ''' caller.
    ''' </summary>
    Public Function TrataRetorno(byTblNFe As CentralDranolix.Net.Recordset, byXML As String) As String
        Dim TblNFE As New CentralDranolix.Net.Recordset
        Dim TblMensagem As New CentralDranolix.Net.Recordset
        Dim lDTBRetorno As New System.Data.DataSet
        lDTBRetorno.ReadXml(XmlReader.Create(New StringReader(byXML)))

        'MOVIMENTO - TblNFE - RECIBO/DATARECIBO
        TrataRetorno = "Alterando registro MovimentoNFe"
        TblMensagem.Open("SELECT Controle, MensagemErro from MovimentoNFe WHERE Controle = " & CLng(byTblNFe.Fields("Controle")), fDB)
        ' Nothing is updated when no MovimentoNFe row has this Controle. The function then returns
        ' only the step label.
        If Not TblMensagem.EOF Then
            TblNFE.Clear()
            ' The new success line with the DPS Id is placed before the previous MensagemErro, so
            ' older messages stay below the newest one.
            TblNFE.Add("Mensagemerro", FormatDateTime(lDTBRetorno.Tables("infNFSe").Rows(0).Item("dhProc"), Microsoft.VisualBasic.DateFormat.GeneralDate) & vbNewLine & "NFSe enviada com sucesso. Id DPS: " & lDTBRetorno.Tables("infDPS").Rows(0).Item("Id") & vbNewLine & vbNewLine & TblMensagem.Fields("mensagemerro"), 2)
            TblNFE.Add("datarecibo", FormatDateTime(lDTBRetorno.Tables("infNFSe").Rows(0).Item("dhProc"), Microsoft.VisualBasic.DateFormat.GeneralDate), 3)
            TblNFE.Add("Status", 3)
            TblNFE.Add("EmailEnviado", 5, 1)
            TblNFE.Add("DANFE", 1, 1) 'Não imprimi DANFE na saida
            ' Right keeps the final 50 characters: an id of 53 characters loses its first 3, and
            ' an id shorter than 50 is kept whole.
            TblNFE.Add("Chave", Right(lDTBRetorno.Tables("infNFSe").Rows(0).Item("id"), 50), 2) 'pega os ultimos 50 digitos da tag id
            TblNFE.Add("NotaNFE", lDTBRetorno.Tables("infNFSe").Rows(0).Item("nNFSe"), 1)
            ' The year comes from the local clock at processing time, not from dhProc.
            TblNFE.Add("NFSeAno", Format(Date.Now, "yyyy"), 1)
            TblNFE.Add("NFSeNumero", lDTBRetorno.Tables("infNFSe").Rows(0).Item("nNFSe"), 1)
            fCommander.AtribuirDataOperador(TblNFE)
            fDB.Execute("UPDATE MovimentoNFe " & TblNFE.Update(False) & " WHERE Controle = " & CLng(byTblNFe.Fields("Controle")))

            ' This log line carries the full infNFSe id, not the trimmed 50-character key stored
            ' above.
            Dim xMsg As String = " Lote enviado com sucesso. " & FormatDateTime(lDTBRetorno.Tables("infNFSe").Rows(0).Item("dhProc"), Microsoft.VisualBasic.DateFormat.GeneralDate) & " -  Id DPS: " & lDTBRetorno.Tables("infDPS").Rows(0).Item("Id") & "/Chave: " & lDTBRetorno.Tables("infNFSe").Rows(0).Item("id")
            Imprime(xMsg, 0, Imprime_Modo.Log)

            'ATUALIZANDO CONTAS A RECEBER - GERADAS PELO SISTEMA
            TblNFE.Clear()
            TblNFE.Add("Nota", lDTBRetorno.Tables("infNFSe").Rows(0).Item("nNFSe"), 1)
            fCommander.AtribuirDataOperador(TblNFE)
            ' The NFSe number is copied to the movement and to the titles linked through
            ' ControleNota, so all three records share the same number.
            fDB.Execute("UPDATE Movimento " & TblNFE.Update(False) & " WHERE Controle = " & CLng(byTblNFe.Fields("Controle")))

            ' Atualiza titulos gerados
            TblNFE.Clear()
            TblNFE.Add("Titulo", lDTBRetorno.Tables("infNFSe").Rows(0).Item("nNFSe"), 1)
            fCommander.AtribuirDataOperador(TblNFE)
            fDB.Execute("UPDATE CRP0001.dbo.Titulo  " & TblNFE.Update(False) & " WHERE ControleNota = " & CLng(byTblNFe.Fields("Controle")))

            ' This runs only after every update above has succeeded for this Controle.
            SetaStatusPedidoAnteriorAoErro(byTblNFe.Fields("Controle"), fDB)
        End If
    End Function

End Class
