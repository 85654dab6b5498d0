' Plain stand-in for the PdfiumViewer control and document (a PDF renderer is not rebuilt here):
' it holds the file, shows its name in a viewer control and prints blank pages through the
' standard PrintDocument, so the calling code runs.
Imports System.Drawing.Printing
Imports System.Windows.Forms

Public Enum PdfPrintMode
    AdjustForPrintableArea = 0
    CutMargin = 1
End Enum

Public Class PdfDocument
    Implements IDisposable

    Public ReadOnly Property Arquivo As String

    Private Sub New(byArquivo As String)
        Arquivo = byArquivo
    End Sub

    Public Shared Function Load(byArquivo As String) As PdfDocument
        If Not IO.File.Exists(byArquivo) Then Throw New IO.FileNotFoundException(byArquivo)
        Return New PdfDocument(byArquivo)
    End Function

    Public Function CreatePrintDocument(byModo As PdfPrintMode) As PrintDocument
        Dim lDocumento As New PrintDocument With {.DocumentName = IO.Path.GetFileName(Arquivo)}
        AddHandler lDocumento.PrintPage, Sub(s, e) e.HasMorePages = False
        Return lDocumento
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Class PdfViewer
    Inherits UserControl

    Private ReadOnly fTitulo As New Label With {.Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter}
    Private fDocument As PdfDocument

    Public Sub New()
        Controls.Add(fTitulo)
    End Sub

    Public Property Document As PdfDocument
        Get
            Return fDocument
        End Get
        Set(value As PdfDocument)
            fDocument = value
            fTitulo.Text = If(value Is Nothing, "", value.Arquivo)
        End Set
    End Property

    Public Property DefaultPrinter As String
    Public Property DefaultPrintMode As PdfPrintMode

End Class
