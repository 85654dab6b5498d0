''' <summary>
''' One stand-in for the authorities' services per test run, on a free port of 127.0.0.1, with
''' the library's https hosts redirected to it as the example host does.
''' </summary>
Public Module Sefaz

    Private fServidor As SefazLocal.Servidor
    Private fPorta As Integer

    Public Sub Ativa()
        If fServidor IsNot Nothing Then Return
        Dim lOuvinte As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        lOuvinte.Start()
        fPorta = CType(lOuvinte.LocalEndpoint, System.Net.IPEndPoint).Port
        lOuvinte.Stop()
        fServidor = SefazLocal.Servidor.Iniciar(fPorta)
        SefazLocal.Redirecionamento.Ativar(fServidor.Base)
    End Sub

    ''' <summary>Runs byAcao while the service does not answer; what it authorised stays.</summary>
    Public Sub ForaDoAr(byAcao As Action)
        fServidor.Parar()
        Try
            byAcao()
        Finally
            fServidor = SefazLocal.Servidor.Iniciar(fPorta)
        End Try
    End Sub

End Module
