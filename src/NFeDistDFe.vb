Option Compare Text

Imports CentralDranolix.Net
Imports System.Xml
Imports System.IO
Imports System.Threading
Imports RestSharp
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports MessagingToolkit.Barcode
Imports System.Drawing.Imaging
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports ZXing
Imports ICheckBox = iTextSharp.text.pdf.PRAcroForm.FieldInformation
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Net.Security
Imports PdfiumViewer
Imports MailKit
Imports MailKit.Search
Imports MailKit.Net.Pop3
Imports MailKit.Net.Imap
Imports MailKit.Security
Imports MimeKit
Imports System.Xml.Serialization

Partial Public Class NFeDistDFe
	Private fCommander As Commander
	Private dbNFE As Connection

	Private o_NFeRecepcao As Object
	Private o_NFeCabecMsg As Object
	''' <summary>
	''' Guard flag for the whole run: IniciaProcesso sets it to True before the chain of
	''' consultations and back to False at the end, and Processa also clears it when an exception
	''' escapes, so a failed run does not block every later call.
	''' </summary>
	Private fRodando As Boolean = False
	Private fDataUlimaConsultaNFe As String
	Private fDataUlimaConsultaNFSe As String
	Private fManifestoAutomatico As Integer
	Private fBaixarNotaAutomaticamente As Integer
	Private fFilialConsultaAutomatica As String
	Private fTabelaGTINExiste As Boolean
	Private fNaoConsultarNFeAutomaticamente As Integer
	Private fNFSeNac As NFSeNacional
	Private fRepositorio As String
	''' <summary>
	''' Starts at Date.MinValue so the first LerDocumentosEmail call runs at once; after that it is
	''' moved five minutes ahead each time the method passes its time check, whether or not any
	''' branch is configured.
	''' </summary>
	Private fProximaLeituraDocumentosEmail As Date = Date.MinValue
	''' <summary>
	''' True only while LerDocumentosEmail is walking the branches; its Finally block sets it back
	''' to False even when the read ends early or fails.
	''' </summary>
	Private fLendoDocumentosEmail As Boolean = False
	''' <summary>
	''' These counters are reset to zero at the start of each e-mail read and printed in the closing
	''' log entry of that read.
	''' </summary>
	Private fXmlsEncontradosLeituraEmail As Integer = 0
	Private fXmlsGravadosLeituraEmail As Integer = 0

	''' <summary>
	''' The automatic-consultation settings are read once here, so a change to those stored values
	''' only takes effect for a new instance.
	''' </summary>
	Public Sub New(byCommander As Commander, byDB As Connection)

		dbNFE = byDB
		fCommander = byCommander
		fNFSeNac = New NFSeNacional(byDB, byCommander)

		fManifestoAutomatico = fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFEManifestoManifestarNotasAutomaticamente", dbNFE), "**")
		fBaixarNotaAutomaticamente = fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFEManifestoBaixarNotasAutomaticamente", dbNFE), "**")
		fFilialConsultaAutomatica = Trim(fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFEManifestoFilialConsultaAutomatica", dbNFE), ""))
		fNaoConsultarNFeAutomaticamente = fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFEManifestoNaoConsultarNFeAutomaticamente", dbNFE), 0)

		' Built with a trailing separator so a file name can be appended directly.
		fRepositorio = fCommander.Caminho & "\Repositorio\"

		Dim myRecordset As New Recordset
		' Looks up an object named ConsultaGTIN in the GERAL database; the result decides whether
		' IniciaProcesso runs ConsultarGTIN.
		myRecordset.Open("Select 1 from GERAL.dbo.sysobjects where name = 'ConsultaGTIN'", dbNFE)
		fTabelaGTINExiste = Not myRecordset.EOF

	End Sub

	''' <summary>
	''' Entry point that wraps IniciaProcesso: any exception is reported through ImprimeNFEConsulta,
	''' and fRodando is reset here because the reset at the end of IniciaProcesso is skipped when a
	''' step throws.
	''' </summary>
	Public Sub Processa()

		Try
			IniciaProcesso()
		Catch e As Exception
			ImprimeNFEConsulta("Processando NF-e distribuição DANFE: " + e.Message, 0, False, True, 0, False)
			fRodando = False
		End Try

	End Sub

       ''' <summary>
       ''' Runs every consultation step in a fixed order and returns without doing anything when
       ''' fRodando is already True.
       ''' </summary>
       Public Sub IniciaProcesso()

           ' Se async, a segunda chamada acha um lugar de entrar.
           Dim TimeOut As Integer
           Dim myRetorno As String

           Dim rsData As New Recordset
           Dim rsDataNFSe As New Recordset

           If fRodando = False Then

               fRodando = True

               ' The e-mail read goes first but has its own five-minute throttle, so on most calls
               ' it returns immediately and the consultations below run as usual.
               LerDocumentosEmail()

               ConsultarNFSENacDest()

               ConsultaAutomaticaNFSe()
               ConsultarNFEDest()

               ContabilidadeConsultarNFE()

               ConsultaAutomatica()

               ' ConsultarGTIN runs only when the constructor found the ConsultaGTIN object.
               If fTabelaGTINExiste Then
                   ConsultarGTIN()
               End If

               fRodando = False

           End If

       End Sub

       ''' <summary>
       ''' Sends every pending NF-e consultation (Status = 0) to TransmiteConsultaDest, passing the
       ''' recordset positioned on the current row together with the branch certificate columns from
       ''' the join.
       ''' </summary>
       Public Sub ConsultarNFEDest()

           Dim rs As New Recordset
           Dim rsConoutarNotas As New Recordset

           Dim mySQL As String

           mySQL = "SELECT ConsultaNFE.*,"
           mySQL += " Filial.Codigo, Filial.UF, Filial.Certificado, Filial.CertificadoBase64, Filial.CertificadoSenha, filial.CertificadoA3, Filial.CertificadoA3Senha, Filial.TipoDocumento"
           mySQL += " FROM ConsultaNFE"
           mySQL += " INNER JOIN CRP0001.DBO.Filial AS Filial ON ConsultaNFE.Filial = Filial.Codigo"
           ' Rows whose xServ contains NFSE are left out here and handled by the NFS-e steps in
           ' IniciaProcesso.
           mySQL += " WHERE ConsultaNFE.Status = 0 AND xServ NOT LIKE '%NFSE%'"

           rs.Open(mySQL, dbNFE)

           While Not rs.EOF
               TransmiteConsultaDest(rs)
               rs.MoveNext()
           End While

       End Sub


       ''' <summary>
       ''' Reads fiscal XML attachments from the mailbox configured for each active branch and saves
       ''' them to the received-documents folder, at most once every five minutes and never while a
       ''' previous read is still running.
       ''' </summary>
       Public Sub LerDocumentosEmail()

           Dim myRecordset As Recordset, myResultado As Boolean

           'Controle de tempo
           If fLendoDocumentosEmail OrElse Date.Now < fProximaLeituraDocumentosEmail Then Exit Sub

           myRecordset = New Recordset
           myRecordset.Open("SELECT Codigo, Nome, ControleEmailDownloadXML FROM CRP0001..Filial WHERE ISNULL(ControleEmailDownloadXML, 0) > 0 AND ISNULL(Inativo, 0) = 0 ORDER BY Codigo", dbNFE)
           If myRecordset.EOF Then
               'Se não existem filiais configuradas, não executa
               fProximaLeituraDocumentosEmail = Date.Now.AddMinutes(5)
               Exit Sub
           End If

           ' The flag and the next read time are set before the Try, and the Finally block below
           ' always clears the flag.
           fLendoDocumentosEmail = True
           fProximaLeituraDocumentosEmail = Date.Now.AddMinutes(5)
           fXmlsEncontradosLeituraEmail = 0
           fXmlsGravadosLeituraEmail = 0

           Try

               RegistrarLogLeituraEmail("Inicio da leitura")

               'Busca o último dia de leitura
               Dim myDataUltimaLeitura As String = Trim(fCommander.ValNull(fCommander.BuscaEntradaPadrao("DataUltimaLeituraDocEnoEmail", dbNFE), ""))
               Dim myDataInicial As Date
               'Se não registrou nenhuma data
               If myDataUltimaLeitura = "" OrElse Date.TryParse(myDataUltimaLeitura, myDataInicial) = False Then
                   'Assume a data de hoje e grava como primeira data de leitura, pois sem data não há controle
                   myDataInicial = Date.Today
                   ' Writing today's date makes the next run start from today instead of retrying
                   ' the parse on every read.
                   fCommander.GravaEntradaPadrao("DataUltimaLeituraDocEnoEmail", Format(myDataInicial, "yyyy-MM-dd"), dbNFE, 0)
               Else
                   'Limpa a parte da hora
                   myDataInicial = myDataInicial.Date
               End If

               'Busca o caminho de gravação dos arquivos
               Dim myDiretorio As String = Trim(fCommander.ValNull(fCommander.BuscaEntradaPadrao("CaminhoNF - eRecebidas", dbNFE), ""))
               ' Exit Sub inside the Try still runs the Finally block, so the flag is cleared and
               ' the closing log is written, while the stored date stays unchanged.
               If myDiretorio = "" Then
                   RegistrarLogLeituraEmail("CaminhoNF - eRecebidas nao esta configurado.")
                   Exit Sub
               End If

               Try
                   'Garante que o diretório existe
                   If Not Directory.Exists(myDiretorio) Then
                       Directory.CreateDirectory(myDiretorio)
                   End If
               Catch ex As Exception
                   RegistrarLogLeituraEmail("Nao foi possivel criar/acessar a pasta de XML recebidos [" & myDiretorio & "]: " & ex.Message)
                   Exit Sub
               End Try

               Dim myExistemFalhas As Boolean = False
               ' Every branch is tried even after an earlier one fails; a failure only marks
               ' myExistemFalhas.
               Do Until myRecordset.EOF
                   myResultado = LerDocumentosEmailFilial(myRecordset, myDataInicial, myDiretorio)
                   If myResultado = False Then myExistemFalhas = True
                   myRecordset.MoveNext()
               Loop

               'Avança a data de leitura apenas se todas as filiais conseguirem acessar o e-mail
               If myExistemFalhas = False Then
                   ' Once every branch has succeeded, the next read starts from today. If any
                   ' branch fails, the old date is kept, and the next run reads those days again
                   ' for all branches, including the ones that succeeded.
                   fCommander.GravaEntradaPadrao("DataUltimaLeituraDocEnoEmail", Format(Date.Today, "yyyy-MM-dd"), dbNFE, 0)
               End If

           Catch ex As Exception
               RegistrarLogLeituraEmail("Erro na leitura automatica de documentos no e-mail: " & ex.Message)
           Finally
               RegistrarLogLeituraEmail("Fim da leitura. XMLs encontrados: " & fXmlsEncontradosLeituraEmail & ", gravados: " & fXmlsGravadosLeituraEmail)
               fLendoDocumentosEmail = False
           End Try

       End Sub

       ''' <summary>
       ''' Loads the EmailConta row named by the branch's ControleEmailDownloadXML and returns
       ''' False, with a log entry, when the account is missing, incomplete or cannot be read; it
       ''' returns True only when TentarLerContaEmail succeeds.
       ''' </summary>
       Private Function LerDocumentosEmailFilial(ByVal byFilial As Recordset, ByVal byDataInicial As Date, ByVal byCaminho As String) As Boolean

           Dim myRecordset As New Recordset

           'Busca a conta de e-mail
           Dim myControleEmail As Long = fCommander.ValNull(byFilial.Fields("ControleEmailDownloadXML"), 0)
           myRecordset.Open("SELECT Controle, Email, Usuario, Senha, ValidarCertificado, ServidorEntrada, PortaEntrada, ProtocoloEntrada, SegurancaEntrada FROM EmailConta WHERE Controle = " & myControleEmail, dbNFE)
           If myRecordset.EOF Then
               RegistrarLogLeituraEmail("Conta de e-mail nao encontrada. Filial: " & byFilial.Fields("Codigo") & " - " & byFilial.Fields("Nome") & ". Controle: " & myControleEmail)
               Return False
           End If

           Dim myServidor As String = Trim(fCommander.ValNull(myRecordset.Fields("ServidorEntrada"), ""))
           Dim myPorta As Integer = fCommander.ValNull(myRecordset.Fields("PortaEntrada"), 0)
           Dim myProtocolo As Integer = fCommander.ValNull(myRecordset.Fields("ProtocoloEntrada"), 0)
           Dim mySeguranca As Integer = fCommander.ValNull(myRecordset.Fields("SegurancaEntrada"), 0)
           Dim myUsuario As String = Trim(fCommander.ValNull(myRecordset.Fields("Usuario"), ""))
           Dim mySenha As String = fCommander.ValNull(myRecordset.Fields("Senha"), "")
           Dim myEmail As String = Trim(fCommander.ValNull(myRecordset.Fields("Email"), ""))
           ' A null column counts as 1; any other stored value turns certificate validation off.
           Dim myValidarCertificado As Boolean = fCommander.ValNull(myRecordset.Fields("ValidarCertificado"), 1) = 1

           ' Filled by the read attempt with the reasons for failure, then joined with " | " into
           ' one log line.
           Dim myErros As New List(Of String)

           'Se o usuário não estiver configurado valida com o mesmo do e-mail
           If myUsuario = "" Then myUsuario = myEmail

           'Valida se as informações são suficientes para a conexão
           If myServidor = "" OrElse myPorta <= 0 OrElse myUsuario = "" Then
               RegistrarLogLeituraEmail("Cadastro da conta de e-mail incompleto. Filial: " & byFilial.Fields("Codigo") & " - " & byFilial.Fields("Nome") & ".")
               Return False
           End If

           If TentarLerContaEmail(myServidor, myPorta, myProtocolo, mySeguranca, myValidarCertificado, myUsuario, mySenha, byDataInicial, byCaminho, myErros) Then Return True

           RegistrarLogLeituraEmail("Nao foi possivel acessar a conta de e-mail [" & myEmail & "] da filial " & byFilial.Fields("Codigo") & " - " & byFilial.Fields("Nome") & ". " & String.Join(" | ", myErros))

           Return False

       End Function

       ''' <summary>
       ''' Maps the stored codes to a connection: for example, SegurancaEntrada 2 with
       ''' ProtocoloEntrada 1 gives StartTls over IMAP. An unknown code adds a message to byErros
       ''' and returns False without opening any connection.
       ''' </summary>
       Private Function TentarLerContaEmail(ByVal byServidor As String, ByVal byPorta As Integer, ByVal byProtocolo As Integer, ByVal bySeguranca As Integer, ByVal byValidarCertificado As Boolean, ByVal byUsuario As String, ByVal bySenha As String, ByVal byDataInicial As Date, ByVal byCaminho As String, ByVal byErros As List(Of String)) As Boolean

           Dim mySeguranceOption As SecureSocketOptions

           Select Case bySeguranca
               Case 0 'Automática
                   mySeguranceOption = SecureSocketOptions.Auto
               Case 1 'SSL
                   mySeguranceOption = SecureSocketOptions.SslOnConnect
               Case 2 'TLS
                   mySeguranceOption = SecureSocketOptions.StartTls
               Case 3 'Nenhuma
                   mySeguranceOption = SecureSocketOptions.None
               Case Else
                   byErros.Add("Seguranca de entrada invalida: " & bySeguranca)
                   Return False
           End Select

           Select Case byProtocolo
               Case 1 '"IMAP"
                   Return TentarLerImap(byServidor, byPorta, mySeguranceOption, byValidarCertificado, byUsuario, bySenha, byDataInicial, byCaminho, byErros)
               Case 2 '"POP3"
                   Return TentarLerPop3(byServidor, byPorta, mySeguranceOption, byValidarCertificado, byUsuario, bySenha, byDataInicial, byCaminho, byErros)
               Case Else
                   byErros.Add("Protocolo de entrada invalido: " & byProtocolo)
                   Return False
           End Select

       End Function

       ''' <summary>
       ''' Connects, authenticates, opens the Inbox read-only and processes each message whose date
       ''' falls on or after the start day. It returns True once the pass completes; any exception
       ''' from connection, login or download adds a message and returns False, and the Using block
       ''' disposes the client.
       ''' </summary>
       Private Function TentarLerImap(ByVal byServidor As String, ByVal byPorta As Integer, ByVal bySeguranca As SecureSocketOptions, ByVal byValidarCertificado As Boolean, ByVal byUsuario As String, ByVal bySenha As String, ByVal byDataInicial As Date, ByVal byCaminho As String, ByVal byErros As List(Of String)) As Boolean

           Try

               Using myImap As New ImapClient
                   ' MailKit timeouts are in milliseconds, so each network operation may wait up
                   ' to 60 seconds.
                   myImap.Timeout = 60000
                   ' With validation off, the callback accepts any server certificate regardless
                   ' of chain errors.
                   If byValidarCertificado = False Then myImap.ServerCertificateValidationCallback = Function(sender, certificate, chain, errors) True

                   myImap.Connect(byServidor, byPorta, bySeguranca)
                   myImap.Authenticate(byUsuario, bySenha)

                   Dim myPasta As IMailFolder = myImap.Inbox
                   ' Read-only access leaves the mailbox unchanged, so the same messages can be
                   ' read again when the stored date is not advanced.
                   myPasta.Open(FolderAccess.ReadOnly)

                   'A consulta é por data de entrega e depois o processo confere a data local da mensagem. Um dia de margem evita problemas com fuso horário.
                   Dim myUids As IList(Of MailKit.UniqueId) = myPasta.Search(SearchQuery.DeliveredAfter(byDataInicial.AddDays(-1)))
                   Dim myMensagensNoPeriodo As Integer = 0
                   Dim myXmlsGravados As Integer = 0

                   For Each myUid In myUids
                       Dim myMensagem As MimeMessage = myPasta.GetMessage(myUid)
                       ' The server search is only a coarse filter. Messages from the day before
                       ' the start day that it returns are dropped here by the local date of the
                       ' message.
                       If DataMensagem(myMensagem) >= byDataInicial.Date Then
                           myMensagensNoPeriodo += 1
                           myXmlsGravados += ProcessarAnexosMensagem(myMensagem, byCaminho)
                       End If
                   Next

                   myImap.Disconnect(True)

                   RegistrarLogLeituraEmail("IMAP " & byServidor & ":" & byPorta & " - mensagens do dia: " & myMensagensNoPeriodo & ", XML gravados: " & myXmlsGravados)

               End Using

               Return True

           Catch ex As Exception
               byErros.Add("IMAP " & byServidor & ":" & byPorta & " - " & ex.Message)
               Return False
           End Try

       End Function

       ''' <summary>
       ''' Same flow as the IMAP read, but POP3 has no server-side search, so every message in the
       ''' mailbox is downloaded by index and filtered locally. The cost grows with the size of the
       ''' mailbox, not with the number of new messages.
       ''' </summary>
       Private Function TentarLerPop3(ByVal byServidor As String, ByVal byPorta As Integer, ByVal bySeguranca As SecureSocketOptions, ByVal byValidarCertificado As Boolean, ByVal byUsuario As String, ByVal bySenha As String, ByVal byDataInicial As Date, ByVal byCaminho As String, ByVal byErros As List(Of String)) As Boolean

           Try

               Using myPop As New Pop3Client
                   myPop.Timeout = 60000
                   If byValidarCertificado = False Then myPop.ServerCertificateValidationCallback = Function(sender, certificate, chain, errors) True

                   myPop.Connect(byServidor, byPorta, bySeguranca)
                   myPop.Authenticate(byUsuario, bySenha)

                   Dim myMensagensNoPeriodo As Integer = 0
                   Dim myXmlsGravados As Integer = 0

                   'No POP3 não é possível filtrar por data antes de baixar as mensagens
                   For myIndicie As Integer = 0 To myPop.Count - 1
                       Dim myMensagem As MimeMessage = myPop.GetMessage(myIndicie)
                       If DataMensagem(myMensagem) >= byDataInicial.Date Then
                           myMensagensNoPeriodo += 1
                           myXmlsGravados += ProcessarAnexosMensagem(myMensagem, byCaminho)
                       End If
                   Next

                   ' No message is deleted on the server, because DeleteMessage is never called
                   ' before the session ends.
                   myPop.Disconnect(True)

                   RegistrarLogLeituraEmail("POP3 " & byServidor & ":" & byPorta & " - mensagens do dia: " & myMensagensNoPeriodo & ", XML gravados: " & myXmlsGravados)

               End Using

               Return True

           Catch ex As Exception
               byErros.Add("POP3 " & byServidor & ":" & byPorta & " - " & ex.Message)
               Return False
           End Try

       End Function

       ''' <summary>
       ''' Returns the local calendar day from the message's Date header. A missing date comes back
       ''' as Date.MinValue, which is earlier than any start day, so such messages are never
       ''' processed.
       ''' </summary>
       Private Function DataMensagem(ByVal byMensagem As MimeMessage) As Date

           If byMensagem.Date = DateTimeOffset.MinValue Then Return Date.MinValue

           Return byMensagem.Date.LocalDateTime.Date

       End Function

       ''' <summary>
       ''' Returns how many XML files were saved from one message, including messages forwarded as
       ''' attachments, which are processed recursively. Each part has its own Try, so one
       ''' unreadable part is logged and the others still run.
       ''' </summary>
       Private Function ProcessarAnexosMensagem(ByVal byMensagem As MimeMessage, ByVal byCaminho As String) As Integer

           Dim myXmlsGravados As Integer = 0

           'Une anexos e partes do corpo, sem repetição.
           Dim myPartes As New List(Of MimeEntity)
           ' Attachments come first. Body parts are then added only if the list does not already
           ' hold that same entity, because an XML sent inline may appear only among the body
           ' parts.
           For Each myAnexo In byMensagem.Attachments
               myPartes.Add(myAnexo)
           Next
           For Each myCorpo In byMensagem.BodyParts
               If myPartes.Contains(myCorpo) = False Then myPartes.Add(myCorpo)
           Next

           For Each myParte In myPartes

               Try

                   If TypeOf myParte Is MimePart Then
                       Dim myAnexoPart As MimePart = CType(myParte, MimePart)
                       Dim myNomeArquivo As String = fCommander.ValNull(myAnexoPart.FileName, "")
                       Dim myContentType As String = ""
                       If myAnexoPart.ContentType IsNot Nothing Then myContentType = fCommander.ValNull(myAnexoPart.ContentType.MimeType, "")
                       'Nem todo servidor retorna FileName/ContentType perfeito. Estes formatos entram no filtro.
                       If myNomeArquivo <> "" OrElse myContentType.IndexOf("xml", StringComparison.OrdinalIgnoreCase) >= 0 OrElse myContentType.IndexOf("zip", StringComparison.OrdinalIgnoreCase) >= 0 OrElse myContentType.Equals("application/octet-stream", StringComparison.OrdinalIgnoreCase) Then
                           Using myStream As New MemoryStream()
                               ' DecodeTo removes the transfer encoding, such as base64, leaving
                               ' the raw file bytes.
                               myAnexoPart.Content.DecodeTo(myStream)
                               myXmlsGravados += ProcessarConteudoAnexo(myStream.ToArray(), myNomeArquivo, byCaminho, 0)
                           End Using
                       End If
                   ElseIf TypeOf myParte Is MessagePart Then
                       'E-mail encaminhado: o XML pode estar dentro de uma mensagem anexada.
                       myXmlsGravados += ProcessarAnexosMensagem(CType(myParte, MessagePart).Message, byCaminho)
                   End If

               Catch ex As Exception
                   RegistrarLogLeituraEmail("Erro ao ler anexo do e-mail: " & ex.Message)
               End Try

           Next

           Return myXmlsGravados

       End Function

       ''' <summary>
       ''' Returns how many documents were saved from one block of bytes. ZIP archives are opened
       ''' recursively, with byNivelZip counting the depth, starting at 0 for a part taken directly
       ''' from the message.
       ''' </summary>
       Private Function ProcessarConteudoAnexo(ByVal byConteudo() As Byte, ByVal byNomeArquivo As String, ByVal byCaminho As String, ByVal byNivelZip As Integer) As Integer

           'Conteúdo vazio não representa erro e segue para o próximo item.
           If byConteudo Is Nothing OrElse byConteudo.Length = 0 Then Return 0

           'Limite rígido previne estouro de memória.
           If byConteudo.Length > 52428800 Then
               RegistrarLogLeituraEmail("Anexo ignorado por exceder 50 MB: " & byNomeArquivo)
               Return 0
           End If

           ' An empty file name has no extension, so for unnamed parts only the signature check
           ' below can mark the content as ZIP.
           Dim myEhZip As Boolean = Path.GetExtension(byNomeArquivo).Equals(".zip", StringComparison.OrdinalIgnoreCase)
           '"PK" fica detectável mesmo quando o servidor não envia a extensão correta.
           If byConteudo.Length >= 4 AndAlso byConteudo(0) = &H50 AndAlso byConteudo(1) = &H4B Then myEhZip = True

           If myEhZip Then
               Dim myXmlsGravados As Integer = 0

               'Limite de cinco níveis bloqueia loops.
               If byNivelZip >= 5 Then
                   RegistrarLogLeituraEmail("ZIP ignorado por exceder cinco niveis: " & byNomeArquivo)
                   Return 0
               End If

               Using myMemoria As New MemoryStream(byConteudo)
                   Using myZip As New System.IO.Compression.ZipArchive(myMemoria, System.IO.Compression.ZipArchiveMode.Read)
                       For Each myEntrada In myZip.Entries
                           'Diretório aparece com tamanho zero e não representa documento fiscal.
                           If myEntrada.Length = 0 Then Continue For
                           'Descompactado maior que o limite pode ser ZIP bomb.
                           If myEntrada.Length > 52428800 Then Continue For

                           Using myStreamEntrada As Stream = myEntrada.Open()
                               Using myEntradaMemoria As New MemoryStream()
                                   myStreamEntrada.CopyTo(myEntradaMemoria)
                                   ' FullName may include a folder path inside the archive; only
                                   ' its extension matters in the recursive call.
                                   myXmlsGravados += ProcessarConteudoAnexo(myEntradaMemoria.ToArray(), myEntrada.FullName, byCaminho, byNivelZip + 1)
                               End Using
                           End Using
                       Next
                   End Using
               End Using

               Return myXmlsGravados
           End If

           '.xml e qualquer conteúdo com cara válida de XML.
           If Not (Path.GetExtension(byNomeArquivo).Equals(".xml", StringComparison.OrdinalIgnoreCase) OrElse PareceXml(byConteudo)) Then Return 0

           ' The Boolean result of the save becomes a count of 1 or 0, which the callers add up
           ' into the per-server totals.
           Return If(SalvarDocumentoFiscalEmail(byConteudo, byCaminho), 1, 0)

       End Function

   End Class
