' Renders an IDranolixPDF object to a file in two passes. First, the object's Main element is laid
' out into "<path>.tmp", using the page size and margins that the object supplies. Then that file
' is read back and written through a PdfStamper to the final path, and the temporary file is
' removed. The module fields are not touched by Generate, so each call works only with its own
' local objects.
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html
Imports iTextSharp.text.rtf
Imports iTextSharp.text.xml
Imports iTextSharp.text.pdf.draw

Public Module DranolixPDFGenerator

    Private _pdfWriter As PdfWriter
    Private _pdf As iTextSharp.text.Document
    Private _fs As System.IO.FileStream


    Public Sub Generate(ByVal byDocumentoPDF As IDranolixPDF, ByVal byCaminhoSaida As String)

        ' Any earlier file at the output path is removed before the temporary file is written.
        If System.IO.File.Exists(byCaminhoSaida) Then
            System.IO.File.Delete(byCaminhoSaida)
        End If

        Dim pdfReader As iTextSharp.text.pdf.PdfReader

        Using fs = New System.IO.FileStream(byCaminhoSaida & ".tmp", FileMode.Create)
            ' The page is Largura by Altura points; the left and right margins both use
            ' MargemHorizontal, and the top and bottom margins both use MargemVertical.
            Using pdfDocument = New iTextSharp.text.Document(New iTextSharp.text.Rectangle(byDocumentoPDF.Largura, byDocumentoPDF.Altura),
                                                      byDocumentoPDF.MargemHorizontal, byDocumentoPDF.MargemHorizontal, byDocumentoPDF.MargemVertical, byDocumentoPDF.MargemVertical)
                Using pdfWriter As PdfWriter = PdfWriter.GetInstance(pdfDocument, fs)
                    pdfDocument.Open()
                    pdfDocument.Add(byDocumentoPDF.Main)
                    pdfDocument.Close()
                End Using
            End Using
        End Using

        ' The reader opens the temporary file only after all three Using blocks have closed, so
        ' the first pass is fully written to disk before it is read.
        pdfReader = New iTextSharp.text.pdf.PdfReader(byCaminhoSaida & ".tmp")

        Using fs = New System.IO.FileStream(byCaminhoSaida, FileMode.Create, FileAccess.Write, System.IO.FileShare.None)
            Using stamp = New iTextSharp.text.pdf.PdfStamper(pdfReader, fs)
                For i = 1 To pdfReader.NumberOfPages
                    iTextSharp.text.FontFactory.GetFont(iTextSharp.text.FontFactory.HELVETICA, 7, iTextSharp.text.Font.BOLD)
                Next
            End Using
        End Using

        ' The reader is closed before the temporary file is deleted below.
        pdfReader.Close()

        If System.IO.File.Exists(byCaminhoSaida & ".tmp") Then
            System.IO.File.Delete(byCaminhoSaida & ".tmp")
        End If

    End Sub

End Module
