' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' the console start. Usage: mono SefazLocal.exe [port]   (default 18080)

Public Module Programa

    Public Sub Main(byArgumentos As String())
        Dim lPorta = 18080
        If byArgumentos.Length > 0 Then lPorta = Integer.Parse(byArgumentos(0), CultureInfo.InvariantCulture)

        Dim lServidor = Servidor.Iniciar(lPorta)
        Console.WriteLine(lServidor.Base)
        Console.Out.Flush()

        Dim lFim As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               lFim.Set()
                                           End Sub
        lFim.WaitOne()
        lServidor.Parar()
    End Sub

End Module
