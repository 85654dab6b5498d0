' Stand-in for the mail server (written for tests and runs on this machine): SMTP on 127.0.0.1
' with AUTH PLAIN/LOGIN, delivering every message through Debian's dovecot-lda into the
' recipient's Maildir, and Debian's dovecot (dovecot.conf beside this file) serving those Maildirs
' over IMAP and POP3. Everything lives in one folder, so any user can run it. (The SmtpServer
' package needs .NET Standard 2.1 and netDumbster drops attachments under Mono.)

Public Class Correio

    Private Const Lda As String = "/usr/lib/dovecot/dovecot-lda"

    Private fPasta As String
    Private fConfiguracao As String
    Private fContas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private fOuvinte As Sockets.TcpListener

    ''' <summary>
    ''' Starts SMTP on byPortaSmtp and dovecot on byPortaImap/byPortaPop3 over byPasta. byContas
    ''' are "address:password" logins for SMTP, IMAP and POP3.
    ''' </summary>
    Public Shared Function Iniciar(byPasta As String, byPortaSmtp As Integer, byPortaImap As Integer, byPortaPop3 As Integer, ParamArray byContas As String()) As Correio
        Dim lCorreio As New Correio With {.fPasta = Path.GetFullPath(byPasta)}
        lCorreio.fConfiguracao = Path.Combine(lCorreio.fPasta, "dovecot.conf")
        Directory.CreateDirectory(Path.Combine(lCorreio.fPasta, "correio"))
        For Each lConta In byContas
            Dim lPartes = lConta.Split({":"c}, 2)
            lCorreio.fContas(lPartes(0)) = lPartes(1)
        Next
        File.WriteAllLines(Path.Combine(lCorreio.fPasta, "usuarios"), lCorreio.fContas.Select(Function(c) c.Key & ":{PLAIN}" & c.Value))

        ' Under root dovecot runs its processes and the mailboxes as its own Debian users, which
        ' then have to create the Maildirs in a folder root made.
        Dim lRoot = Executar("id", "-u").Trim() = "0"
        If lRoot Then Executar("chmod", "1777 " & Path.Combine(lCorreio.fPasta, "correio"))
        Dim lUsuario = If(lRoot, "dovecot", Executar("id", "-un").Trim())
        Dim lModelo = New StreamReader(GetType(Correio).Assembly.GetManifestResourceStream("SefazLocal.dovecot.conf")).ReadToEnd()
        File.WriteAllText(lCorreio.fConfiguracao, lModelo.Replace("{PASTA}", lCorreio.fPasta).Replace("{IMAP}", byPortaImap).Replace("{POP3}", byPortaPop3) _
            .Replace("{USUARIO}", lUsuario).Replace("{GRUPO}", If(lRoot, "dovecot", Executar("id", "-gn").Trim())).Replace("{LOGIN}", If(lRoot, "dovenull", lUsuario)))
        Executar("dovecot", "-c " & lCorreio.fConfiguracao)
        Esperar(byPortaImap)
        Esperar(byPortaPop3)

        lCorreio.fOuvinte = New Sockets.TcpListener(IPAddress.Loopback, byPortaSmtp)
        lCorreio.fOuvinte.Start()
        Dim lLinha As New Thread(AddressOf lCorreio.Ouvir) With {.IsBackground = True, .Name = "Correio"}
        lLinha.Start()
        Return lCorreio
    End Function

    ''' <summary>The recipient's Maildir (new and cur hold the delivered messages).</summary>
    Public Function Caixa(byEndereco As String) As String
        Return Path.Combine(fPasta, "correio", byEndereco)
    End Function

    Public Sub Parar()
        fOuvinte.Stop()
        Executar("dovecot", "-c " & fConfiguracao & " stop")
    End Sub

    Private Shared Function Executar(byPrograma As String, byArgumentos As String, Optional byEntrada As Byte() = Nothing) As String
        Dim lInicio As New Diagnostics.ProcessStartInfo(byPrograma, byArgumentos) With {.UseShellExecute = False, .RedirectStandardInput = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using lProcesso = Diagnostics.Process.Start(lInicio)
            If byEntrada IsNot Nothing Then lProcesso.StandardInput.BaseStream.Write(byEntrada, 0, byEntrada.Length)
            lProcesso.StandardInput.Close()
            Dim lErros = lProcesso.StandardError.ReadToEndAsync()
            Dim lSaida = lProcesso.StandardOutput.ReadToEnd()
            lProcesso.WaitForExit()
            If lProcesso.ExitCode <> 0 Then Throw New InvalidOperationException(byPrograma & " " & byArgumentos & ": " & lErros.Result & lSaida)
            Return lSaida
        End Using
    End Function

    Private Shared Sub Esperar(byPorta As Integer)
        For lVez = 1 To 100
            Try
                Using lTeste As New Sockets.TcpClient("127.0.0.1", byPorta)
                    Return
                End Using
            Catch ex As Sockets.SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New InvalidOperationException("dovecot nao abriu a porta " & byPorta)
    End Sub

    Private Sub Ouvir()
        Do
            Dim lCliente As Sockets.TcpClient
            Try
                lCliente = fOuvinte.AcceptTcpClient()
            Catch ex As Exception
                ' Parar stops the listener under AcceptTcpClient.
                Exit Do
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Atender(lCliente))
        Loop
    End Sub

    ' One SMTP session (RFC 5321), bytes kept as they came through Latin-1.
    Private Sub Atender(byCliente As Sockets.TcpClient)
        Dim lLatin1 = Encoding.GetEncoding(28591)
        Using byCliente
            Dim lFluxo = byCliente.GetStream()
            Dim lLeitor As New StreamReader(lFluxo, lLatin1)
            Dim lEscritor As New StreamWriter(lFluxo, lLatin1) With {.NewLine = vbCrLf, .AutoFlush = True}
            Dim lRemetente = ""
            Dim lDestinatarios As New List(Of String)
            lEscritor.WriteLine("220 127.0.0.1 SefazLocal ESMTP")
            Do
                Dim lLinha = lLeitor.ReadLine()
                If lLinha Is Nothing Then Exit Do
                Dim lComando = lLinha.Split(" "c)(0).ToUpperInvariant()
                Select Case lComando
                    Case "EHLO"
                        lEscritor.WriteLine("250-127.0.0.1" & vbCrLf & "250-8BITMIME" & vbCrLf & "250 AUTH PLAIN LOGIN")
                    Case "HELO", "NOOP"
                        lEscritor.WriteLine("250 OK")
                    Case "AUTH"
                        lEscritor.WriteLine(If(Autenticar(lLinha, lLeitor, lEscritor), "235 2.7.0 Authentication successful", "535 5.7.8 Authentication credentials invalid"))
                    Case "MAIL"
                        lRemetente = Endereco(lLinha)
                        lDestinatarios.Clear()
                        lEscritor.WriteLine("250 OK")
                    ' Accepts any address, even one sent before MAIL, and always answers 250;
                    ' under RFC 5321 a server answers RCPT without a prior MAIL with 503.
                    Case "RCPT"
                        lDestinatarios.Add(Endereco(lLinha))
                        lEscritor.WriteLine("250 OK")
                    ' With no recipients this stub still answers 354, reads the message and
                    ' replies 250 while delivering nothing, whereas RFC 5321 has a server refuse
                    ' DATA that follows no accepted RCPT with 503 or 554.
                    Case "DATA"
                        lEscritor.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim lMensagem As New StringBuilder
                        Do
                            lLinha = lLeitor.ReadLine()
                            ' A connection closed before the lone dot ends the message here, and
                            ' the message is still handed to dovecot-lda; under RFC 5321 a
                            ' transaction cut off before the end of data is dropped, not
                            ' delivered.
                            If lLinha Is Nothing OrElse lLinha = "." Then Exit Do
                            If lLinha.StartsWith(".") Then lLinha = lLinha.Substring(1)
                            lMensagem.Append(lLinha).Append(vbLf)
                        Loop
                        Try
                            For Each lDestinatario In lDestinatarios
                                Executar(Lda, "-c " & fConfiguracao & " -d " & lDestinatario & " -f " & If(lRemetente = "", "MAILER-DAEMON", lRemetente), lLatin1.GetBytes(lMensagem.ToString()))
                            Next
                            lEscritor.WriteLine("250 OK")
                        Catch ex As Exception
                            lEscritor.WriteLine("451 4.3.0 " & ex.Message.Replace(vbLf, " "))
                        End Try
                        lDestinatarios.Clear()
                    ' RSET here clears only the recipients and keeps the sender of the last MAIL;
                    ' under RFC 5321 it also discards the sender.
                    Case "RSET"
                        lDestinatarios.Clear()
                        lEscritor.WriteLine("250 OK")
                    Case "QUIT"
                        lEscritor.WriteLine("221 Bye")
                        Exit Do
                    Case Else
                        lEscritor.WriteLine("502 5.5.2 Command not implemented")
                End Select
            Loop
        End Using
    End Sub

    ' AUTH PLAIN [initial response] or AUTH LOGIN, checked against the accounts.
    Private Function Autenticar(byLinha As String, byLeitor As StreamReader, byEscritor As StreamWriter) As Boolean
        Dim lPartes = byLinha.Split(" "c)
        Dim lUsuario, lSenha As String
        If lPartes(1).ToUpperInvariant() = "PLAIN" Then
            Dim lResposta = If(lPartes.Length > 2, lPartes(2), Nothing)
            If lResposta Is Nothing Then
                byEscritor.WriteLine("334 ")
                lResposta = byLeitor.ReadLine()
            End If
            Dim lCampos = Encoding.UTF8.GetString(Convert.FromBase64String(lResposta)).Split(ChrW(0))
            lUsuario = lCampos(1)
            lSenha = lCampos(2)
        Else
            byEscritor.WriteLine("334 VXNlcm5hbWU6")
            lUsuario = Encoding.UTF8.GetString(Convert.FromBase64String(byLeitor.ReadLine()))
            byEscritor.WriteLine("334 UGFzc3dvcmQ6")
            lSenha = Encoding.UTF8.GetString(Convert.FromBase64String(byLeitor.ReadLine()))
        End If
        Return fContas.ContainsKey(lUsuario) AndAlso fContas(lUsuario) = lSenha
    End Function

    ' "MAIL FROM:<a@b> SIZE=…" gives "a@b".
    Private Shared Function Endereco(byLinha As String) As String
        Dim lInicio = byLinha.IndexOf("<"c)
        Return byLinha.Substring(lInicio + 1, byLinha.IndexOf(">"c, lInicio) - lInicio - 1)
    End Function

End Class
