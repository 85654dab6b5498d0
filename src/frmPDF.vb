' The preview form NFCePDF.VisualizarPDF opens: a window filled by the PDF viewer control, which
' the caller loads with the document and its printer settings.
Public Class frmPDF
    Inherits Form

    Friend PdfViewer1 As PdfiumViewer.PdfViewer

    Public Sub New()
        PdfViewer1 = New PdfiumViewer.PdfViewer With {.Dock = DockStyle.Fill, .Name = "PdfViewer1"}
        Text = "Visualização"
        ClientSize = New Size(640, 800)
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(PdfViewer1)
    End Sub

End Class
