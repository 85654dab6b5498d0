' Asks the state tax service for the current status of one NF-e or NFC-e access key and brings the
' local tables in line with the answer. The method builds a consSitNFe request and resolves the
' service address with BuscarURL4. It then loads and checks the branch certificate with
' ObterCertificado, attaches it to the shared o_NFeRecepcao client and sends the query. The raw
' request and response are saved before cStat is read. The code then takes one of three paths:
' authorized or denied, cancelled, or anything else. Option Compare Text makes every string
' comparison below ignore case, so a UF of "mg" still takes the MG path.
Option Compare Text

Imports System.Xml
Imports RestSharp
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Partial Public Class NFE

    ''' <summary>
    ''' bytblFilial supplies the UF and certificate fields. bytblNFE supplies Versao, Ambiente,
    ''' Chave, ModeloNfe, tpEmis and Controle. byCancelamento only changes the arguments passed to
    ''' Imprime when the certificate step fails: True and 0 for cancellation, False and 5 otherwise.
    ''' </summary>
    Public Sub NFeConsulta4(bytblFilial As CentralDranolix.Net.Recordset, bytblNFE As CentralDranolix.Net.Recordset,
                            byCancelamento As Boolean)

        Dim xcert As New X509Certificate2
        Dim xmlcert As X509CertificateCollection
        Dim XMLResult As XmlElement
        Dim dtsXML As New DataSet
        Dim strTMPMensagemRetorno As String
        Dim XMLDocment As New XmlDocument
        Dim tblMovNFE As New CentralDranolix.Net.Recordset
        Dim tblMovNFEGravacao As New CentralDranolix.Net.Recordset

        ' This request keeps its XML declaration for the non-MG path, where the document itself is
        ' sent. It is also the text stored in the consSitNFe column unless the MG path reloads it.
        XMLDocment.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?><consSitNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & bytblNFE.Fields("Versao") & """><tpAmb>" & bytblNFE.Fields("Ambiente") & "</tpAmb><xServ>CONSULTAR</xServ><chNFe>" & bytblNFE.Fields("Chave") & "</chNFe></consSitNFe>")

        Try
            ' Any exception here logs the UF and leaves the method before a certificate is read or
            ' a request is sent.
            BuscarURL4(bytblFilial.Fields("UF"), "NfeConsultaProtocolo", bytblNFE.Fields("Versao"), bytblNFE.Fields("ModeloNfe"), bytblNFE.Fields("Ambiente"), False, bytblNFE.Fields("tpEmis"))
        Catch ex As Exception
            strTMPMensagemRetorno = "Erro carregando URL UF: " & bytblFilial.Fields("UF") & " - " & ex.Message
            Imprime(strTMPMensagemRetorno, bytblNFE.Fields("Controle"), 0, True, True, False, 5)
            Exit Sub
        End Try

        Try
            xcert = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))
            ' Validity is checked only against NotAfter and the local clock. An expired
            ' certificate logs its end date and exits without contacting the service.
            If xcert.NotAfter < Now Then
                If byCancelamento Then
                    strTMPMensagemRetorno = "CERTIFICADO VENCEU EM [" & xcert.NotAfter.ToString & "]."
                    Imprime(strTMPMensagemRetorno, bytblNFE.Fields("controle"), 0, True, True, True, 0)
                Else
                    strTMPMensagemRetorno = "CERTIFICADO VENCEU EM [" & xcert.NotAfter.ToString & "]."
                    Imprime(strTMPMensagemRetorno, bytblNFE.Fields("Controle"), 0, True, True, False, 5)
                End If
                Exit Sub
            End If
        Catch ex As Exception
            ' The message is the same in both branches. Only the Imprime flags differ, as with the
            ' expiry case above.
            If byCancelamento Then
                strTMPMensagemRetorno = "Erro ao ler Certificado. Verificando Situação da NFE chave: [" & bytblNFE.Fields("Chave") & "]"
                Imprime(strTMPMensagemRetorno, bytblNFE.Fields("Controle"), 0, True, True, True, 0)
            Else
                strTMPMensagemRetorno = "Erro ao ler Certificado. Verificando Situação da NFE chave: [" & bytblNFE.Fields("Chave") & "]"
                Imprime(strTMPMensagemRetorno, bytblNFE.Fields("Controle"), 0, True, True, False, 5)
            End If

            Exit Sub
        End Try

        ' The certificate must be on the client before either nfeConsultaNF call below, because
        ' both paths send through o_NFeRecepcao.
        o_NFeRecepcao.ClientCertificates.Add(xcert)

        Try
            ' Only MG with a tpEmis other than 6 uses the generated message wrappers. Every other
            ' UF, and MG when tpEmis is 6, passes the XmlDocument directly.
            If bytblFilial.Fields("UF") = "MG" And bytblNFE.Fields("tpEmis") <> 6 Then
                'Define Tipo
                Dim oNFConsulta As Object

                ' ModeloNFe 55 selects the NF-e wrapper. Any other model selects the NFC-e
                ' wrapper.
                If bytblNFE.Fields("ModeloNFe") = 55 Then
                    oNFConsulta = New MGNFeConsultaProtocolo4.nfeDadosMsg
                Else
                    oNFConsulta = New MGNFCeConsultaProtocolo4.nfeDadosMsg
                End If

                ' Reloaded without the XML declaration because the document is placed as the
                ' single node of the wrapper's Any array. The reply's first Any element becomes
                ' the result.
                XMLDocment.LoadXml("<consSitNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & bytblNFE.Fields("Versao") & """><tpAmb>" & bytblNFE.Fields("Ambiente") & "</tpAmb><xServ>CONSULTAR</xServ><chNFe>" & bytblNFE.Fields("Chave") & "</chNFe></consSitNFe>")

                ' oNFConsulta is declared As Object, so Any and nfeConsultaNF are resolved by late
                ' binding at run time.
                oNFConsulta.Any = New XmlNode() {XMLDocment}
                'envia XML de consulta
                XMLResult = o_NFeRecepcao.nfeConsultaNF(oNFConsulta).Any(0)

            Else

                'envia XML de consulta
                XMLResult = o_NFeRecepcao.nfeConsultaNF(XMLDocment)

            End If

            ' Request and response are written to every nfe row joined to MovimentoNFE by this
            ' key. This happens before the response is interpreted, so the raw exchange is kept
            ' even if parsing below throws.
            tblMovNFEGravacao.Clear()
            tblMovNFEGravacao.Add("retConsSitNFe", XMLResult.OuterXml, CentralDranolix.Net.Recordset.TP.Text)
            tblMovNFEGravacao.Add("consSitNFe", XMLDocment.OuterXml, CentralDranolix.Net.Recordset.TP.Text)

            fCommander.AtribuirDataOperador(tblMovNFEGravacao)
            dbNFE.Execute("update nfe " & tblMovNFEGravacao.Update & " from " & fBaseNFE & ".nfe as nfe inner join " & fBaseCupom & ".MovimentoNFE as MovimentoNFE  on nfe.controle = movimentonfe.controle where movimentonfe.CHAVE = '" & Replace(Convert.ToString(bytblNFE.Fields("Chave")), "'", "''") & "'")

            ' ReadXml infers one DataTable per repeating or nested element, which is why
            ' retConsSitNFe and infProt are later read by name. Every Rows(0) access assumes that
            ' element was present; if it is absent, the outer Catch is reached.
            dtsXML.ReadXml(XmlReader.Create(New IO.StringReader(XMLResult.OuterXml)))

            ' Example: cStat 100 goes to the first Case, 151 to the second, and 217 or 526 to Case
            ' Else.
            Select Case CLng(dtsXML.Tables("retConsSitNFe").Rows(0)("cStat"))
                Case 100, 110, 150, 301, 302, 303 'Autorizado o uso / Uso Denegado
                    Dim blnSolicitarProtocoloCancelamento As Boolean = False

                    ' The row is found by the key echoed in the response, not by the input
                    ' Controle. If no row exists, the method exits and skips the repository write
                    ' and messages.
                    tblMovNFE.Open("select controle,Mensagemerro, NotaNFE, SerieNFE from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where chave = '" & Replace(Convert.ToString(dtsXML.Tables("retConsSitNFe").Rows(0)("chNFe")), "'", "''") & "'", dbNFE)

                    If tblMovNFE.EOF Then Exit Sub

                    tblMovNFEGravacao.Add("", Nothing)

                    ' The new "cStat - xMotivo" line is prepended above the existing Mensagemerro,
                    ' separated by a blank line, so earlier messages are kept beneath it.
                    tblMovNFEGravacao.Add("Mensagemerro", dtsXML.Tables("retConsSitNFe").Rows(0)("cStat") & " - " & dtsXML.Tables("retConsSitNFe").Rows(0)("xMotivo") & vbNewLine & vbNewLine & tblMovNFE.Fields("mensagemerro"), CentralDranolix.Net.Recordset.TP.Text)

                    ' 100 and 150 set STATUS 3 and enable the follow-up routines. 110, 301, 302
                    ' and 303 set STATUS 6 and skip them.
                    If CLng(dtsXML.Tables("retConsSitNFe").Rows(0)("cStat")) = 100 Or CLng(dtsXML.Tables("retConsSitNFe").Rows(0)("cStat")) = 150 Then
                        tblMovNFEGravacao.Add("STATUS", 3)
                        blnSolicitarProtocoloCancelamento = True
                    Else
                        tblMovNFEGravacao.Add("STATUS", 6)
                    End If


                    ' Protocol and receipt time come from infProt. A response in this group
                    ' without infProt throws here, before MovimentoNFE is updated.
                    tblMovNFEGravacao.Add("Protocolo", dtsXML.Tables("infProt").Rows(0)("nProt"))
                    tblMovNFEGravacao.Add("DataProtocolo", CDate(dtsXML.Tables("infProt").Rows(0)("dhRecbto")), CentralDranolix.Net.Recordset.TP.DateTime)

                    fCommander.AtribuirDataOperador(tblMovNFEGravacao)

                    ' This update is keyed by the chNFe inside infProt, while the lookup above
                    ' used the chNFe from retConsSitNFe.
                    dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE  " & tblMovNFEGravacao.Update & " where CHAVE = '" & Replace(Convert.ToString(dtsXML.Tables("infProt").Rows(0)("chNFe")), "'", "''") & "'")

                    If blnSolicitarProtocoloCancelamento Then

                        ' These three calls use the Controle of the row found by key, and run only
                        ' for cStat 100 or 150.
                        SetaStatusPedidoAnteriorAoErro(tblMovNFE.Fields("controle"))

                        'É executado a rotina para atribuir a chave de nota entrada, se houver. Visando atribuir o NFESaida caso tenha uma entrada vinculada com a de saída
                        AtribuirChaveNotaEntrada(tblMovNFE.Fields("Controle"), tblMovNFE.Fields("NotaNFE"), tblMovNFE.Fields("SerieNFE"), dtsXML.Tables("infProt").Rows(0)("chNFe"))

                        GravarGNRE(tblMovNFE.Fields("Controle"))

                    End If

                    ' Runs for every code in this group, including the denied ones.
                    GravaNFERepositorioChave(dtsXML.Tables("infProt").Rows(0)("chNFe"), bytblFilial)

                    strTMPMensagemRetorno = " Nota ref. Chave : [" & dtsXML.Tables("infProt").Rows(0)("chNFe") & "] OK. " & dtsXML.Tables("retConsSitNFe").Rows(0)("cStat") & " - " & dtsXML.Tables("retConsSitNFe").Rows(0)("xMotivo")
                    Imprime(strTMPMensagemRetorno, 0, 0, False, False, False, 0)

                    ' For any model other than 55, the Movimento row with the same Controle also
                    ' gets ECFStatus 12. Clear empties the column list first so the MovimentoNFE
                    ' columns are not repeated.
                    If bytblNFE.Fields("ModeloNFe") <> 55 Then
                        tblMovNFEGravacao.Clear()
                        tblMovNFEGravacao.Add("ECFStatus", 12)

                        fCommander.AtribuirDataOperador(tblMovNFEGravacao)
                        dbNFE.Execute("update " & fBaseCupom & ".Movimento " & tblMovNFEGravacao.Update & " where Controle = " & tblMovNFE.Fields("Controle"))
                    End If

                ' The search covers the whole response, so every procEventoNFe element is
                ' examined, wherever it sits.
                Case 101, 151 'Pega respondido por Webservice da receita quando foi efetuado o cancelamento, precisa comparar aqui se foi realmente cancelado por evento emitido.
                    Dim bytblEvento As New DataSet
                    Dim bytblEventoRetorno As New DataSet
                    Dim ndocsProcEvento As XmlNodeList
                    Dim ndocsEvento As XmlNodeList
                    Dim ndocsEventoRetorno As XmlNodeList
                    'Verificar a existência do elemento no XML
                    ndocsProcEvento = XMLResult.GetElementsByTagName("procEventoNFe")

                    Dim XMLElementEvento As XmlElement

                    If ndocsProcEvento.Count > 0 Then
                        'Efetuado o loop para pegar todos os eventos dentro do procEventoNFe

                        For i As Integer = 0 To ndocsProcEvento.Count - 1
                            ' Only the first evento and the first retEvento inside each
                            ' procEventoNFe are read. Reset drops the previous iteration's tables
                            ' so the lookups below see only the current event.
                            XMLElementEvento = ndocsProcEvento.Item(i)

                            ndocsEvento = XMLElementEvento.GetElementsByTagName("evento")
                            ndocsEventoRetorno = XMLElementEvento.GetElementsByTagName("retEvento")

                            bytblEvento.Reset()
                            bytblEvento.ReadXml(New IO.StringReader(ndocsEvento.Item(0).OuterXml))

                            bytblEventoRetorno.Reset()
                            bytblEventoRetorno.ReadXml(New IO.StringReader(ndocsEventoRetorno.Item(0).OuterXml))

                            ' Both evento and retEvento contain infEvento, which is why the two
                            ' parts need separate DataSets. Only event type 110111 with a return
                            ' cStat of 135 or 155 is applied; other event types are passed over.
                            If bytblEvento.Tables("infEvento").Rows(0)("tpEvento") = "110111" And (bytblEventoRetorno.Tables("infEvento").Rows(0)("cStat") = 135 Or bytblEventoRetorno.Tables("infEvento").Rows(0)("cStat") = 155) Then
                                ' The lookup uses the response key, but the updates below filter
                                ' on the input Controle. The lookup only decides whether any
                                ' update happens.
                                tblMovNFE.Open("select controle,Mensagemerro from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where chave = '" & Replace(Convert.ToString(dtsXML.Tables("retConsSitNFe").Rows(0)("chNFe")), "'", "''") & "'", dbNFE)
                                If Not tblMovNFE.EOF Then

                                    tblMovNFEGravacao.Add("", Nothing)
                                    tblMovNFEGravacao.Add("Mensagemerro", bytblEventoRetorno.Tables("infEvento").Rows(0)("cStat") & " - " & bytblEventoRetorno.Tables("infEvento").Rows(0)("xMotivo") & vbNewLine & vbNewLine & tblMovNFE.Fields("mensagemerro"), CentralDranolix.Net.Recordset.TP.Text)
                                    tblMovNFEGravacao.Add("STATUS", 4)      'NFE CANCELADA FILTRO DE ANÁLISCE RETORNAR CANCELADA
                                    tblMovNFEGravacao.Add("STATUScancelar", 3) 'CANCELAMENTO HOMOLOGADO
                                    tblMovNFEGravacao.Add("ProtocoloCancelar", bytblEventoRetorno.Tables("infEvento").Rows(0)("nProt"))
                                    tblMovNFEGravacao.Add("datareciboCancelar", bytblEventoRetorno.Tables("infEvento").Rows(0)("dhRegEvento"), CentralDranolix.Net.Recordset.TP.DateTime)

                                    fCommander.AtribuirDataOperador(tblMovNFEGravacao)

                                    ' If several matching events exist, each one repeats these
                                    ' writes, so the values from the last match remain.
                                    dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblMovNFEGravacao.Update & " where controle = " & bytblNFE.Fields("Controle"))

                                    tblMovNFEGravacao.Add("", Nothing)

                                    ' The complete procEventoNFe element, covering both the
                                    ' request and its return, is what gets stored for
                                    ' distribution.
                                    tblMovNFEGravacao.Add("XMLDistribuicaoCancelamento", XMLElementEvento.OuterXml, CentralDranolix.Net.Recordset.TP.Text)

                                    fCommander.AtribuirDataOperador(tblMovNFEGravacao)
                                    'Implementado a gravação em outra base tbém para permitir fazer buscas no relatório de vendas
                                    'para NFEs canceladas. Para fazer buscas no repositório fica muito lento.
                                    dbNFE.Execute("update " & fBaseNFE & ".nfe " & tblMovNFEGravacao.Update & " where controle =" & bytblNFE.Fields("Controle"))

                                    'Atribui o atingimento da controle ao repositório
                                    GravaNFERepositorioControle(bytblNFE.Fields("Controle"), bytblFilial, bytblNFE)

                                    'Enviado mensagem para tela.
                                    strTMPMensagemRetorno = " Nota ref. Chave : [" & bytblEvento.Tables("infEvento").Rows(0)("chNFe") & "] OK. " & bytblEventoRetorno.Tables("infEvento").Rows(0)("cStat") & " - " & bytblEventoRetorno.Tables("infEvento").Rows(0)("xMotivo")
                                    ' Logged with Controle 0 and True in the sixth position,
                                    ' unlike the Case Else message, which passes the input
                                    ' Controle.
                                    Imprime(strTMPMensagemRetorno, 0, 0, False, False, True, 0)

                                End If
                            End If
                        Next
                    End If

                    'Se não cair acima pode ser de outra forma, vamos tentar ver o código antigo quando tinha um único evento de cancelamento.
                    Dim bytblEventoCancelamento As New DataSet
                    'Verificar a existência do elemento no XML
                    Dim nEventoCancelamento As XmlNodeList = XMLResult.GetElementsByTagName("retCancNFe")

                    ' The older retCancNFe form is checked after the event loop regardless of its
                    ' outcome, so a response carrying both forms is written twice.
                    If nEventoCancelamento.Count > 0 Then
                        bytblEventoCancelamento.Reset()
                        bytblEventoCancelamento.ReadXml(New IO.StringReader(nEventoCancelamento.Item(0).OuterXml))

                        tblMovNFE.Open("select controle,Mensagemerro from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where chave = '" & Replace(Convert.ToString(bytblEventoCancelamento.Tables("infCanc").Rows(0)("chNFe")), "'", "''") & "'", dbNFE)
                        ' Leaving here also ends the method for the cancelled path, with nothing
                        ' further logged.
                        If tblMovNFE.EOF Then Exit Sub

                        tblMovNFEGravacao.Add("", Nothing)
                        tblMovNFEGravacao.Add("Mensagemerro", bytblEventoCancelamento.Tables("infCanc").Rows(0)("cStat") & " - " & bytblEventoCancelamento.Tables("infCanc").Rows(0)("xMotivo") & vbNewLine & vbNewLine & tblMovNFE.Fields("mensagemerro"), CentralDranolix.Net.Recordset.TP.Text)

                        tblMovNFEGravacao.Add("STATUS", 4)      'NFE CANCELADA FILTRO DE ANÁLISCE RETORNAR CANCELADA
                        tblMovNFEGravacao.Add("STATUScancelar", 3) 'CANCELAMENTO HOMOLOGADO
                        tblMovNFEGravacao.Add("ProtocoloCancelar", bytblEventoCancelamento.Tables("infCanc").Rows(0)("nProt"))
                        tblMovNFEGravacao.Add("datareciboCancelar", bytblEventoCancelamento.Tables("infCanc").Rows(0)("dhRecbto"), CentralDranolix.Net.Recordset.TP.Text)

                        fCommander.AtribuirDataOperador(tblMovNFEGravacao)
                        dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE  " & tblMovNFEGravacao.Update & " where controle = " & bytblNFE.Fields("Controle"))

                        'Atribui o atingimento da controle ao repositório
                        GravaNFERepositorioControle(bytblNFE.Fields("Controle"), bytblFilial, bytblNFE)

                        'Enviado mensagem para tela.
                        strTMPMensagemRetorno = " Nota ref. Chave : [" & bytblEventoCancelamento.Tables("infCanc").Rows(0)("chNFe") & "] OK. " & bytblEventoCancelamento.Tables("infCanc").Rows(0)("cStat") & " - " & bytblEventoCancelamento.Tables("infCanc").Rows(0)("xMotivo")
                        Imprime(strTMPMensagemRetorno, 0, 0, False, False, True, 0)
                    End If


                ' Every other code only logs the situation and maintains the attempt counter,
                ' except the special handling for 217 and 526.
                Case Else

                    strTMPMensagemRetorno = "SITUAÇÃO ATUAL. Chave : [" & dtsXML.Tables("retConsSitNFe").Rows(0)("chNFe") & "]. " & dtsXML.Tables("retConsSitNFe").Rows(0)("cStat") & " - " & dtsXML.Tables("retConsSitNFe").Rows(0)("xMotivo")
                    Imprime(strTMPMensagemRetorno, bytblNFE.Fields("Controle"), 0, False, True, False, 0)


                    ' Unlike the other branches, this lookup is by the input Controle rather than
                    ' by the key.
                    tblMovNFE.Open("select Controle, tentativa from " & fBaseCupom & ".movimentonfe AS movimentonfe where controle = " & bytblNFE.Fields("Controle"), dbNFE)


                    If Not tblMovNFE.EOF Then


                        ' For 217, Status and tentativa go back to 0, but not on rows already at
                        ' Status 3 or 4. The shared decrement below still runs, so tentativa ends
                        ' at -1.
                        If dtsXML.Tables("retConsSitNFe").Rows(0)("cStat") = 217 Then
                            tblMovNFEGravacao.Add("", Nothing)
                            tblMovNFEGravacao.Add("Status", 0)
                            tblMovNFEGravacao.Add("tentativa", 0)

                            fCommander.AtribuirDataOperador(tblMovNFEGravacao)

                            dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE  " & tblMovNFEGravacao.Update & " where Controle = " & bytblNFE.Fields("Controle") & " and Status <> 3 and Status <> 4 ")

                        ElseIf dtsXML.Tables("retConsSitNFe").Rows(0)("cStat") = 526 Then
                            Dim blnSetaStatusPedidoErro As Boolean = False
                            Dim blnSetStatusPedidoCancelamento As Boolean = False

                            ' The row is reopened with cancellation fields. The LEFT JOIN makes
                            ' ControleOrigem non-null only when a PDF row references this
                            ' Controle.
                            tblMovNFE.Open("select Status, StatusCancelar, Protocolo, PDF.ControleOrigem from " & fBaseCupom & ".movimentonfe AS movimentonfe LEFT JOIN DOCE..PDF AS PDF ON PDF.ControleOrigem = MovimentoNFE.Controle where movimentonfe.Controle = " & bytblNFE.Fields("Controle"), dbNFE)

                            tblMovNFEGravacao.Add("", Nothing)

                            ' Example: StatusCancelar 0, a Protocolo and a PDF row give Status 4
                            ' plus SetaStatusPedidoAnteriorAoErro. StatusCancelar 0 with a null
                            ' Protocolo gives Status 2 plus SetaStatusPedidoErro. StatusCancelar 0
                            ' with a Protocolo but no PDF row matches none of the tests and falls
                            ' to the final Else, which also gives Status 2.
                            If tblMovNFE.Fields("StatusCancelar") = 0 And ValNull(tblMovNFE.Fields("Protocolo"), 0) <> 0 And ValNull(tblMovNFE.Fields("ControleOrigem"), 0) <> 0 Then
                                tblMovNFEGravacao.Add("Status", 4, CentralDranolix.Net.Recordset.TP.Long)
                                blnSetStatusPedidoCancelamento = True

                            ElseIf tblMovNFE.Fields("StatusCancelar") = 0 And ValNull(tblMovNFE.Fields("Protocolo"), 0) = 0 Then
                                tblMovNFEGravacao.Add("Status", 2, CentralDranolix.Net.Recordset.TP.Long)
                                blnSetaStatusPedidoErro = True

                            ElseIf tblMovNFE.Fields("StatusCancelar") = 2 And ValNull(tblMovNFE.Fields("Protocolo"), 0) <> 0 And ValNull(tblMovNFE.Fields("ControleOrigem"), 0) <> 0 Then 'Pedido de Cancelamento enviado, mas NFE não está cancelada - pode ter ocorrido a aceitação da rejeição do cancelamento pela SEFAZ
                                tblMovNFEGravacao.Add("Status", 4, CentralDranolix.Net.Recordset.TP.Long)
                                blnSetStatusPedidoCancelamento = True

                            ElseIf tblMovNFE.Fields("StatusCancelar") = 3 Then
                                tblMovNFEGravacao.Add("Status", 4, CentralDranolix.Net.Recordset.TP.Long)

                            ElseIf tblMovNFE.Fields("StatusCancelar") = 4 Then
                                tblMovNFEGravacao.Add("Status", 4, CentralDranolix.Net.Recordset.TP.Long)
                            ElseIf tblMovNFE.Fields("StatusCancelar") = 7 Then
                                tblMovNFEGravacao.Add("Status", 7, CentralDranolix.Net.Recordset.TP.Long)
                            Else
                                tblMovNFEGravacao.Add("Status", 2, CentralDranolix.Net.Recordset.TP.Long)
                                blnSetaStatusPedidoErro = True
                            End If

                            fCommander.AtribuirDataOperador(tblMovNFEGravacao)

                            ' This update names MovimentoNFe without the fBaseCupom prefix and has
                            ' no Status guard, unlike the 217 and -30 branches.
                            dbNFE.Execute("UPDATE MovimentoNFe " & tblMovNFEGravacao.Update & " WHERE Controle = " & bytblNFE.Fields("Controle"))

                            If blnSetaStatusPedidoErro Then SetaStatusPedidoErro(bytblNFE.Fields("Controle"))
                            If blnSetStatusPedidoCancelamento Then SetaStatusPedidoAnteriorAoErro(bytblNFE.Fields("Controle"))

                        ElseIf tblMovNFE.Fields("tentativa") <= -30 Then
                            tblMovNFEGravacao.Add("", Nothing)
                            tblMovNFEGravacao.Add("Status", 2)
                            tblMovNFEGravacao.Add("tentativa", 0)

                            fCommander.AtribuirDataOperador(tblMovNFEGravacao)

                            dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE  " & tblMovNFEGravacao.Update & " where Controle = " & bytblNFE.Fields("Controle") & "  and Status <> 3 and Status <> 4 ")

                            SetaStatusPedidoErro(bytblNFE.Fields("Controle"))
                        End If

                        tblMovNFEGravacao.Add("", Nothing)
                        ' The value is the expression text tentativa - 1 rather than a number, so
                        ' each pass lowers the stored counter relative to its current value.
                        tblMovNFEGravacao.Add("Tentativa", " tentativa - 1", CentralDranolix.Net.Recordset.TP.Long)
                        fCommander.AtribuirDataOperador(tblMovNFEGravacao)

                        ' Runs after every Case Else path whose row exists, including after the
                        ' 217, 526 and -30 resets.
                        dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblMovNFEGravacao.Update & " where Controle = " & bytblNFE.Fields("Controle"))


                    Else

                        ' Without a row there is no counter to change, so the attempt is only
                        ' logged.
                        strTMPMensagemRetorno = "Movimento NFE não encontrado. Controle: " & bytblNFE.Fields("Controle")
                        Imprime(strTMPMensagemRetorno, bytblNFE.Fields("Controle"), 0, True, True, False, 0)

                    End If

            End Select

        Catch ex As Exception

            ' Catches network, parsing, missing-table and database errors raised after the
            ' certificate was attached. Any updates already executed stay in place.
            strTMPMensagemRetorno = "Erro ao tentar receber retorno da consulta da NFE chave: [" & bytblNFE.Fields("Chave") & "]. Erro: " & ex.Message
            Imprime(strTMPMensagemRetorno, bytblNFE.Fields("Controle"), 0, False, True, False, 0)

        End Try

    End Sub

End Class
