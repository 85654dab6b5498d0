' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' the console start. Usage: mono SefazLocal.exe [port]   (default 18080)
'   [--correio <folder> <smtp port> <imap port> <pop3 port> <address:password>...]   also the mail
'   server (Correio.vb); kill or Ctrl+C stops dovecot too.

Public Module Programa

    Public Sub Main(byArgumentos As String())
        Dim lPorta = 18080
        If byArgumentos.Length > 0 Then lPorta = Integer.Parse(byArgumentos(0), CultureInfo.InvariantCulture)

        Dim lServidor = Servidor.Iniciar(lPorta)
        Console.WriteLine(lServidor.Base)
        Dim lCorreio As Correio = Nothing
        If byArgumentos.Length > 5 AndAlso byArgumentos(1) = "--correio" Then lCorreio = Correio.Iniciar(byArgumentos(2), byArgumentos(3), byArgumentos(4), byArgumentos(5), byArgumentos.Skip(6).ToArray())
        Console.Out.Flush()

        ' Ctrl+C or kill ends it, also in the background of a script, where SIGINT is ignored.
        Mono.Unix.UnixSignal.WaitAny({New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGINT), New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGTERM)})
        lServidor.Parar()
        If lCorreio IsNot Nothing Then lCorreio.Parar()
    End Sub

End Module
