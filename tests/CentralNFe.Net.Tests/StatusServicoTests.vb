Imports CentralDranolix.Net
Imports CentralNFe.Net

' The constructor queues a status query per branch; a pass sends it and records the answer.
Public Class StatusServicoTests

    ''' <summary>
    ''' A new recordset is opened on every call, so each read sees what the pass wrote after the
    ''' previous one. Only branch 1, model 55 is read.
    ''' </summary>
    Private Shared Function Consulta(byDb As Connection) As Recordset
        Dim lConsulta As New Recordset
        lConsulta.Open("SELECT Status, Mensagem FROM NFeStatusServico WHERE Filial = 1 AND ModeloNFe = 55", byDb)
        Return lConsulta
    End Function

    <Fact>
    Public Sub PassagemGravaARespostaDoServicoNaConsultaEnfileirada()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            Cenario.Filial(lDb, Cenario.CertificadoValido)

            Dim lNFe As New NFE(New Commander, lDb)
            ' The queued row already exists, at Status 0, right after the constructor and before
            ' any pass.
            Assert.Equal(0L, Consulta(lDb)("Status"))

            lNFe.Processa()
            Dim lResposta = Consulta(lDb)
            Assert.Equal(3L, lResposta("Status"))
            ' The stored message starts with the service's code and a dash.
            Assert.StartsWith("107 - ", lResposta("Mensagem"))
        End Using
    End Sub

    <Fact>
    Public Sub FilialSemCertificadoGravaOErroDoCertificado()
        Sefaz.Ativa()
        Using lAmbiente As New Ambiente
            Dim lDb As New Connection
            ' Here Filial is called without CertificadoValido, so the pass records a certificate
            ' error at Status 2.
            Cenario.Filial(lDb)

            Dim lNFe As New NFE(New Commander, lDb)
            lNFe.Processa()
            Dim lResposta = Consulta(lDb)
            Assert.Equal(2L, lResposta("Status"))
            Assert.StartsWith("Erro ao ler Certificado", lResposta("Mensagem"))
        End Using
    End Sub

End Class
