' Queries the NFS-e distribution REST service, with a client certificate, for documents addressed
' to a company, either one document by access key or a batch after the last stored NSU. The
' certificate is loaded, the URL template is chosen, a GET is sent, and the JSON reply is parsed.
' Each compressed XML is expanded and passed to SalvarXMLNFSEDFe or SalvarXMLEventoNSFEDFe, and
' then ConsultaNFE and DownloadNFE rows are updated. The local flags processoOK and Finalizou
' decide the closing status message. Option Compare Text makes every string "=" in the file
' case-insensitive, including the TipoDocumento and StatusProcessamento checks.
Option Compare Text

Imports System.Math
Imports CentralDranolix.Net
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Security
Imports RestSharp
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Security.Cryptography.Xml
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports PdfiumViewer
Imports System.Linq
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Web.Services.Description


Partial Public Class NFeDistDFe
    ''' <summary>
    ''' byTblConsulta is a ConsultaNFE row and must hold the columns read below: the certificate
    ''' fields, Controle, chNFe, tpAmb, ultNSU, CNPJ, Filial, VersaoNFSe, Documento and UF. Failures
    ''' are reported through ImprimeNFEConsulta and table updates instead of being raised to the
    ''' caller.
    ''' </summary>
    Public Sub TransmiteConsultaDestNFSe(byTblConsulta As Recordset)


        Dim _cert As New X509Certificate2

        Dim processoOK As Boolean
        Dim objXML As New DataSet
        Dim strXML As String
        Dim objDataSet As New DataSet
        Dim RegistroBusca As New Recordset
        Dim Retorno As New XmlDocument
        Dim TblEventos As New Recordset
        Dim URL As String = ""


        Try
            ' Any exception from ObterCertificado ends the method after it is logged, so no
            ' request is sent without a certificate.
            _cert = ObterCertificado(byTblConsulta("CertificadoBase64"), byTblConsulta("Certificado"), byTblConsulta("CertificadoSenha"), byTblConsulta("CertificadoA3"), byTblConsulta("CertificadoA3Senha"))

            ' Expiry is checked against local time, and the method stops before any network call.
            If _cert.NotAfter < Now Then
                ImprimeNFEConsulta("CERTIFICADO VENCEU EM [" & _cert.NotAfter.ToString & "].", byTblConsulta("Controle"), True, True, 0, False)
                Exit Sub
            End If

        Catch ex As Exception
            ImprimeNFEConsulta("Erro ao ler Certificado. ", byTblConsulta("Controle"), True, True, 0, False)
            Exit Sub
        End Try


        Dim ChaveRetornada As Boolean

        ' A null or empty chNFe selects batch mode, which uses URL template 6 and the stored
        ' ultNSU. Otherwise template 5 is filled with the key. ChaveRetornada records the mode,
        ' and both the reply parsing and the final DownloadNFE handling branch on it.
        If ValNull(byTblConsulta("chNFe"), "") = "" Then
            'consulta sem chave, unica forma de receber resumo
            Call fNFSeNac.GetURL(6, URL, byTblConsulta("tpAmb"))
            URL = URL.Replace("{UltimoNSU}", byTblConsulta("ultNSU"))
            ChaveRetornada = False
        Else
            'consulta com chave
            Call fNFSeNac.GetURL(5, URL, byTblConsulta("tpAmb"))
            URL = URL.Replace("{chaveAcesso}", byTblConsulta("chNFe"))
            ChaveRetornada = True
        End If


        Dim Client = New RestClient(URL)
        Dim request = New RestRequest()
        request.Method = Method.GET
        Dim response As New RestResponse

        ' The company CNPJ travels as the cnpjConsulta query parameter in both modes.
        request.AddQueryParameter("cnpjConsulta", byTblConsulta("CNPJ").ToString())

        Try
            ' The certificate is attached as the TLS client certificate, so the service can
            ' identify the caller from it.
            Client.ClientCertificates = New X509CertificateCollection()
            Client.ClientCertificates.Add(_cert)

            'define protocolo TLS 1.2, conforme manual do emissor nacional v1.01
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            ' Executa a requisição no endpoint e retorna sua resposta
            response = Client.Execute(request)

            ' The folder comes from a configuration entry and is passed to each save routine as
            ' the destination for the XML.
            Dim strPastaTemp As String = Me.fCommander.BuscaEntradaPadrao("CaminhoNF - eRecebidas", Me.dbNFE)
            processoOK = False
            ' processoOK means at least one document was saved. Finalizou means a failure has
            ' already been logged and recorded, which suppresses the "no document" branch at the
            ' end.
            Dim Finalizou As Boolean = False


            If ChaveRetornada Then
                'retorno de 1 nfse
                If response.StatusCode = 200 Then

                    ' Declaring the result As Object makes later member access late-bound.
                    Dim NSFe As Object = JsonConvert.DeserializeObject(Of RetornoConsulta)(response.Content)


                    Dim DFeItem As New DFeItem
                    strXML = DescomprimirXML(NSFe.nfseXmlGZipB64)


                    ' ArquivoXml keeps the still-compressed payload, which matches batch items,
                    ' whose ArquivoXml is also compressed. NSU is 0 because this path reads no NSU
                    ' from the reply.
                    DFeItem.ArquivoXml = NSFe.nfseXmlGZipB64
                    DFeItem.ChaveAcesso = NSFe.chaveAcesso
                    DFeItem.NSU = 0

                    Call SalvarXMLNFSEDFe(byTblConsulta, DFeItem, strXML, strPastaTemp)

                    processoOK = True
                ElseIf response.StatusCode = 404 Then
                    'Chave não encontrada na base de NFSe => N é erro
                    processoOK = False
                    ' A 404 leaves both flags false, so the closing branch records the key in
                    ' DownloadNFE as not found (Status 2).
                    Finalizou = False

                Else
                    ImprimeNFEConsulta("ERRO Recebendo retorno da consulta NFSe Com Chave: " & response.StatusCode & " - " & response.StatusDescription, byTblConsulta("Controle"), True, True, 0, False)
                    RegistroBusca.Clear()
                    RegistroBusca.Add("Status", 2, Recordset.TP.Num)
                    RegistroBusca.Add("MensagemDownload", "Erro ao tentar receber retorno da consulta de NFSe com Chave. Erro: " & response.StatusCode & " - " & response.StatusDescription, Recordset.TP.Text)
                    fCommander.AtribuirDataOperador(RegistroBusca)
                    ' Only DownloadNFE rows for this key that are still at Status 0 are moved to
                    ' Status 2. Single quotes in the key are doubled so they stay inside the SQL
                    ' literal.
                    Call dbNFE.Execute("UPDATE DownloadNFE " & RegistroBusca.Update(False) & " WHERE Chave = '" & byTblConsulta("chNFe").ToString().Replace("'", "''") & "' AND Status = 0")
                    processoOK = False
                    Finalizou = True

                End If

            Else
                'retorno de multiplas nfse, com paginação acho que até 50, tem segurança que é máximo, mas faz o teste quando 50 vier
                If response.StatusCode = 200 Then
                    Try
                        Dim retorno_ As Object = Newtonsoft.Json.JsonConvert.DeserializeObject(Of RetornoNFSDFE)(response.Content)

                        If retorno_.StatusProcessamento = "DOCUMENTOS_LOCALIZADOS" AndAlso Not retorno_.LoteDFe Is Nothing Then

                            ' Items are dispatched by TipoDocumento. Unknown types are only
                            ' logged, without the two True flags, and do not set processoOK.
                            For Each item As Object In retorno_.LoteDFe
                                strXML = DescomprimirXML(item.ArquivoXml)
                                If item.TipoDocumento = "NFSE".ToString() Then
                                    Call SalvarXMLNFSEDFe(byTblConsulta, item, strXML, strPastaTemp)
                                    processoOK = True
                                ElseIf item.TipoDocumento = "EVENTO".ToString() Then
                                    Call SalvarXMLEventoNSFEDFe(byTblConsulta, item, strXML, strPastaTemp)
                                    processoOK = True
                                Else
                                    ImprimeNFEConsulta("Tipo Documento não mapeado no retorno da consulta NFSe: " + item.TipoDocumento, byTblConsulta("Controle"), False, False, 0, False)
                                End If
                            Next

                            RegistroBusca.Clear()
                            ' A second pass finds the highest NSU and counts the items. For NSUs
                            ' 101, 102 and 150, nsuMax is 150 and cont is 3. ultNSU is stored even
                            ' when every item had an unknown type.
                            Dim nsuMax As Integer = 0
                            Dim cont As Integer = 0
                            For Each item As Object In retorno_.LoteDfe
                                If item.NSU > nsuMax Then
                                    nsuMax = item.NSU
                                End If
                                cont += 1
                            Next

                            'armazena sempre maior nsu
                            RegistroBusca.Add("ultNSU", nsuMax, Recordset.TP.Int)
                            fCommander.AtribuirDataOperador(RegistroBusca)

                            ' Writing nsuMax back to this ConsultaNFE row makes the next query
                            ' start after the documents just processed.
                            Call dbNFE.Execute("UPDATE ConsultaNFE " & RegistroBusca.Update(False) & " WHERE Controle = " & byTblConsulta("Controle"))
                            ' Exactly 50 items is treated as a full page, so a new Status 0
                            ' ConsultaNFE row is queued from nsuMax to fetch the rest. For
                            ' example, 50 items with a highest NSU of 1050 queue a row with ultNSU
                            ' 1050.
                            If cont = 50 Then
                                'mandar nova consulta de NFSe inserindo nova consulta Nacional
                                RegistroBusca.Clear()
                                RegistroBusca.Add("Filial", byTblConsulta("Filial"), Recordset.TP.Int)
                                RegistroBusca.Add("Status", 0, Recordset.TP.Int)
                                ' When VersaoNFSe is null, the queued row gets version "1.00".
                                RegistroBusca.Add("Versao", ValNull(byTblConsulta("VersaoNFSe"), "1.00"), Recordset.TP.Text)
                                RegistroBusca.Add("tpAmb", byTblConsulta("tpAmb"), Recordset.TP.Int)
                                RegistroBusca.Add("xServ", "CONSULTAR NFSE DEST", Recordset.TP.Text)
                                ' The regex removes every character that is not a letter or digit,
                                ' such as dots, slashes and hyphens, from Documento.
                                RegistroBusca.Add("CNPJ", Regex.Replace((byTblConsulta("Documento")).ToString(), "[^a-zA-Z0-9]", ""), Recordset.TP.Text)
                                RegistroBusca.Add("indNFe", 0, Recordset.TP.Int)
                                RegistroBusca.Add("indEmi", 0, Recordset.TP.Int)

                                RegistroBusca.Add("ultNSU", ValNull(nsuMax, CStr(0)), Recordset.TP.Int)

                                fCommander.AtribuirDataOperador(RegistroBusca)
                                Call dbNFE.Execute("ConsultaNFE", RegistroBusca, fCommander.IDTerminal, "", True)

                            End If
                        ElseIf retorno_.StatusProcessamento = "NENHUM_DOCUMENTO_LOCALIZADO" Then
                            ' No documents leaves Finalizou false, which leads to the "no
                            ' document" message. Because this is batch mode, DownloadNFE is not
                            ' touched.
                            processoOK = False
                        Else
                            ' The HTTP status and the service status text are stored in cStat and
                            ' xMotivo, and Finalizou suppresses the generic closing message.
                            RegistroBusca.Clear()
                            RegistroBusca.Add("cStat", response.StatusCode, Recordset.TP.Int)
                            RegistroBusca.Add("xMotivo", retorno_.StatusProcessamento, Recordset.TP.Text)
                            Call dbNFE.Execute("UPDATE ConsultaNFE " & RegistroBusca.Update(False) & " WHERE Controle = " & byTblConsulta("Controle"))


                            ImprimeNFEConsulta("NFSE, Status consulta de documentos do destinatário:  " & response.StatusCode & " - " & retorno_.StatusProcessamento, byTblConsulta("Controle"), True, True, 0, False)
                            processoOK = False
                            Finalizou = True
                            'grava em ConsultaNFE, StatusRetorno e motivoRetorno retornados

                        End If

                        ' When Erros is Nothing, the null-conditional Count yields Nothing, and
                        ' the If treats that as false. This check runs whatever
                        ' StatusProcessamento was.
                        If retorno_.Erros?.Count > 0 Then
                            Dim erros As String = ""
                            For Each il As Object In retorno_.Erros
                                erros &= il.Codigo & ": " & il.Descricao & vbNewLine
                            Next
                            ImprimeNFEConsulta("Erros no lote de retorno do XML consulta NFSe Sem Chave: " & erros, byTblConsulta("Controle"), True, True, 0, False)
                        End If

                    Catch ex As Exception
                        ' Any failure in parsing, decompressing or saving the batch lands here. If
                        ' it happens before ultNSU is written, the stored NSU is unchanged, so the
                        ' next run asks for the same range again.
                        ImprimeNFEConsulta("Erro descompactando XML retorno da Consulta NFSe Sem Chave. Erro: " & ex.Message, byTblConsulta("Controle"), True, True, 0, False)
                        processoOK = False
                        Finalizou = True
                    End Try

                Else
                    ' In batch mode a 404 is also treated as "no document" rather than an error.
                    If response.StatusCode = 404 Then
                        'Chave não encontrada na base de NFSe => N é erro
                        processoOK = False
                        Finalizou = False

                    Else
                        ImprimeNFEConsulta("ERRO Recebendo retorno da consulta NFSe Sem Chave: " & response.StatusCode & " - " & response.StatusDescription, byTblConsulta("Controle"), True, True, 0, False)

                        processoOK = False
                        Finalizou = True


                    End If
                End If

            End If

            ' Both closing messages pass 3 where the error paths pass 0.
            If processoOK Then
                ImprimeNFEConsulta("ConsultaNFSe: Documentos Localizados", byTblConsulta("Controle"), True, True, 3, False)
            ElseIf Not Finalizou Then
                ImprimeNFEConsulta("ConsultaNFSe: Nenhum Documento Localizado", byTblConsulta("Controle"), True, True, 3, False)
                ' In key mode, "not found" is recorded in DownloadNFE as Status 2 with a
                ' timestamped message. A new row is inserted when none exists for the key.
                If ChaveRetornada Then 'ou seja, consulta por chave, com o download nacional, nunca refere download de NFSe

                    RegistroBusca.Clear()
                    RegistroBusca.Add("MensagemDownload", FormatDateTime(Now) + vbNewLine + "NENHUM_DOCUMENTO_LOCALIZADO", Recordset.TP.Text)
                    RegistroBusca.Add("Status", 2, Recordset.TP.Int)
                    fCommander.AtribuirDataOperador(RegistroBusca)

                    Dim TblDownloadNFe As New Recordset


                    Call TblDownloadNFe.Open("SELECT Status FROM DownloadNFE WHERE Chave = '" & byTblConsulta("chNFe").ToString().Replace("'", "''") & "'", dbNFE, True, 0, 10, 0, "")
                    If TblDownloadNFe.EOF Then
                        'Insere Registro DownLoad
                        RegistroBusca.Add("Chave", byTblConsulta("chNFe"), Recordset.TP.Text)
                        RegistroBusca.Add("Filial", byTblConsulta("Filial"), Recordset.TP.Num)
                        RegistroBusca.Add("UF", byTblConsulta("UF"), Recordset.TP.Text)

                        Call dbNFE.Execute("INSERT INTO DownloadNFE " & RegistroBusca.Insert(False))
                    Else
                        ' A row already at Status 1 is left as it is. Any other status is
                        ' overwritten with the not-found result.
                        If TblDownloadNFe("Status") <> 1 Then
                            Call dbNFE.Execute("UPDATE DownloadNFE " & RegistroBusca.Update(False) & " WHERE Chave = '" & byTblConsulta("chNFe").ToString().Replace("'", "''") & "'")
                        End If

                    End If

                End If
            End If

        Catch ex As Exception
            ' Exceptions outside the inner batch handler, such as request or single-key processing
            ' failures, end here. In key mode, DownloadNFE rows still at Status 0 are marked
            ' Status 2 with the error text.
            ImprimeNFEConsulta("Erro ao tentar receber retorno da consulta do destinatário NFSe. Erro: " & ex.Message, byTblConsulta("Controle"), True, True, 0, False)
            If fCommander.ValNull(byTblConsulta("chNFe"), "") <> "" Then
                RegistroBusca.Clear()
                RegistroBusca.Add("Status", 2, Recordset.TP.Num)
                RegistroBusca.Add("MensagemDownload", "Erro ao tentar receber retorno da consulta do destinatário. Erro: " & ex.Message, Recordset.TP.Text)
                fCommander.AtribuirDataOperador(RegistroBusca)
                Call dbNFE.Execute("UPDATE DownloadNFE " & RegistroBusca.Update(False) & " WHERE Chave = '" & byTblConsulta("chNFe").ToString().Replace("'", "''") & "' AND Status = 0")
            End If

        End Try

    End Sub

End Class
