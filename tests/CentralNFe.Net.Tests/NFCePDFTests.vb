Imports CentralNFe.Net

' NFCePDF.MontarPDF turns a receipt text with Dranolix markers into a PDF or into ESC/POS bytes
' for the printer (here its spool file, see RAWPOSPrinter).
Public Class NFCePDFTests

    Private Const QRCode As String = "https://www.homologacao.nfce.fazenda.sp.gov.br/qrcode?p=35261212345678000195650010000000551000000551|2|2|1|0A1B2C3D"

    ' Each marker is followed by one separator character (NUL), then its content, as the code reads them.
    Private Shared Function Recibo() As String
        Dim lEsc = Chr(27)
        Dim lTexto = String.Join("<DranolixComando>", {"", "<DranolixIniciaImpressora>" & Chr(0) & lEsc & "@",
                                 lEsc & "a" & Chr(1) & lEsc & "!" & Chr(1) & "EMPRESA TESTE LTDA" & vbCrLf & lEsc & "a" & Chr(0) & lEsc & "!" & Chr(0) &
                                 "CAFE TORRADO E MOIDO 500G  2 x 18,90  37,80" & vbCrLf & "VALOR TOTAL R$ 44,80" & vbCrLf,
                                 "<DranolixQRCode>" & Chr(0) & "95", "<DranolixCorte>"})
        Return Convert.ToBase64String(Text.Encoding.GetEncoding("IBM860").GetBytes(lTexto))
    End Function

    <Fact>
    Public Sub MontarPDFSalvaOReciboEmPdf()
        Using lAmbiente As New Ambiente
            Dim lArquivo = Path.Combine(lAmbiente.Pasta, "recibo.pdf")

            Call New NFCePDF().MontarPDF(Recibo(), True, "", byQRCode:=QRCode, byCaminhoNomeArquivo:=lArquivo)

            Dim lTexto = Pdf.Texto(lArquivo)
            Assert.Contains("EMPRESA TESTE LTDA", lTexto)
            Assert.Contains("VALOR TOTAL R$ 44,80", lTexto)
        End Using
    End Sub

    <Fact>
    Public Sub MontarPDFEnviaEscPosParaAImpressora()
        Using lAmbiente As New Ambiente
            Call New NFCePDF().MontarPDF(Recibo(), False, "EPSON T20", byQRCode:=QRCode)

            Dim lBytes = File.ReadAllBytes(Path.Combine(lAmbiente.Caminho, "spool", "EPSON T20.prn"))
            Dim lTexto = Text.Encoding.GetEncoding("IBM860").GetString(lBytes)
            ' The T20 start sequence, the text, the QR code stored for printing, then the cut.
            Assert.StartsWith(Chr(27) & "@" & Chr(27) & "3(", lTexto)
            Assert.Contains("VALOR TOTAL R$ 44,80", lTexto)
            Assert.Contains(Chr(&H1D) & "(k" & Chr(QRCode.Length + 3) & Chr(0) & "1P0" & QRCode, lTexto)
            Assert.EndsWith(Chr(&H1D) & "VB" & Chr(0), lTexto)
        End Using
    End Sub

End Class
