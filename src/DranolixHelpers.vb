' Shared helpers for the NF-e code: digit extraction, fallbacks for DBNull values, Code128 barcode
' rendering, and conversion of System.Drawing images into iTextSharp images for PDF output.
Option Compare Text
Imports System.Drawing.Imaging
Imports MessagingToolkit.Barcode
Public Module DranolixHelpers
    ''' <summary>
    ''' Walks the string one character at a time (Mid is 1-based) and keeps those IsNumeric accepts,
    ''' so "NFe12-3" gives "123"; a result with no digits returns byValorDefault instead.
    ''' </summary>
    Public Function SoNumeros(ByVal byValor As String, Optional byValorDefault As String = "") As String
        Dim fValor As String, iCont As Short

        Dim sValor As String = ""

        For iCont = 1 To Len(byValor)
            fValor = Mid(byValor, iCont, 1)
            If IsNumeric(fValor) Then
                sValor = sValor & fValor
            End If
        Next

        If sValor = "" Then
            sValor = byValorDefault
        End If

        SoNumeros = sValor
    End Function

    ''' <summary>
    ''' With the "**" sentinel it returns 0 for DBNull or any non-numeric value; with any other
    ''' byRetorna it swaps only DBNull for byRetorna and passes everything else through unchanged,
    ''' even non-numeric text.
    ''' </summary>
    Public Function ValNull(ByVal byValor As Object, Optional byRetorna As String = "**")
        If byRetorna = "**" Then
            If IsDBNull(byValor) Or Not IsNumeric(byValor) Then
                ValNull = 0
            Else
                ValNull = byValor
            End If
        Else
            If IsDBNull(byValor) Then
                ValNull = byRetorna
            Else
                ValNull = byValor
            End If
        End If

    End Function

    ''' <summary>
    ''' Renders the key as a Code128 PNG, 308 by 60 pixels, with no quiet margin.
    ''' </summary>
    Public Function CriaCodigoDeBarras(ByVal chave As String) As Drawing.Image
        Dim oBarCode = New BarcodeEncoder()
        oBarCode.ImageFormat = ImageFormat.Png
        oBarCode.Width = 308
        oBarCode.Height = 60
        oBarCode.MarginSize = 0
        Return oBarCode.Encode(BarcodeFormat.Code128, chave)
    End Function

    ''' <summary>
    ''' The PDF library takes images as encoded bytes, so the drawing is encoded in byFormato first.
    ''' </summary>
    Public Function ImagemPDF(ByVal byImagem As Drawing.Image, ByVal byFormato As ImageFormat) As iTextSharp.text.Image
        Using lStream As New IO.MemoryStream
            byImagem.Save(lStream, byFormato)
            Return iTextSharp.text.Image.GetInstance(lStream.ToArray)
        End Using
    End Function

End Module
