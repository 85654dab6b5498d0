''' <summary>
''' Reads the PDFs the library writes with poppler's command-line tools (pdftotext, pdfinfo), as a
''' reader of the document would see them.
''' </summary>
Public Module Pdf

    Public ReadOnly Dados As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dados")

    Public Function Texto(byArquivo As String) As String
        Return Executa("pdftotext", """" & byArquivo & """ -")
    End Function

    ''' <summary>pdfinfo's report: "Pages:", "Page size:" …</summary>
    Public Function Info(byArquivo As String) As String
        Return Executa("pdfinfo", """" & byArquivo & """")
    End Function

    ''' <summary>The NFe element and the protocol of an nfeProc in Dados, as the library stores them.</summary>
    Public Function NotaEProtocolo(byArquivo As String) As String()
        Dim lXml As New Xml.XmlDocument
        lXml.Load(Path.Combine(Dados, byArquivo))
        Return {lXml.GetElementsByTagName("NFe")(0).OuterXml, lXml.GetElementsByTagName("protNFe")(0).OuterXml}
    End Function

    Private Function Executa(byPrograma As String, byArgumentos As String) As String
        Dim lInicio As New Diagnostics.ProcessStartInfo(byPrograma, byArgumentos) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using lProcesso = Diagnostics.Process.Start(lInicio)
            Dim lSaida = lProcesso.StandardOutput.ReadToEnd()
            lProcesso.WaitForExit()
            Return lSaida
        End Using
    End Function

End Module
