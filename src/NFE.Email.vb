' Builds and sends the e-mail for an issued fiscal document, and runs a test send for a branch's
' e-mail account. The reduced constructor sets only the connection, the commander and two database
' prefixes, and EnviarEmailOld needs these to be set before it is called. EnviarEmailOld reads the
' document row by access key and then the branch's e-mail account. It fills an HTML template,
' gathers attachment paths into one CRLF-separated string, and sends first to the customer and
' then to the carrier, prepending each successful send to MovimentoNFE.EmailHistorico.
' TesteEmailAutomatico parses a request string, sends a plain message through the same mail method
' and stores the outcome as a stored setting. Option Compare Text makes the = and <> string
' comparisons here case-insensitive, and Option Strict Off lets field values convert implicitly.
Option Compare Text
Option Strict Off
Option Explicit On

Imports CentralDranolix.Net
Imports System.IO

Partial Public Class NFE

    ''' <summary>
    ''' For the on-demand mail of another processor (NFSeNacional.EnviarEmail): the connection and
    ''' database names that EnviarEmailOld and Imprime use, without the status queue and the
    ''' processors that the full constructor starts.
    ''' </summary>
    Friend Sub New(ByVal byCommander As Commander, ByVal byDB As Connection, ByVal bySomenteEmail As Boolean)
        dbNFE = byDB
        fCommander = byCommander
        ' These prefixes are concatenated into EnviarEmailOld's SQL, so the movement tables
        ' resolve as GERAL.DBO.Movimento and the branch as CRP0001.DBO.Filial.
        fBaseCRP = "CRP0001.DBO"
        fBaseCupom = "GERAL.DBO"
    End Sub

    ''' <summary>
    ''' Emails an issued NF-e (model 55), NFS-e (model "NFS-e") or NFC-e (any other model) located
    ''' by access key to the customer and, optionally, to the carrier. It ends silently when the key
    ''' is not found or the branch has no e-mail account (ControleEmailConta = 0).
    ''' </summary>
    Public Sub EnviarEmailOld(ByVal byChave As String, ByVal byArquivo As String, ByVal byModelo As String, ByVal byQRCode As String)

        ' All mail settings start empty or False, so a later Exit Sub or skipped branch never
        ' leaves an unassigned value.
        Dim vgEmail_Servidor, vgEmail_Port, vgEmail_Usuario, vgEmail_Senha, vgEmail_Remetente, vgEmail_Origem, vgEmail_OrigemNome, vgEmail_EmailOrigem, vgEmail_Assunto, vgEmail_Mensagem As String
        Dim vgEmail_CC As String
        Dim vgEmail_SSL, vgEmail_TLS As Boolean

        Dim byTexto, byEmailNFe, byTransportadora As String
        Dim byAmbiente As Byte

        Dim RsMovimento As New Recordset
        Dim RsEmailConta As New Recordset
        Dim RsEmailMovimento As New Recordset
        Dim byControleEmailConta As Long
        vgEmail_Servidor = ""
        vgEmail_Port = ""
        vgEmail_Usuario = ""
        vgEmail_Senha = ""
        vgEmail_Remetente = ""
        vgEmail_Origem = ""
        vgEmail_OrigemNome = ""
        vgEmail_EmailOrigem = ""
        vgEmail_CC = ""
        vgEmail_SSL = False
        vgEmail_TLS = False

        byEmailNFe = ""
        byTransportadora = ""

        Dim MensagemErro As String = ""


        ' One query gathers the document, issuing branch, customer, optional carrier and optional
        ' bank slip. The carrier and slip chain are LEFT JOINs, so a document without them still
        ' returns a row with nulls in those columns. When a title has several parcels, several
        ' rows can match; only the current first row is read below.
        byTexto = "SELECT MovimentoNFE.Ambiente, MovimentoNFE.Controle, MovimentoNFE.EmailHistorico, MovimentoNFE.NotaNFE AS Nota, MovimentoNFE.SerieNFE AS Serie, MovimentoNFE.Chave, MovimentoNFE.Protocolo,"
        byTexto = byTexto + " Filial.Nome AS FilialNome, Filial.Documento AS FilialDocumento, Filial.ControleEmailConta,"
        byTexto = byTexto + " Forcli.Nome AS ForcliNome, Forcli.RazaoSocial AS ForcliRazaoSocial, Forcli.Documento AS ForcliDocumento, Forcli.EmailNFE,"
        byTexto = byTexto + " Transportadora.Email AS EmailTransportadora, MovtoBancoTitulos.Codigo AS CodigoBoleto"
        byTexto = byTexto + " FROM " & fBaseCupom & ".Movimento AS Movimento"
        byTexto = byTexto + " INNER JOIN " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE ON Movimento.Controle = MovimentoNFE.Controle"
        byTexto = byTexto + " INNER JOIN Forcli ON Forcli.Codigo = Movimento.Forcli"
        byTexto = byTexto + " INNER JOIN " & fBaseCRP & ".Filial AS Filial ON Filial.Codigo = Movimento.Filial"
        byTexto = byTexto + " LEFT JOIN Transportadora ON Movimento.Transportadora = Transportadora.Codigo"
        byTexto = byTexto + " LEFT JOIN CRP0001..Titulo AS Titulo ON Titulo.ControleNota = MovimentoNFE.Controle"
        byTexto = byTexto + " LEFT JOIN CRP0001..TituloParcelas AS TituloParcelas ON TituloParcelas.ControleTitulo = Titulo.Controle"
        byTexto = byTexto + " LEFT JOIN MovtoBancoTitulos ON MovtoBancoTitulos.ControleParcela = TituloParcelas.Controle"
        ' Single quotes in the key are doubled before it is placed in the literal, so a key a'b
        ' becomes 'a''b'.
        byTexto = byTexto + " WHERE MovimentoNFE.Chave = '" & Replace(byChave, "'", "''") & "'"
        RsMovimento.Open(byTexto, dbNFE, True)

        Dim rsProdutoArquivo = New Recordset()
        If RsMovimento.EOF = False Then
            byAmbiente = RsMovimento.Fields("Ambiente")
            byEmailNFe = RsMovimento.Fields("EmailNFe")

            If IsDBNull(RsMovimento.Fields("EmailTransportadora")) = False Then
                ' The carrier address is kept only when the stored setting
                ' chkTransportadorafrmListaEmail equals 1 and the address is non-empty; otherwise
                ' byTransportadora stays empty and the carrier send later is skipped.
                If fCommander.ValNull(fCommander.BuscaEntradaPadrao("chkTransportadorafrmListaEmail", dbNFE), "**") = 1 And RsMovimento.Fields("EmailTransportadora") <> "" Then
                    byTransportadora = RsMovimento.Fields("EmailTransportadora")
                End If
            End If

            byControleEmailConta = RsMovimento.Fields("ControleEmailConta")

            If byControleEmailConta <> 0 Then

                ' This check runs only when Ambiente is 1. With Ambiente 2, both recipients are
                ' later replaced by the account's own address, so an empty customer address does
                ' not stop the send.
                If byAmbiente = 1 And byEmailNFe = "" And byTransportadora = "" Then
                    Imprime("E-mail não encontrado para nota [" & RsMovimento.Fields("Nota") & "], chave [" & RsMovimento.Fields("Chave") & "]. Controle: " & byControleEmailConta, 0, 0, True, False, False, 0)
                    Exit Sub
                End If

                byTexto = "SELECT EmailConta.*, isnull(Operador.Nome,'(NF-e) Não Responder') AS NomeOperador"
                byTexto = byTexto + " FROM EmailConta"
                byTexto = byTexto + " left JOIN Operador ON Operador.Codigo = EmailConta.Operador"
                ' If more than one account row matches, ORDER BY Padrao DESC puts the row with the
                ' highest Padrao first, and only that row is read.
                byTexto = byTexto + " WHERE Controle = " & byControleEmailConta
                byTexto = byTexto + " ORDER BY Padrao DESC"
                RsEmailConta.Open(byTexto, dbNFE, True)               'Conta de e-mail usada para envio (Configuração)

                If RsEmailConta.EOF Then
                    Imprime("Conta de e-mail não encontrada para operador. Controle: " & byControleEmailConta, 0, 0, True, False, False, 0)
                    Exit Sub
                Else
                    ' When the stored setting EnviarEmail-MeEnviarCopia equals 1, the sending
                    ' account's own address is copied on every send below.
                    If fCommander.ValNull(fCommander.BuscaEntradaPadrao("EnviarEmail-MeEnviarCopia", dbNFE), "**") = 1 Then
                        vgEmail_CC = Trim(RsEmailConta.Fields("Email"))
                    End If
                    vgEmail_Servidor = RsEmailConta.Fields("Servidor")

                    ' SSL and TLS become True only when the column equals exactly 1; any other
                    ' value leaves them False.
                    If RsEmailConta.Fields("SSL") = 1 Then
                        vgEmail_SSL = True
                    End If
                    If RsEmailConta.Fields("TLS") = 1 Then
                        vgEmail_TLS = True
                    End If
                    vgEmail_Port = RsEmailConta.Fields("Porta")

                    vgEmail_Usuario = RsEmailConta.Fields("Usuario")
                    vgEmail_Senha = RsEmailConta.Fields("Senha")

                    ' Sender, origin and origin address all use the account's address, while the
                    ' display name is the issuing branch's name.
                    vgEmail_Remetente = RsEmailConta.Fields("Email")
                    vgEmail_Origem = RsEmailConta.Fields("Email")
                    vgEmail_OrigemNome = RsMovimento.Fields("FilialNome")
                    vgEmail_EmailOrigem = RsEmailConta.Fields("Email")

                    ' The number is formatted with digit grouping per the current culture, so
                    ' 1234567 becomes 1,234,567 under a comma-grouping culture.
                    vgEmail_Assunto = "Arquivo XML e PDF, referente a NF-e " & Format(RsMovimento.Fields("Nota"), "###,###,##0") & ", Série " & RsMovimento.Fields("serie")

                    'Código HTML usado para mensagem do corpo do e-mail
                    vgEmail_Mensagem = "<!DOCTYPE html PUBLIC '-//W3C//DTD XHTML 1.0 Transitional//EN' 'http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd'>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "<html xmlns='http://www.w3.org/1999/xhtml'>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "<head>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "<meta http-equiv='Content-Type' content='text/html; charset=utf-8' />"
                    vgEmail_Mensagem = vgEmail_Mensagem & "<title>Nfe</title>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "</head>"

                    vgEmail_Mensagem = vgEmail_Mensagem & "<body>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "<table width='98%' border='1' cellspacing='0' cellpadding='5' align='center' bordercolor='#000000' bordercolordark='#000000' bordercolorlight='#000000'>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "  <tr>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "<td><strong>"
                    ' The {DocumentosAEnviar} placeholder is filled later with either " e PDF" or
                    ' ", PDF e Boleto", depending on whether a slip PDF is attached.
                    vgEmail_Mensagem = vgEmail_Mensagem & "<p align='center' style=""font-size:120%"">Segue em anexo o arquivo XML{DocumentosAEnviar} referente a Nota Fiscal Eletrônica</p></strong></td>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "  </tr>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "  <tr>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <td height='220'><p><strong>Prezado Cliente,</strong></p>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "      <p><strong>Esta mensagem refere-se a Nota Fiscal Eletrônica.</strong></p>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <p style=""font-family:'Courier New', Courier, monospace;font-size:90%""><strong>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    Empresa emissora da NF-e.....: &nbsp;{emissorRazaoSocial}"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <br />"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    CNPJ/CPF da Empresa Emissora.: &nbsp;{emissorDocumento}"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <br />"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    </strong></p>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <p style=""font-family:'Courier New', Courier, monospace;font-size:90%""><strong>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    Empresa destacada na NF-e....: &nbsp;{destinatarioRazaoSocial}"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <br />"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    CNPJ/CPF da Empresa destacada: &nbsp;{destinatarioDocumento}"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <br />"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    Número da NF-e...............: &nbsp;{nfeNumero} &nbsp;&nbsp;Série: &nbsp; {nfeSerie}"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <br />"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    Chave de Identificação.......: &nbsp;{nfeChaveIdentificacao}"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <br />"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    Protocolo....................: &nbsp;{nfeProtocolo}"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    </strong></p>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    </td>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "  </tr>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "  <tr>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <td align='center'><strong>Consulte no <a href='http://www.nfe.fazenda.gov.br/portal/consultaRecaptcha.aspx?tipoConsulta=completa&tipoConteudo=XbSeqxE8pl8='>Portal Nacional da NF-e</a> ou pela página da SEFAZ autorizadora. </strong>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <br />"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    </td>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "  </tr>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "</table>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "<table width='98%' border='0' cellspacing='0' cellpadding='5' align='center' bordercolor='#000000' bordercolordark='#000000' bordercolorlight='#000000' style='font:'Courier New', Courier, monospace;font-size:80%'>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "  <tr>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    <td>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "   <p align='left'><i>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "      Sistema desenvolvido por Fornecedor Sistemas Ltda."
                    vgEmail_Mensagem = vgEmail_Mensagem & "        <br />"
                    vgEmail_Mensagem = vgEmail_Mensagem & "        Fone:(00)0000-0000 - <a href='www.fornecedor.example'> www.fornecedor.example</a>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "     </i></p>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "    </td>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "  </tr>"
                    vgEmail_Mensagem = vgEmail_Mensagem & " </table>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "</body>"
                    vgEmail_Mensagem = vgEmail_Mensagem & "</html>"
                    ''--------------------------------FIM MENSAGEM

                    If byModelo = "NFS-e" Then
                        ' NFSeNacional.EnviarEmail: the same message for a service invoice.
                        vgEmail_Assunto = Replace(vgEmail_Assunto, "NF-e", "NFS-e")
                        ' These replacements run before the placeholders are filled, so customer
                        ' and branch data are never rewritten. The "NF-e.." to "NFS-e." swap keeps
                        ' the dotted labels the same length in the Courier block: "NF-e.....:"
                        ' becomes "NFS-e....:". The portal link text ends "NF-e<", matches neither
                        ' pattern and stays unchanged.
                        vgEmail_Mensagem = Replace(Replace(Replace(vgEmail_Mensagem, "NF-e ", "NFS-e "), "NF-e..", "NFS-e."), "Nota Fiscal Eletrônica", "Nota Fiscal de Serviço Eletrônica")
                    ElseIf byModelo <> "55" Then
                        vgEmail_Assunto = Replace(vgEmail_Assunto, "NF-e", "NFC-e")
                        ' Any model other than 55 or NFS-e is treated as NFC-e, with the same
                        ' length-preserving label swaps as above.
                        vgEmail_Mensagem = Replace(Replace(Replace(vgEmail_Mensagem, "NF-e ", "NFC-e "), "NF-e..", "NFC-e."), "Nota Fiscal Eletrônica", "Nota Fiscal de Consumidor Eletrônica")
                    End If

                    vgEmail_Mensagem = Replace(vgEmail_Mensagem, "{emissorRazaoSocial}", RsMovimento.Fields("FilialNome"))
                    vgEmail_Mensagem = Replace(vgEmail_Mensagem, "{emissorDocumento}", RsMovimento.Fields("FilialDocumento"))
                    ' The legal name is preferred; if it is blank after trimming, the plain
                    ' customer name is used instead.
                    If Trim(RsMovimento.Fields("ForcliRazaoSocial")) <> "" Then
                        vgEmail_Mensagem = Replace(vgEmail_Mensagem, "{destinatarioRazaoSocial}", RsMovimento.Fields("ForcliRazaoSocial"))
                    Else
                        vgEmail_Mensagem = Replace(vgEmail_Mensagem, "{destinatarioRazaoSocial}", RsMovimento.Fields("ForcliNome"))
                    End If
                    vgEmail_Mensagem = Replace(vgEmail_Mensagem, "{destinatarioDocumento}", RsMovimento.Fields("ForcliDocumento"))


                    vgEmail_Mensagem = Replace(vgEmail_Mensagem, "{nfeNumero}", Format(RsMovimento.Fields("Nota"), "###,###,##0"))
                    vgEmail_Mensagem = Replace(vgEmail_Mensagem, "{nfeSerie}", RsMovimento.Fields("Serie"))
                    vgEmail_Mensagem = Replace(vgEmail_Mensagem, "{nfeChaveIdentificacao}", RsMovimento.Fields("Chave"))
                    ' Appending an empty string turns a null protocol into empty text rather than
                    ' failing the replacement.
                    vgEmail_Mensagem = Replace(vgEmail_Mensagem, "{nfeProtocolo}", RsMovimento.Fields("Protocolo") & "")


                    ' byArquivo is a path without extension. The XML and PDF beside it are always
                    ' listed, and each path is on its own line.
                    Dim anexos = byArquivo & ".xml"
                    anexos = anexos & vbCrLf & byArquivo & ".pdf"

                    ' The last 45 characters of byArquivo are dropped, so it must be at least that
                    ' long. This line is outside the Try blocks, so a shorter value raises an
                    ' exception to the caller.
                    Dim retStr As String = byArquivo.Substring(0, Len(byArquivo) - 45)
                    ' The slip PDF is attached only when a code exists and the file is found. Its
                    ' path takes the trimmed base, replaces the NF-e folder name with
                    ' Boleto\Boleto and adds a seven-digit code, so code 42 gives
                    ' ...Boleto\Boleto0000042.pdf.
                    If fCommander.ValNull(RsMovimento.Fields("CodigoBoleto"), 0) <> 0 And File.Exists(Replace(retStr, "NF-e", "Boleto\Boleto" & Format(Format(fCommander.ValNull(RsMovimento.Fields("CodigoBoleto"), 0), "0000000"), "0000000")) & ".pdf") Then
                        anexos = anexos & vbCrLf & Replace(retStr, "NF-e", "Boleto\Boleto" & Format(RsMovimento.Fields("CodigoBoleto"), "0000000")) & ".pdf"
                        vgEmail_Mensagem = vgEmail_Mensagem.Replace("{DocumentosAEnviar}", ", PDF e Boleto")
                        ' The subject text "Arquivo XML e PDF" becomes "Arquivo XML, PDF e
                        ' Boleto", matching the body text.
                        vgEmail_Assunto = vgEmail_Assunto.Replace(" e PDF", ", PDF e Boleto")
                    Else
                        vgEmail_Mensagem = vgEmail_Mensagem.Replace("{DocumentosAEnviar}", " e PDF")
                    End If

                    ' Every product file flagged NFe = 1 for this movement's items is appended as
                    ' a further attachment under fCommander.Caminho\ProdutoArquivo.
                    rsProdutoArquivo.Open("SELECT Arquivo FROM ProdutoArquivo WHERE NFe = 1 AND Produto IN (SELECT Produto FROM MovimentoItem WHERE ItemControle IN (" & RsMovimento.Fields("Controle") & "))", dbNFE, True)
                    While Not rsProdutoArquivo.EOF
                        anexos = anexos & vbCrLf & fCommander.Caminho & "\ProdutoArquivo\" & rsProdutoArquivo.Fields("Arquivo")
                        rsProdutoArquivo.MoveNext()
                    End While

                    ' With Ambiente 2, the customer copy goes to the sending account's own address
                    ' instead of the customer's address.
                    If byAmbiente = 2 Then byEmailNFe = vgEmail_EmailOrigem  'Não responda

                    If byEmailNFe <> "" Then

                        Try

                            ' The customer send differs from the carrier send only in its
                            ' recipient and in passing True instead of False for the flag after
                            ' the copy address. MensagemErro receives the failure text that is
                            ' logged below.
                            If DranolixMailFramework.EnviarEmailDranolixMailKit(vgEmail_Servidor, vgEmail_Port, vgEmail_Usuario, vgEmail_Senha, vgEmail_Remetente, vgEmail_Origem, vgEmail_OrigemNome, vgEmail_Assunto, vgEmail_Mensagem, byEmailNFe, "", vgEmail_CC, True, vgEmail_TLS, vgEmail_SSL, anexos, MensagemErro) Then
                                RsEmailMovimento.Add("", Nothing, Recordset.TP.Limpar)          'Limpar Conteúdo para atualizar somente campos modificados
                                ' The new entry goes first and older history follows after a CRLF.
                                ' The whole text is cut at 4000 characters, so the oldest entries
                                ' are lost first.
                                If Trim(RsMovimento.Fields("EmailHistorico")) = "" Then
                                    RsEmailMovimento.Add("EmailHistorico", Left("Data/Hora Envio: " & FormatDateTime(Now) & " Email: " & byEmailNFe, 4000), Recordset.TP.Texto)     'email historico
                                Else
                                    RsEmailMovimento.Add("EmailHistorico", Left("Data/Hora Envio: " & FormatDateTime(Now) & " Email: " & byEmailNFe & vbCrLf & RsMovimento.Fields("EmailHistorico"), 4000), Recordset.TP.Texto)     'email historico
                                End If
                                fCommander.AtribuirDataOperador(RsEmailMovimento)
                                ' The recordset's Update(False) supplies the part of the statement
                                ' between the table name and the WHERE clause. Only the fields
                                ' added since the clear, plus whatever AtribuirDataOperador adds,
                                ' are written to the row with this Controle.
                                dbNFE.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & RsEmailMovimento.Update(False) & " WHERE MovimentoNFE.Controle = " & RsMovimento.Fields("Controle"))
                            Else
                                Imprime("Não foi possível enviar e-mail para [" & byEmailNFe & "]." & vbCrLf & MensagemErro, RsMovimento.Fields("Controle"), 0, False, True, True, 0)           'Grava log
                            End If


                            ' Re-reading the movement makes the carrier branch below see the
                            ' history just written, so its entry is prepended to it rather than to
                            ' the stale value.
                            RsMovimento.Requery()

                        Catch ex As Exception
                            ' A failure in sending or updating is logged with the movement's
                            ' Controle, and execution continues to the carrier send.
                            Imprime("Não foi possível enviar e-mail para [" & byEmailNFe & "]. Erro: " & ex.Message, RsMovimento.Fields("Controle"), 0, False, True, True, 0)           'Grava log
                        End Try

                    End If


                    'ENVIO PARA TRANSPORTADORA

                    If byTransportadora <> "" Then

                        ' With Ambiente 2, the carrier copy is also redirected to the sending
                        ' account's own address.
                        If byAmbiente = 2 Then byTransportadora = vgEmail_EmailOrigem

                        'email transportadora
                        Try
                            ' Uses the same subject, body, copy address and attachments that were
                            ' built for the customer.
                            If DranolixMailFramework.EnviarEmailDranolixMailKit(vgEmail_Servidor, vgEmail_Port, vgEmail_Usuario, vgEmail_Senha, vgEmail_Remetente, vgEmail_Origem, vgEmail_OrigemNome, vgEmail_Assunto, vgEmail_Mensagem, byTransportadora, "", vgEmail_CC, False, vgEmail_TLS, vgEmail_SSL, anexos, MensagemErro) Then
                                RsEmailMovimento.Add("", Nothing, Recordset.TP.Limpar)          'Limpar Conteúdo para atualizar somente campos modificados

                                If Trim(RsMovimento.Fields("EmailHistorico")) = "" Then
                                    RsEmailMovimento.Add("EmailHistorico", Left("Data/Hora Envio: " & FormatDateTime(Now) & " Email: " & byTransportadora, 4000), Recordset.TP.Texto)
                                Else
                                    RsEmailMovimento.Add("EmailHistorico", Left("Data/Hora Envio: " & FormatDateTime(Now) & " Email: " & byTransportadora & vbCrLf & RsMovimento.Fields("EmailHistorico"), 4000), Recordset.TP.Texto)
                                End If

                                fCommander.AtribuirDataOperador(RsEmailMovimento)
                                dbNFE.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & RsEmailMovimento.Update(False) & " WHERE MovimentoNFE.Controle = " & RsMovimento.Fields("Controle"))
                            Else
                                Imprime("Não foi possível enviar e-mail para [" & byTransportadora & "]." & vbCrLf & MensagemErro, RsMovimento.Fields("Controle"), 0, False, True, True, 0)  'Grava log
                            End If


                        Catch ex As Exception
                            ' Exceptions from the carrier send or its history update are logged
                            ' the same way as the customer's, then the method ends.
                            Imprime("Não foi possível enviar e-mail para [" & byTransportadora & "]. Erro: " & ex.Message, RsMovimento.Fields("Controle"), 0, False, True, True, 0)
                        End Try
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Expects byDados in the form "Enviar: &lt;branch code&gt;-&lt;recipient&gt;" and runs one
    ''' test send with that branch's configured account.
    ''' </summary>
    Public Sub TesteEmailAutomatico(ByVal byDados As String)

        Dim byTexto As String
        Dim RsEmailConta As New Recordset
        Dim byRetornoEnvio As String = ""
        Dim byMensagemErro As String = ""
        Dim bSSL, bTLS As Boolean
        Dim myArray() As String

        Try
            ' Without the marker, the method returns here from inside the Try, so no result
            ' setting is written.
            If InStr(byDados, "Enviar: ", CompareMethod.Text) = 0 Then Exit Sub
            ' Splits on the first hyphen only. Element 0 is the branch code and element 1 is the
            ' recipient, which keeps any further hyphens.
            myArray = Split(Replace(byDados, "Enviar: ", "", , , CompareMethod.Text), "-", 2)

            byTexto = "SELECT EmailConta.*, Filial.Nome AS FilialNome, ISNULL(Operador.Nome,'(NF-e) Não Responder') AS NomeOperador"
            byTexto = byTexto & " FROM CRP0001..Filial Filial"
            byTexto = byTexto & " INNER JOIN EmailConta ON EmailConta.Controle = Filial.ControleEmailConta"
            byTexto = byTexto & " LEFT JOIN Operador ON Operador.CODIGO = EmailConta.Operador"
            ' CLng rejects a non-numeric branch code with an exception. That exception is caught
            ' below and recorded as the result, as is a missing hyphen, which leaves no element 1.
            byTexto = byTexto & " WHERE Filial.Codigo = " & CLng(Trim(myArray(0)))
            RsEmailConta.Open(byTexto, dbNFE, True)               'Conta de e-mail usada para envio (Configuração)

            If RsEmailConta.EOF = False Then
                ' Here SSL and TLS convert directly from the columns, unlike EnviarEmailOld, which
                ' sets them only when a column equals 1.
                bSSL = RsEmailConta.Fields("SSL")
                bTLS = RsEmailConta.Fields("TLS")

                ' No attachments are sent. The account's CC column goes in the position that
                ' EnviarEmailOld leaves empty. The Boolean result is stored as the text True or
                ' False because byRetornoEnvio is a String.
                byRetornoEnvio = DranolixMailFramework.EnviarEmailDranolixMailKit(RsEmailConta.Fields("Servidor"), RsEmailConta.Fields("Porta"), RsEmailConta.Fields("Usuario"), RsEmailConta.Fields("Senha"), RsEmailConta.Fields("Email"), RsEmailConta.Fields("Email"), RsEmailConta.Fields("FilialNome"), "Teste de envio do e-mail automático", "Teste de envio do e-mail automático.", Trim(myArray(1)), fCommander.ValNull(RsEmailConta.Fields("CC"), ""), "", True, bTLS, bSSL, "", byMensagemErro)
                ' The mail method's error text is appended, giving results such as "False -
                ' <message>", or "True - " when no message was set.
                byRetornoEnvio = byRetornoEnvio & " - " & byMensagemErro

            Else
                byRetornoEnvio = "Conta de e-mail não encontrada para Filial."
            End If

        Catch ex As Exception
            byRetornoEnvio = "Retorno envio: Problema na sub de envio." & vbCrLf & ex.Message

        End Try

        ' The outcome is written to the stored setting FilialTesteEnvioEmailAutomatico after
        ' success, a missing account or a caught exception alike. Only the early exit above skips
        ' it.
        fCommander.GravaEntradaPadrao("FilialTesteEnvioEmailAutomatico", "Retorno envio: " & byRetornoEnvio, dbNFE, 0)

    End Sub


End Class
