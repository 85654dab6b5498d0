Imports CentralDranolix.Net

''' <summary>
''' A fresh database folder and installation folder for one test, set as the settings the host
''' reads (CENTRALNFE_BANCO, CENTRALNFE_CAMINHO, CENTRALNFE_TERMINAL). The installation folder gets
''' the library's XSD folders, as an installation has them.
''' </summary>
Public Class Ambiente
    Implements IDisposable

    Public ReadOnly Pasta As String = Path.Combine(Path.GetTempPath(), "centralnfe-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Banco As String = Path.Combine(Pasta, "banco")
    Public ReadOnly Caminho As String = Path.Combine(Pasta, "instalacao")

    Public Sub New()
        For Each lPasta In {"nfe", "Schema", "schema"}
            Dim lOrigem = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, lPasta)
            If Not Directory.Exists(lOrigem) Then Continue For
            Directory.CreateDirectory(Path.Combine(Caminho, lPasta))
            For Each lArquivo In Directory.GetFiles(lOrigem)
                File.Copy(lArquivo, Path.Combine(Caminho, lPasta, Path.GetFileName(lArquivo)))
            Next
        Next
        Directory.CreateDirectory(Path.Combine(Caminho, "log"))
        Environment.SetEnvironmentVariable("CENTRALNFE_BANCO", Banco)
        Environment.SetEnvironmentVariable("CENTRALNFE_CAMINHO", Caminho)
        Environment.SetEnvironmentVariable("CENTRALNFE_TERMINAL", "1")
    End Sub

    ''' <summary>All the text the library wrote to its log folder.</summary>
    Public Function Logs() As String
        Return String.Join(vbLf, Directory.GetFiles(Path.Combine(Caminho, "log")).Select(Function(f) File.ReadAllText(f)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Pasta, True)
        Catch
        End Try
    End Sub

End Class
