' The preview form NFCePDF.VisualizarPDF opens; written by issue 7.
Public Class frmPDF
    Inherits Form

    Friend PdfViewer1 As PdfiumViewer.PdfViewer

    Public Sub New()
        Throw New NotImplementedException("frmPDF: issue 7")
    End Sub

End Class
