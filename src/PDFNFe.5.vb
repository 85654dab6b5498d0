Imports CentralDranolix.Net

' The entry points of the DANFE that NFE.13 and NFE.2 call, written by issue 7.
Partial Public Class PDFNFe

    Public Sub New(byCommander As Commander, byDb As Connection)
        Throw New NotImplementedException("PDFNFe: issue 7")
    End Sub

    Public Sub Processar(ByVal byArquivo As String, ByVal byCaminhoSchema As String, ByVal byXML As String, ByVal byXMLProt As String, ByVal byPastaLogo As String, ByVal byFilial As Integer, ByVal byStatusCancelar As Integer, Optional ByVal byVisualizacaoDanfeTerceiros As Boolean = False)
        Throw New NotImplementedException("PDFNFe.Processar: issue 7")
    End Sub

    Public Sub ProcessarCCe(byArquivo As String, byCaminhoSchema As String, byXML As String, byXMLCCe As String)
        Throw New NotImplementedException("PDFNFe.ProcessarCCe: issue 7")
    End Sub

    Public Sub Dispose()
        Throw New NotImplementedException("PDFNFe.Dispose: issue 7")
    End Sub

End Class
