Imports CentralNFe.Exemplo

' The start: the example host runs every processor once on a fresh database.
Public Class ExemploTests

    <Fact>
    Public Sub UmaPassagemDeCadaProcessadorEmBancoNovoNaoRegistraErro()
        Using lAmbiente As New Ambiente
            ' The example host runs one pass and returns 0.
            Assert.Equal(0, Programa.Main({"--passes", "1"}))

            ' The database file is created in the environment's Banco folder, so the run starts on
            ' a fresh database.
            Assert.True(File.Exists(Path.Combine(lAmbiente.Banco, "GERAL.db")))
            Dim lLog = lAmbiente.Logs()
            For Each lProcessador In {"NFE", "NFeDistDFe", "NFSeNacional", "ConsultaCadastro", "ClassTrib", "NFCom"}
                Assert.Contains(lProcessador & ".Processa executado na passagem 1", lLog)
            Next
            ' The comparison ignores case, so "erro" or "ERRO" anywhere in the log also fails the
            ' test.
            Assert.DoesNotContain("Erro", lLog, StringComparison.OrdinalIgnoreCase)
        End Using
    End Sub

End Class
