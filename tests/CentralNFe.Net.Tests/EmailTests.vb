Imports CentralDranolix.Net
Imports CentralNFe.Net
Imports MimeKit

''' <summary>
''' The mail server stand-in (SMTP, and dovecot's IMAP and POP3) for this class, on free ports of
''' 127.0.0.1, with the accounts the tests log in with; stopped with the class.
''' </summary>
Public Class ServidorCorreio
    Implements IDisposable

    ''' <summary>
    ''' The folder name ends in a fresh GUID in "N" form (32 hex digits, no hyphens), so each
    ''' fixture instance gets its own mailboxes and never picks up mail left by an earlier run.
    ''' Dispose deletes the folder recursively.
    ''' </summary>
    Public ReadOnly Pasta As String = Path.Combine(Path.GetTempPath(), "correio-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Field initialisers run in declaration order. Pasta and all three ports are therefore set
    ''' before the Correio initialiser below reads them.
    ''' </summary>
    Public ReadOnly Smtp As Integer = PortaLivre(), Imap As Integer = PortaLivre(), Pop3 As Integer = PortaLivre()
    ''' <summary>
    ''' Both accounts are given in "address:password" form with the password "segredo". This is the
    ''' default that Contas writes into the database, so a test that changes the stored password to
    ''' 'errada' gets a refused login.
    ''' </summary>
    Public ReadOnly Correio As SefazLocal.Correio = SefazLocal.Correio.Iniciar(Pasta, Smtp, Imap, Pop3, "loja@teste.local:segredo", "notas@teste.local:segredo")

    ''' <summary>
    ''' Binding to port 0 makes the OS choose an unused loopback port. The port is read back from
    ''' LocalEndpoint, and the listener is stopped so the mail service can bind that port.
    ''' </summary>
    Private Shared Function PortaLivre() As Integer
        Dim lOuvinte As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        lOuvinte.Start()
        ' Assigning to the function name only sets the return value, so execution continues and
        ' Stop still runs before the function returns.
        PortaLivre = CType(lOuvinte.LocalEndpoint, System.Net.IPEndPoint).Port
        lOuvinte.Stop()
    End Function

    ''' <summary>The messages delivered to byEndereco, oldest first.</summary>
    Public Function Mensagens(byEndereco As String) As List(Of MimeMessage)
        ' A mailbox that has received nothing may not exist yet. In that case the method returns
        ' an empty list, so callers can count messages without catching an exception.
        Dim lCaixa = Correio.Caixa(byEndereco)
        If Not Directory.Exists(lCaixa) Then Return New List(Of MimeMessage)
        ' Files from the "new" and "cur" subfolders are merged and sorted by last-write time to
        ' give oldest first. OrderBy is stable, so files with equal times keep "new" before "cur".
        ' Each file is then parsed with MimeMessage.Load.
        Return {"new", "cur"}.SelectMany(Function(p) Directory.GetFiles(Path.Combine(lCaixa, p))).OrderBy(Function(f) File.GetLastWriteTime(f)).Select(Function(f) MimeMessage.Load(f)).ToList()
    End Function

    ''' <summary>
    ''' The server is stopped before its folder is deleted. Any failure to delete is swallowed, so
    ''' cleanup cannot fail the run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Correio.Parar()
        Try
            Directory.Delete(Pasta, True)
        Catch
        End Try
    End Sub

End Class

' Mail sending (a note, the account test and an NFS-e mailed through the branch's account) and XML
' attachments imported from a branch's mailbox over IMAP and POP3.
Public Class EmailTests
    Implements IClassFixture(Of ServidorCorreio)

    ''' <summary>
    ''' One instance is shared by every test in the class, so mail accumulates across tests. The
    ''' tests count messages per recipient, which is why each test mails its own address (cliente@,
    ''' teste@, tomador@).
    ''' </summary>
    Private ReadOnly fCorreio As ServidorCorreio

    Public Sub New(byCorreio As ServidorCorreio)
        fCorreio = byCorreio
    End Sub

    ' The branch sends through account 1 (loja@) and reads its received XMLs from account 2 (notas@).
    Private Sub Contas(byDb As Connection, Optional bySenha As String = "segredo")
        ' Account 1 is the sending account: SMTP on the fixture's port, with SSL and TLS both 0,
        ' logging in as loja@ with bySenha.
        Cenario.Insere(byDb, "EmailConta", "Controle", 1, "Email", "loja@teste.local", "Servidor", "127.0.0.1", "Porta", fCorreio.Smtp,
                       "SSL", 0, "TLS", 0, "Usuario", "loja@teste.local", "Senha", bySenha)
        ' Account 2 holds only incoming settings. The import test later pairs ProtocoloEntrada 1
        ' with the IMAP port and 2 with the POP3 port.
        Cenario.Insere(byDb, "EmailConta", "Controle", 2, "Email", "notas@teste.local", "Usuario", "notas@teste.local", "Senha", bySenha,
                       "ServidorEntrada", "127.0.0.1", "PortaEntrada", fCorreio.Imap, "ProtocoloEntrada", 1, "SegurancaEntrada", 3)
        ' The UPDATE has no WHERE clause, so every Filial row is linked to account 1 for sending
        ' and account 2 for XML download.
        byDb.Execute("UPDATE CRP0001..Filial SET ControleEmailConta = 1, ControleEmailDownloadXML = 2")
    End Sub

    Private Shared Function Anexo(byMensagem As MimeMessage, byNome As String) As Byte()
        ' Single throws when the attachment is missing or duplicated, so either case fails the
        ' test.
        Dim lParte = byMensagem.Attachments.OfType(Of MimePart).Single(Function(a) a.FileName = byNome)
        Using lFluxo As New MemoryStream
            ' DecodeTo undoes the transfer encoding (for example base64), so the result can be
            ' compared byte for byte with the file on disk.
            lParte.Content.DecodeTo(lFluxo)
            Return lFluxo.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub NotaAutorizadaEnviadaAoDestinatarioComXmlEPdf()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb, Cenario.CertificadoValido)
            lDb.Execute("UPDATE CRP0001..Filial SET AmbienteNFE = 1")
            Contas(lDb)
            Dim lNumero = Cenario.ProximaNota()
            Cenario.Venda(lDb, 100, 55, lNumero)
            ' The UPDATE has no WHERE clause, so every customer row gets the recipient address.
            lDb.Execute("UPDATE Forcli SET EmailNFE = 'cliente@teste.local'")
            Dim lNFe As New NFE(New Commander, lDb)
            lNFe.Processa()
            Dim lNota = Cenario.Nota(lDb, 100)
            ' This is the base path without an extension. The XML and PDF are this path with
            ' ".xml" and ".pdf" appended, and EnviarEmailOld receives the same base.
            Dim lArquivo = Path.Combine(lAmbiente.Caminho, "Repositorio", "12345678000195", Format(lNota("DataNFE"), "yyyy-MM"), "NF-e", lNota("Chave"))

            lNFe.EnviarEmailOld(lNota("Chave"), lArquivo, "55", "")

            Dim lMensagem = fCorreio.Mensagens("cliente@teste.local").Single()
            ' Format with "#,##0" groups thousands by the current culture. For example, 1234
            ' becomes "1,234" under an English culture.
            Assert.Equal("Arquivo XML e PDF, referente a NF-e " & Format(lNumero, "#,##0") & ", Série 1", lMensagem.Subject)
            Assert.Equal("loja@teste.local", lMensagem.From.Mailboxes.Single().Address)
            Assert.Contains("Chave de Identificação.......: &nbsp;" & lNota("Chave"), lMensagem.HtmlBody)
            Assert.Equal(File.ReadAllBytes(lArquivo & ".xml"), Anexo(lMensagem, lNota("Chave") & ".xml"))
            Assert.Equal(File.ReadAllBytes(lArquivo & ".pdf"), Anexo(lMensagem, lNota("Chave") & ".pdf"))
            ' The row is read again after the send, so the assertion checks the history that the
            ' send itself recorded.
            Assert.Contains("Email: cliente@teste.local", Cenario.Nota(lDb, 100)("EmailHistorico"))
        End Using
    End Sub

    ' The test message, then a refused login: both outcomes are what the library records.
    <Fact>
    Public Sub TesteDoEmailRecebidoELoginRecusadoRegistrado()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lCommander As New Commander
            Cenario.Filial(lDb)
            Contas(lDb)
            Dim lNFe As New NFE(lCommander, lDb)

            ' The result of each attempt is written to the FilialTesteEnvioEmailAutomatico entry,
            ' which the asserts read back.
            lNFe.TesteEmailAutomatico("Enviar: 1-teste@teste.local")
            Assert.Equal("Retorno envio: True - ", lCommander.BuscaEntradaPadrao("FilialTesteEnvioEmailAutomatico", lDb))
            Assert.Equal("Teste de envio do e-mail automático", fCorreio.Mensagens("teste@teste.local").Single().Subject)

            ' There is no WHERE clause, so both accounts change. The server still expects
            ' "segredo", so the SMTP login is refused with 535.
            lDb.Execute("UPDATE EmailConta SET Senha = 'errada'")
            lNFe.TesteEmailAutomatico("Enviar: 1-teste@teste.local")
            Assert.Equal("Retorno envio: False - 535: 5.7.8 Authentication credentials invalid", lCommander.BuscaEntradaPadrao("FilialTesteEnvioEmailAutomatico", lDb))
            ' The count is still one, so the refused attempt delivered nothing.
            Assert.Single(fCorreio.Mensagens("teste@teste.local"))
        End Using
    End Sub

    ' The NFS-e as the issuing pass leaves its row (key and number, no protocol) and its repository files.
    <Fact>
    Public Sub NFSeEnviadaAoTomador()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            NFSeNacionalTests.Prestador(lDb)
            Contas(lDb)
            Cenario.Altera(lDb, "Forcli", "Codigo = 7", "EmailNFE", "tomador@teste.local")
            NFSeNacionalTests.Servico(lDb, 100, Cenario.ProximaNota())
            Cenario.Altera(lDb, "MovimentoNFE", "Controle = 100", "Ambiente", 1)
            ' A method cannot be called on a New expression as a statement without Call.
            Call New NFSeNacional(lDb, New Commander).Processa()
            Dim lNota = Cenario.Nota(lDb, 100)
            Dim lChave As String = lNota("Chave")
            Dim lArquivo = Path.Combine(lAmbiente.Caminho, "Repositorio", "12345678000195", Format(lNota("DataNFE"), "yyyy-MM"), "NFS-e", lChave)

            ' A separate instance is used to show that EnviarEmail needs only the row's Controle
            ' and the base path.
            Call New NFSeNacional(lDb, New Commander).EnviarEmail(100, lArquivo)

            Dim lMensagem = fCorreio.Mensagens("tomador@teste.local").Single()
            ' Unlike the NF-e subject, the number here appears as stored, with no "#,##0"
            ' grouping.
            Assert.Equal("Arquivo XML e PDF, referente a NFS-e " & lNota("NotaNFE") & ", Série 1", lMensagem.Subject)
            Assert.Contains("Nota Fiscal de Serviço Eletrônica", lMensagem.HtmlBody)
            Assert.Contains("TOMADOR DE SERVICOS LTDA", lMensagem.HtmlBody)
            Assert.Equal(File.ReadAllBytes(lArquivo & ".xml"), Anexo(lMensagem, lChave & ".xml"))
            Assert.Equal(File.ReadAllBytes(lArquivo & ".pdf"), Anexo(lMensagem, lChave & ".pdf"))
            Assert.Contains("Email: tomador@teste.local", Cenario.Nota(lDb, 100)("EmailHistorico"))
        End Using
    End Sub

    ' One pass per protocol imports the NF-e XML mailed to the branch's mailbox; then a refused
    ' login is logged with the server's answer.
    <Fact>
    Public Sub PassagemImportaXmlRecebidoPorImapEPop3()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Dim lCommander As New Commander
            Cenario.Filial(lDb)
            Contas(lDb)
            ' NFeDistDFe writes the imported XMLs into this folder, naming each file after the key
            ' in its infNFe Id.
            Dim lRecebidas = Path.Combine(lAmbiente.Pasta, "recebidas")
            lCommander.GravaEntradaPadrao("CaminhoNF - eRecebidas", lRecebidas, lDb)
            Dim lXML = Path.Combine(lAmbiente.Pasta, "nota.xml")

            ' Each pass uses a different key, so the second import cannot overwrite the first. The
            ' final count of 2 depends on this.
            For Each lPasso In {(Chave:="35261211222333000181550010000000011000000013", Protocolo:=1, Porta:=fCorreio.Imap),
                                (Chave:="35261211222333000181550010000000021000000028", Protocolo:=2, Porta:=fCorreio.Pop3)}
                ' Only account 2 is switched, so sending through account 1 stays unchanged.
                lDb.Execute("UPDATE EmailConta SET ProtocoloEntrada = " & lPasso.Protocolo & ", PortaEntrada = " & lPasso.Porta & " WHERE Controle = 2")
                File.WriteAllText(lXML, "<nfeProc xmlns=""http://www.portalfiscal.inf.br/nfe""><NFe><infNFe Id=""NFe" & lPasso.Chave & """ versao=""4.00""/></NFe></nfeProc>")
                Dim lErro = ""
                ' The message is sent straight to the SMTP port without credentials, with the XML
                ' as its attachment. On failure, lErro becomes the assertion message.
                Assert.True(DranolixMailFramework.EnviarEmailDranolixMailKit("127.0.0.1", fCorreio.Smtp, "", "", "fornecedor@teste.local", "", "FORNECEDOR",
                            "NF-e", "Segue a nota.", "notas@teste.local", "", "", False, False, False, lXML, lErro), lErro)

                Call New NFeDistDFe(lCommander, lDb).Processa()

                ' The imported file must match the mailed XML byte for byte.
                Assert.Equal(File.ReadAllBytes(lXML), File.ReadAllBytes(Path.Combine(lRecebidas, lPasso.Chave & ".xml")))
            Next
            Assert.Equal(2, Directory.GetFiles(lRecebidas).Length)

            ' The last pass left account 2 on POP3, so the logged failure names the POP3 port.
            lDb.Execute("UPDATE EmailConta SET Senha = 'errada'")
            Call New NFeDistDFe(lCommander, lDb).Processa()
            Assert.Contains("Nao foi possivel acessar a conta de e-mail [notas@teste.local] da filial 1 - TESTE. POP3 127.0.0.1:" & fCorreio.Pop3 & " - Authentication failed.", lAmbiente.Logs())
        End Using
    End Sub

End Class
