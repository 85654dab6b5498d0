' Stand-in for the MessagingToolkit.Barcode library (not served by any registry): the encoder the
' receipts and labels call, handing the work on to ZXing.Net.
Imports System.Drawing
Imports ZXing
Imports ZXing.Common
Imports ZXing.QrCode

Public Enum BarcodeFormat
    QRCode = 0
    Code39 = 1
    Code_128 = 2
    Code_128C = 3
    ' rptNFCe2.MontaBarra passes 13 for the slips' Code 128 barcode.
    Code128 = 13
End Enum

Public Class BarcodeEncoder

    Public Property CharacterSet As String = "UTF-8"
    Public Property ErrorCorrectionLevel As QRCode.Decoder.ErrorCorrectionLevel = QRCode.Decoder.ErrorCorrectionLevel.M
    Public Property ForeColor As Color = Color.Black
    Public Property BackColor As Color = Color.White
    Public Property QuietZone As Integer = 4
    Public Property Width As Integer = 200
    Public Property Height As Integer = 200
    Public Property MarginSize As Integer = -1
    Public Property ImageFormat As Imaging.ImageFormat = Imaging.ImageFormat.Png

    Public Function Encode(byFormato As BarcodeFormat, byConteudo As String) As Image
        Dim lOpcoes As New EncodingOptions With {
            .Width = Width,
            .Height = Height,
            .Margin = If(MarginSize >= 0, MarginSize, QuietZone),
            .PureBarcode = True
        }
        lOpcoes.Hints(EncodeHintType.CHARACTER_SET) = CharacterSet
        Dim lFormato As ZXing.BarcodeFormat
        Select Case byFormato
            Case BarcodeFormat.QRCode
                lFormato = ZXing.BarcodeFormat.QR_CODE
                lOpcoes.Hints(EncodeHintType.ERROR_CORRECTION) = {ZXing.QrCode.Internal.ErrorCorrectionLevel.L, ZXing.QrCode.Internal.ErrorCorrectionLevel.M,
                                                                   ZXing.QrCode.Internal.ErrorCorrectionLevel.Q, ZXing.QrCode.Internal.ErrorCorrectionLevel.H}(ErrorCorrectionLevel)
            Case BarcodeFormat.Code39
                lFormato = ZXing.BarcodeFormat.CODE_39
            Case Else
                lFormato = ZXing.BarcodeFormat.CODE_128
        End Select
        Dim lEscritor As New BarcodeWriter With {
            .Format = lFormato,
            .Options = lOpcoes,
            .Renderer = New Rendering.BitmapRenderer With {.Foreground = ForeColor, .Background = BackColor}
        }
        Return lEscritor.Write(byConteudo)
    End Function

End Class

Namespace QRCode.Decoder
    Public Enum ErrorCorrectionLevel
        L = 0
        M = 1
        Q = 2
        H = 3
    End Enum
End Namespace
