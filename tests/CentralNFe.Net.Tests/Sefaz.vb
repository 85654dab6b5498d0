''' <summary>
''' One stand-in for the authorities' services per test run, on a free port of 127.0.0.1, with
''' the library's https hosts redirected to it as the example host does.
''' </summary>
Public Module Sefaz

    Private fServidor As SefazLocal.Servidor

    Public Sub Ativa()
        If fServidor IsNot Nothing Then Return
        Dim lOuvinte As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        lOuvinte.Start()
        Dim lPorta = CType(lOuvinte.LocalEndpoint, System.Net.IPEndPoint).Port
        lOuvinte.Stop()
        fServidor = SefazLocal.Servidor.Iniciar(lPorta)
        SefazLocal.Redirecionamento.Ativar(fServidor.Base)
    End Sub

End Module
