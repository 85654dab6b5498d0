' Decodes a base64 receipt, walks its separator-delimited segments in order and, for each marker,
' either appends ESC/POS commands to a byte list for a raw thermal printer or draws text, images
' and barcodes into a PDF. MontarPDF picks the PDF route when byVisualizar is set or the printer
' name contains GRAFICA. On that route NovoDocumento opens the file, the Imprime methods draw
' through fPilha while fPosicaoY moves down, and FinalizaDocumento must close the file before
' VisualizarPDF or PdfiumViewer printing reads it. On the thermal route the bytes go out in one
' call at the end; images are rasterised by GetBitmapData and ConvertImagetoBytes, and the
' text-beside-QR layout is built in page mode by TesteImprimirArea. Option Compare Text makes the
' marker comparisons ignore case.
Option Compare Text

Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Drawing.Imaging

''' <summary>
''' Turns receipt text with Dranolix markers into either raw ESC/POS bytes or a PDF laid out in a
''' 285-unit column. The PDF is then previewed or printed.
''' </summary>
Public Class NFCePDF

    ''' <summary>
    ''' NovoDocumento replaces this instance with a sized page, so this first instance only matters
    ''' to Dispose when no document was opened.
    ''' </summary>
    Private fPDF As New iTextSharp.text.Document
    Private fPDFWriter As iTextSharp.text.pdf.PdfWriter
    ''' <summary>
    ''' The drawing target shared by every Imprime method; it is set only in NovoDocumento, so those
    ''' methods need a document to be open.
    ''' </summary>
    Private fPilha As PilhaADD
    ''' <summary>
    ''' Output file opened by NovoDocumento and closed by FinalizaDocumento.
    ''' </summary>
    Private fs As FileStream

    ''' <summary>
    ''' Column width in PDF units for images, centring and wrapping, also used as the ZXing barcode
    ''' width.
    ''' </summary>
    Private fWidth As Integer = 285
    Private fHeight As Integer = 1119
    ''' <summary>
    ''' Running vertical cursor for PDF drawing. Only the drawing methods change it, and nothing in
    ''' this class resets it.
    ''' </summary>
    Private fPosicaoY As Integer = 0

    Private fCommander As New CentralDranolix.Net.Commander

    ''' <summary>
    ''' Prepares fCommander once per instance; MontarPDF later reads its Caminho and VisualizarPDF
    ''' its ValNull.
    ''' </summary>
    Sub New()

        fCommander.CarregarConexao("")

    End Sub

    ''' <summary>
    ''' Every step sits in one Try, so the first failure silently skips the remaining closes.
    ''' </summary>
    Public Sub Dispose()
        Try
            fPDF.Close()
            fPDF.Dispose()
            If fPDFWriter IsNot Nothing Then fPDFWriter.Close()
            fPDF.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Segments are handled strictly in receipt order, so a marker's position decides where its
    ''' output lands: as vertical order through fPosicaoY in the PDF, or as byte order in the
    ''' thermal buffer.
    ''' </summary>
    Public Sub MontarPDF(byConteudoBase64 As String, byVisualizar As Boolean, byImpressora As String, Optional byLogo As String = "", Optional byQRCode As String = "", Optional byCaminhoNomeArquivo As String = "", Optional byQrCodeLateral As Boolean = True, Optional byContingencia As Boolean = False, Optional byConteudoTEFViaCliente As String = "", Optional byChaveNFE As String = "", Optional byImagem64 As String = "")
        'pasta no windows para salvar o arquivo, para não obtermos erro de permissão
        Dim fBeforeRegistro As String = fCommander.Caminho
        Dim fCaminho As String = ""
        Dim vComandos() As String
        Dim vTexto As String
        Dim vEscPos As String = ""
        Dim vGrafica As Boolean = False
        Dim vTextoQrCode As String = ""

        ' InStr is asked for text comparison, so any casing of GRAFICA in the printer name sends
        ' output through the PDF route even when byVisualizar is False.
        If InStr(byImpressora, "GRAFICA", CompareMethod.Text) > 0 Then
            vGrafica = True
        End If

        Dim fBuffer As New List(Of Byte)

        ' A file is needed only on the PDF route. With no path given, it goes under
        ' fCommander.Caminho in a Visualizacao folder and is named per Windows user, so different
        ' users sharing that folder do not overwrite each other's file.
        If byVisualizar = True Or vGrafica = True Then
            If byCaminhoNomeArquivo <> "" Then
                fCaminho = byCaminhoNomeArquivo
            Else
                'pasta no windows para salvar o arquivo, para não obtermos erro de permissão
                If Right(fBeforeRegistro, 1) <> "\" Then
                    fBeforeRegistro &= "\"
                End If
                fBeforeRegistro &= "Visualizacao\"
                If Directory.Exists(fBeforeRegistro) = False Then
                    Directory.CreateDirectory(fBeforeRegistro)
                End If
                'end pasta no windows para salvar o arquivo, para não obtermos erro de permissão

                fCaminho = fBeforeRegistro & "Visualizacao" & System.Environment.UserName & ".pdf"

            End If
            NovoDocumento(fCaminho)
        End If

        ' IBM860 is a single-byte code page, so every byte becomes one char; the later GetBytes
        ' calls with the same code page turn untouched text, embedded ESC codes included, back
        ' into the same bytes.
        byConteudoBase64 = System.Text.Encoding.GetEncoding("IBM860").GetString(Convert.FromBase64String(byConteudoBase64))

        ' The first segment holds whatever precedes the first separator. Every segment is then
        ' dispatched by the marker its text starts with; a segment with no known marker is plain
        ' text.
        vComandos = Split(byConteudoBase64, "<DranolixComando>")

        For fac As Integer = 0 To UBound(vComandos)
            'SE FOR A MARCA
            If Left(vComandos(fac), 15) = "<DranolixLogo>" Or Left(vComandos(fac), 19) = "<DranolixImagem64>" Then
                'SE FOR A MARCA PARA VISUALIZAÇÃO E PDF PARA CANETA (CONSIDERANDO TAMB~M CASO REQUEIRA A IMPRESSAO PELO PDF)
                'CONVERTER FORMATO
                If byLogo <> "" Then
                    ' byLogo wins; byImagem64 is used only when byLogo is empty. On the thermal
                    ' route the image becomes an ESC/POS raster stretched to 576 dots.
                    If byVisualizar = True Or vGrafica = True Then
                        ImprimeLogo(byLogo)
                    Else
                        Dim vBytesImage As Byte() = RetornarImagemBase64EscPos(byLogo)
                        fBuffer.AddRange(vBytesImage)
                    End If
                Else
                    If byVisualizar = True Or vGrafica = True Then
                        ImprimeLogo(byImagem64)
                    Else
                        Dim vBytesImage As Byte() = RetornarImagemBase64EscPos(byImagem64)
                        fBuffer.AddRange(vBytesImage)
                    End If
                End If

            ElseIf Left(vComandos(fac), 17) = "<DranolixQRCode>" Then
                ' Without byQRCode this marker produces nothing in either mode.
                If byQRCode <> "" Then
                    If byVisualizar = True Or vGrafica = True Then
                        ' The text after the marker is passed through fCommander.ValNull and used
                        ' as the image size; ImprimeQRCode turns 0 into 95.
                        ImprimeQRCode(byQRCode, fCommander.ValNull(Right(vComandos(fac), Len(vComandos(fac)) - 17), "**"))
                    Else
                        ' The side-by-side layout needs the text captured from a
                        ' <DranolixTextoQRCode> segment that came before this one. Without it the
                        ' plain centered QR code below is used.
                        If byQrCodeLateral = True And vTextoQrCode <> "" Then
                            TesteImprimirArea(byImpressora, byQRCode, vTextoQrCode, fBuffer, byContingencia)
                            ' vEscPos holds the initialisation text saved from an earlier
                            ' IniciaImpressora segment and is replayed after the page-mode block.
                            ' If no such segment came first, it is empty and adds nothing.
                            fBuffer.AddRange(Encoding.GetEncoding("IBM860").GetBytes(vEscPos))
                        Else
                            ' The GS ( k store command counts its own three bytes (cn, fn, m) plus
                            ' the data. For a 150-character payload the total is 153, sent as
                            ' 0x99, 0x00. Because IBM860 is single-byte, the character count
                            ' equals the byte count.
                            Dim QRCodeLength As Integer = Len(byQRCode) + 3
                            Dim lowerByte As Byte = QRCodeLength And &HFF
                            Dim upperByte As Byte = (QRCodeLength >> 8) And &HFF
                            Dim buffer As Byte() = {&H1B, &H61, &H1} ' Alinha ao centro
                            fBuffer.AddRange(buffer)

                            ' GS L with 0, 0 sets the left margin to zero, so the centring set
                            ' just before uses the full printable width.
                            buffer = {&H1D, &H4C, &H0, &H0}
                            fBuffer.AddRange(buffer)

                            ' 0x32 selects QR model 2. The next two commands set a module size of
                            ' 4 dots and error correction level L (0x30).
                            buffer = {&H1D, &H28, &H6B, &H4, &H0, &H31, &H41, &H32, &H0} ' Seleciona o tipo de codigo de barra
                            fBuffer.AddRange(buffer)

                            buffer = {&H1D, &H28, &H6B, &H3, &H0, &H31, &H43, &H4} ' Tamanho do barcode
                            fBuffer.AddRange(buffer)

                            buffer = {&H1D, &H28, &H6B, &H3, &H0, &H31, &H45, &H30} ' Nivel/qualidade de correção de erro
                            fBuffer.AddRange(buffer)

                            buffer = {&H1D, &H28, &H6B, lowerByte, upperByte, &H31, &H50, &H30} ' Dados
                            fBuffer.AddRange(buffer)

                            fBuffer.AddRange(Encoding.GetEncoding("IBM860").GetBytes(byQRCode))

                            buffer = {&H1D, &H28, &H6B, &H3, &H0, &H31, &H51, &H30} ' Print barcode
                            fBuffer.AddRange(buffer)
                        End If
                    End If
                End If
            ElseIf Left(vComandos(fac), 27) = "<DranolixIniciaImpressora>" Then
                ' For printer names containing both fragments tested here, the segment's own text
                ' is replaced by ESC @ (reset), then ESC 3 with '(' (40-dot line spacing) and a
                ' line break. Every other printer gets the segment text as it stands.
                If InStr(UCase(byImpressora), "EPSON") > 0 And InStr(UCase(byImpressora), "T20") > 0 Then
                    vTexto = Chr(27) & "@" & Chr(27) & "3(" & vbNewLine
                Else
                    vTexto = Right(vComandos(fac), Len(vComandos(fac)) - 27)
                End If
                ' This is stored in both modes, but only the thermal side-by-side QR path reuses
                ' it. In PDF mode the initialisation text is never drawn.
                vEscPos = vTexto
                If byVisualizar = True Or vGrafica = True Then
                Else
                    fBuffer.AddRange(Encoding.GetEncoding("IBM860").GetBytes(vTexto))
                End If
            ElseIf Left(vComandos(fac), 16) = "<DranolixCorte>" Then
                If byVisualizar = True Or vGrafica = True Then
                    ' byConteudoTEFViaCliente, when given, is emitted at the cut marker. In the
                    ' PDF it is drawn as text; on the thermal printer it is written just before GS
                    ' V 66 0, which feeds and cuts.
                    If byConteudoTEFViaCliente <> "" Then
                        ImprimeTexto(byConteudoTEFViaCliente)
                    End If
                Else
                    If byConteudoTEFViaCliente <> "" Then
                        fBuffer.AddRange(Encoding.GetEncoding("IBM860").GetBytes(byConteudoTEFViaCliente))
                    End If
                    Dim buffer As Byte() = {&H1D, &H56, &H42, &H0} ' Corta o papel com margem de 4 linhas
                    fBuffer.AddRange(buffer)
                End If
            ElseIf Left(vComandos(fac), 16) = "<DranolixBarra>" Or Left(vComandos(fac), 19) = "<DranolixBarraNFe>" Then
                ' The Barra marker carries its code in the segment text. The BarraNFe marker
                ' ignores its segment text and uses byChaveNFE.
                Dim vChaveNumerica As String
                'SE FOR A MARCA PARA VISUALIZAÇ~O E PDF PARA CANETA (CONSIDERANDO TAMB~M CASO REQUEIRA A IMPRESSAO PELO PDF)
                If Left(vComandos(fac), 16) = "<DranolixBarra>" Then
                    'SE FOR O BARCODE POR COMANDO NO TEXTO (PARA AS ENTRADAS E SAÍDAS TERMICAS QUE NAO TERAO QRCODE NO CUPOM, USANDO O BARCODE AUTOMATICO DE NUMEROS LONGOS)
                    vChaveNumerica = Right(vComandos(fac), Len(vComandos(fac)) - 16)
                Else
                    vChaveNumerica = byChaveNFE
                End If
                If byVisualizar = True Or vGrafica = True Then
                    'LER BARCODE
                    ImprimeBarra(vChaveNumerica)
                Else
                    'SE FOR A MARCA PARA TERMICA PEGAR O BARCODE E CONVERTER
                    Dim vBMBarra As Bitmap
                    ' A 44-digit numeric code becomes a ZXing CODE_128 image of 285 × 50, which
                    ' GetBitmapData then stretches to 576 dots (about 2.02×, so 50 rows become
                    ' 101). Other numeric codes use the printer's own CODE128 command, and
                    ' non-numeric text becomes a Code39 image.
                    If IsNumeric(vChaveNumerica) Then
                        If Len(vChaveNumerica) = 44 Then
                            Dim lWriter = New ZXing.BarcodeWriter
                            lWriter.Format = ZXing.BarcodeFormat.CODE_128

                            Dim lOptions As New ZXing.Common.EncodingOptions
                            lOptions.Width = fWidth ' largura (pode usar um lOptions.Width = 462; por exemplo, para deixa-lo menor)
                            lOptions.Height = 50 ' altura
                            lOptions.Margin = 1 ' margin
                            lOptions.PureBarcode = True ' define que o codigo é apenas um codigo de barras

                            ' define as opções
                            lWriter.Options = lOptions

                            ' ai é só gerar a imagem
                            vBMBarra = lWriter.Write(vChaveNumerica)
                            fBuffer.AddRange(ConvertImagetoBytes(vBMBarra))
                        Else
                            ' GS h 80 sets the bar height, GS w 2 the module width, GS f 1 the
                            ' human-readable font and GS H 0 hides that line. GS k 73 is CODE128
                            ' with an explicit length byte, and the "{A" prefix selects code set
                            ' A, so it is counted: a 20-digit code sends 22.
                            fBuffer.AddRange(New Byte() {&H1D, &H68, 80}) 'definindo tamanho da imagem (80)
                            fBuffer.AddRange(New Byte() {&H1D, &H77, 2}) 'definindo tamanho da imagem (2)
                            fBuffer.AddRange(New Byte() {&H1D, &H66, 1})
                            fBuffer.AddRange(New Byte() {&H1D, &H48, 0})
                            fBuffer.AddRange(New Byte() {&H1D, &H6B, 73, Len("{A" & vChaveNumerica)})
                            fBuffer.AddRange(Encoding.GetEncoding("IBM860").GetBytes("{A" & vChaveNumerica))
                        End If
                    Else
                        ' Non-numeric codes are requested at 576 × 150, which is already the width
                        ' GetBitmapData scales every raster to.
                        Dim barcodeEncoder As New MessagingToolkit.Barcode.BarcodeEncoder()
                        barcodeEncoder.CharacterSet = "UTF-8" 'Genericamente: UTF-8 ou UTF-16
                        barcodeEncoder.ForeColor = Color.Black 'Defina a cor do barcode
                        barcodeEncoder.BackColor = Color.White
                        barcodeEncoder.QuietZone = 0
                        barcodeEncoder.Width = 576
                        barcodeEncoder.Height = 150
                        vBMBarra = barcodeEncoder.Encode(MessagingToolkit.Barcode.BarcodeFormat.Code39, vChaveNumerica)
                        fBuffer.AddRange(ConvertImagetoBytes(vBMBarra))
                    End If
                End If
            Else
                ' Text meant to sit beside the QR code is held back only for thermal output with a
                ' QR payload and the lateral flag set; in every other case it prints inline like
                ' ordinary text. The QR segment must come after this one, because the QR branch
                ' reads vTextoQrCode when it runs.
                If Left(vComandos(fac), 22) = "<DranolixTextoQRCode>" Then
                    vTexto = Right(vComandos(fac), Len(vComandos(fac)) - 22)
                    If byQrCodeLateral = True And byVisualizar = False And vGrafica = False And byQRCode <> "" Then
                        vTextoQrCode = vTexto
                        vTexto = ""
                    End If
                Else
                    vTexto = vComandos(fac)
                End If

                ' Empty segments, including held-back QR text, add nothing.
                If vTexto <> "" Then
                    If byVisualizar = True Or vGrafica = True Then
                        ImprimeTexto(vTexto)
                    Else
                        fBuffer.AddRange(Encoding.GetEncoding("IBM860").GetBytes(vTexto))
                    End If
                End If
            End If
        Next

        ' All thermal output goes to the printer in one call, so nothing prints if an exception
        ' interrupts the loop.
        If Not byVisualizar And Not vGrafica Then
            RAWPOSPrinter.SendBytesToPrinter(byImpressora, fBuffer.ToArray)
        End If

        ' The file must be finished and closed before PdfiumViewer loads it, either for preview or
        ' for printing.
        If byVisualizar Or vGrafica = True Then
            FinalizaDocumento()

            ' With a caller-supplied path the PDF file is the only output: it is neither shown nor
            ' printed.
            If byCaminhoNomeArquivo = "" Then
                If byVisualizar Then
                    VisualizarPDF(fCaminho, True, True, "Visualização", byImpressora)

                Else
                    ' Graphic printers get the PDF through PdfiumViewer's print document in
                    ' CutMargin mode, sent to the named printer with no dialog.
                    Dim printerSettings As New System.Drawing.Printing.PrinterSettings
                    printerSettings.PrinterName = byImpressora

                    Dim pdfDocument As PdfiumViewer.PdfDocument = PdfiumViewer.PdfDocument.Load(fCaminho)
                    Dim printDocument As System.Drawing.Printing.PrintDocument = pdfDocument.CreatePrintDocument(PdfiumViewer.PdfPrintMode.CutMargin)
                    printDocument.PrinterSettings = printerSettings
                    printDocument.DocumentName = "SmartPDV"
                    printDocument.Print()

                    printDocument.Dispose()
                    pdfDocument.Dispose()

                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
            End If
        End If
    End Sub

    'EscPos
    Private Sub TesteImprimirArea(byImpressora As String, byQRCode As String, byTexto As String, ByRef byList As List(Of Byte), byContingencia As Boolean)
        ' Builds one page-mode block with the QR code at the left edge and the held-back lines
        ' placed from dot 170 across, then prints it with ESC FF. Each line keeps its leading
        ' style codes and repeats them on every wrapped piece, so a long bold line stays bold
        ' after wrapping.
        Dim J() As String = Split(byTexto, vbNewLine)
        Dim vLinhas() As String
        Dim vChar As String = ""
        Dim vTextoFormatado As String = ""
        Dim i As Integer = -1
        Dim x As Integer
        Dim vLarguraLinha As Integer = 45
        Dim vCompacto As Boolean = False
        ' Names matching the tested fragments switch to a compact layout: 40 dots per line instead
        ' of 45, and the first line placed at the top instead of one line down.
        If (InStr(UCase(byImpressora), "BEMATECH") > 0 Or InStr(UCase(Replace(Replace(byImpressora, "-", ""), "", "")), "MP4200") > 0) And InStr(UCase(byImpressora), "TH") > 0 Then
            'bematech mp4200 th
            vCompacto = True
            vLarguraLinha = 40
        End If

        For aa As Integer = 0 To UBound(J)
            RetornaTextoFormatacao(J(aa), vChar, vTextoFormatado)
            ' A blank final element, as Split leaves after a trailing line break, is dropped;
            ' blank lines elsewhere are kept.
            If Not (Trim(vTextoFormatado) = "" And aa = UBound(J)) Then
                i = i + 1
                ReDim Preserve vLinhas(i)
                ' At most four 46-character pieces are kept per line, so text past position 184 is
                ' dropped. Example: a 100-character line yields pieces of 46, 46 and 8.
                vLinhas(i) = vChar & Left(vTextoFormatado, 46)
                If Len(vTextoFormatado) > 46 Then
                    i = i + 1
                    ReDim Preserve vLinhas(i)
                    vLinhas(i) = vChar & Mid(vTextoFormatado, 47, 46)
                End If
                If Len(vTextoFormatado) > 92 Then
                    i = i + 1
                    ReDim Preserve vLinhas(i)
                    vLinhas(i) = vChar & Mid(vTextoFormatado, 93, 46)
                End If
                If Len(vTextoFormatado) > 138 Then
                    i = i + 1
                    ReDim Preserve vLinhas(i)
                    vLinhas(i) = vChar & Mid(vTextoFormatado, 139, 46)
                End If
            End If
        Next

        Dim vLarguraArea As Integer = 300 '5cm

        'para todos os caracteres é leitura 50 linhas por segundo para calcular a área
        If vLarguraArea < i * vLarguraLinha Then
            ' i is the last index, one less than the line count. With 10 lines at 45 dots the
            ' height is 9 × 45 = 405, which exceeds the 300-dot minimum, plus 20 = 425.
            vLarguraArea = i * vLarguraLinha
            vLarguraArea = vLarguraArea + 20
        End If

        ' ESC @ and ESC L must come first: ESC W and the absolute positions sent below only apply
        ' in page mode.
        ModoPaginaInicializarImpressora(byList)
        ModoPaginaArea(0, 0, 576, vLarguraArea, byList)
        ' x is passed as the vertical position for GS $. It starts one line down, or at 0 in
        ' compact mode, and steps by vLarguraLinha per line.
        If vCompacto Then
            x = 0
        Else
            x = vLarguraLinha
        End If

        For y As Integer = 0 To UBound(vLinhas)
            ' Each line starts at horizontal dot 170, leaving the left of the area for the QR
            ' code. Font 1 is overridden whenever the line carries its own ESC ! code after it.
            ModoPaginaTexto(170, x, 1, vLinhas(y), byList)
            x += vLarguraLinha
        Next

        ' In contingency the module size is 2 when the second |-separated field of the QR payload
        ' is "3", otherwise 3. This needs at least one | in byQRCode, or the index raises an
        ' exception. Outside contingency the size is 4.
        If byContingencia Then
            If byQRCode.Split("|"c)(1) = "3" Then
                ModoPaginaQRCode(0, 0, byQRCode, byList, 2)
            Else
                ModoPaginaQRCode(0, 0, byQRCode, byList, 3)
            End If
        Else
            ModoPaginaQRCode(0, 0, byQRCode, byList, 4)
        End If

        ' ESC FF prints everything placed in the page area.
        byList.AddRange({&H1B, &HC})
    End Sub
    ''' <summary>
    ''' Removes every occurrence of the six alignment and print-mode codes to get byTexto, then
    ''' takes as many leading characters of the original as were removed for byFormatacao. Example:
    ''' ESC a 1, ESC ! 8, then "TOTAL" loses six characters, so byFormatacao is those six code
    ''' characters. The prefix equals the codes only when they all lead the line.
    ''' </summary>
    Public Sub RetornaTextoFormatacao(byTextoOrigem As String, ByRef byFormatacao As String, ByRef byTexto As String)
        byTexto = byTextoOrigem

        byTexto = Replace(byTexto, Chr(&H1B) & "a" & Chr(1), "")
        byTexto = Replace(byTexto, Chr(&H1B) & "a" & Chr(0), "")
        byTexto = Replace(byTexto, Chr(&H1B) & "!" & Chr(9), "")
        byTexto = Replace(byTexto, Chr(&H1B) & "!" & Chr(1), "")
        byTexto = Replace(byTexto, Chr(&H1B) & "!" & Chr(8), "")
        byTexto = Replace(byTexto, Chr(&H1B) & "!" & Chr(0), "")

        byFormatacao = Left(byTextoOrigem, Len(byTextoOrigem) - Len(byTexto))

    End Sub

    Private Sub ModoPaginaInicializarImpressora(ByRef byList As List(Of Byte))
        byList.AddRange({&H1B, &H40}) 'iniciar impressora
        byList.AddRange({&H1B, &H4C}) 'modo página
    End Sub

    ''' <summary>
    ''' ESC W sets the page-mode print area, each of its four values as two bytes, low first; width
    ''' 576 goes out as 0x40, 0x02.
    ''' </summary>
    Public Sub ModoPaginaArea(x As Integer, y As Integer, byLargura As Integer, byAltura As Integer, ByRef byList As List(Of Byte))
        byList.AddRange({&H1B, &H57, LoByte(x), HiByte(x), LoByte(y), HiByte(y), LoByte(byLargura), HiByte(byLargura), LoByte(byAltura), HiByte(byAltura)})
    End Sub
    ''' <summary>
    ''' Only the low 16 bits survive LoByte and HiByte, so values above 65535 wrap.
    ''' </summary>
    Private Function LoByte(ByVal word As Integer) As Byte
        Return word And &HFF
    End Function
    Private Function HiByte(ByVal word As Integer) As Byte
        Return ((word >> 8) And &HFF)
    End Function

    ''' <summary>
    ''' ESC $ sets the horizontal position and GS $ the vertical one; ESC ! byFonte goes in the same
    ''' IBM860 byte run as the text.
    ''' </summary>
    Public Sub ModoPaginaTexto(x As Integer, y As Integer, byFonte As Integer, byTexto As String, ByRef byList As List(Of Byte))
        byList.AddRange({&H1B, &H24, LoByte(x), HiByte(x)})
        byList.AddRange({&H1D, &H24, LoByte(y), HiByte(y)})
        byList.AddRange(Encoding.GetEncoding("IBM860").GetBytes(Chr(&H1B) & "!" & ChrW(byFonte) & byTexto))
    End Sub

    ''' <summary>
    ''' Uses the same QR command sequence as the thermal path in MontarPDF, preceded by page-mode
    ''' positioning and with a caller-chosen module size.
    ''' </summary>
    Public Sub ModoPaginaQRCode(x As Integer, y As Integer, byTexto As String, ByRef byList As List(Of Byte), Optional byTamanho_1to16 As Integer = 4)
        byList.AddRange({&H1B, &H24, LoByte(x), HiByte(x)})
        byList.AddRange({&H1D, &H24, LoByte(y), HiByte(y)})

        Dim QRCodeLength As Integer = Len(byTexto) + 3
        Dim lowerByte As Byte = QRCodeLength And &HFF
        Dim upperByte As Byte = (QRCodeLength >> 8) And &HFF

        Dim buffer As Byte() = {&H1B, &H61, &H1} ' Alinha ao centro
        byList.AddRange(buffer)

        buffer = {&H1D, &H4C, &H0, &H0}
        byList.AddRange(buffer)

        buffer = {&H1D, &H28, &H6B, &H4, &H0, &H31, &H41, &H32, &H0} ' Seleciona o tipo de codigo de barra
        byList.AddRange(buffer)

        ' The size goes straight into a byte, so a value above 255 raises an overflow.
        buffer = {&H1D, &H28, &H6B, &H3, &H0, &H31, &H43, byTamanho_1to16} ' Tamanho do barcode, 1 a 16 (principal, 4)
        byList.AddRange(buffer)

        buffer = {&H1D, &H28, &H6B, &H3, &H0, &H31, &H45, &H30} ' Nivel/qualidade de correção de erro
        byList.AddRange(buffer)

        buffer = {&H1D, &H28, &H6B, lowerByte, upperByte, &H31, &H50, &H30} ' Dados
        byList.AddRange(buffer)

        byList.AddRange(Encoding.GetEncoding("IBM860").GetBytes(byTexto))

        buffer = {&H1D, &H28, &H6B, &H3, &H0, &H31, &H51, &H30} ' Print barcode
        byList.AddRange(buffer)
    End Sub

    ''' <summary>
    ''' Invalid base64 or undecodable image data raises an exception to the caller.
    ''' </summary>
    Public Function RetornarImagemBase64EscPos(byImagemBase64 As String) As Byte()
        Dim vImg As Bitmap = BytesToBitmap(Convert.FromBase64String(byImagemBase64))
        Return ConvertImagetoBytes(vImg)
    End Function
    ''' <summary>
    ''' The decoded image is copied into a new Bitmap, because an image made by Image.FromStream
    ''' needs its stream open for its whole lifetime; the copy lets both be disposed here.
    ''' </summary>
    Public Function BytesToBitmap(byteArray As Byte()) As Bitmap
        Dim bmp As Bitmap
        Using ms As MemoryStream = New MemoryStream(byteArray)
            Using img As Image = Image.FromStream(ms)
                bmp = New Bitmap(img)
            End Using
        End Using
        Return bmp
    End Function
    ''' <summary>
    ''' Emits ESC @, then ESC 3 24 so consecutive 24-dot bands print without gaps. Next comes one
    ''' ESC * 33 band per 24 rows, each ended by LF, and finally ESC 3 30. The bitmap passed in is
    ''' disposed by GetBitmapData.
    ''' </summary>
    Public Function ConvertImagetoBytes(BM As Bitmap) As Byte()

        Dim offset As Integer = 0
        Dim bmData As BitMapData = GetBitmapData(BM)
        Dim bmBinary As New MemoryStream
        Dim bw As New BinaryWriter(bmBinary)
        Dim dots As BitArray = bmData.Dots
        ' Band width as nL, nH taken from the first two little-endian bytes; for 576 dots that is
        ' 0x40, 0x02.
        Dim lb As Byte() = BitConverter.GetBytes(bmData.Width)

        ' BinaryWriter writes a Char through its text encoding, and these control characters are
        ' below 128, so each becomes a single byte.
        bw.Write(Chr(27))
        bw.Write(Chr(64))

        bw.Write(Chr(27))
        bw.Write(Chr(51))
        bw.Write(CByte(24))

        ' Each pass covers rows offset to offset + 23. A 101-row image needs bands at 0, 24, 48,
        ' 72 and 96, the last padded with white.
        While (offset < bmData.Height)

            bw.Write(Chr(27))
            bw.Write(Chr(42))
            bw.Write(CByte(33))

            bw.Write(lb(0))
            bw.Write(lb(1))

            ' Mode 33 is 24-dot double density: each column sends three bytes, top to bottom, each
            ' holding eight vertical dots with the top dot in bit 7.
            For x As Integer = 0 To bmData.Width - 1
                For k As Integer = 0 To 2
                    Dim slice As Byte = 0

                    For b As Integer = 0 To 7
                        ' Because offset is a multiple of 24, the row is offset + 8k + b. Example:
                        ' offset 24, k 1, b 3 gives row 35, so the index is 35 × Width + x.
                        Dim y As Integer = CInt((offset / 8 + k) * 8 + b) * bmData.Width + x
                        Dim v As Boolean = False

                        ' Rows past the image fall beyond the end of Dots and stay white.
                        If y < dots.Length Then v = (dots.[Get](y))

                        slice = slice Or CByte(((If(v, 1, 0)) << (7 - b)))
                    Next

                    bw.Write(slice)
                Next
            Next

            offset += 24

            bw.Write(Chr(10))
        End While

        bw.Write(Chr(27))
        bw.Write(Chr(51))
        bw.Write(CByte(30))

        bw.Flush()
        Return bmBinary.ToArray

    End Function
    ''' <summary>
    ''' Scales the image to 576 dots wide by nearest neighbour, each target pixel reading the source
    ''' pixel at the rounded x / scale, y / scale. Luminance is then thresholded into dots. Example:
    ''' 285 × 50 gets scale about 2.02 and becomes 576 × 101.
    ''' </summary>
    Public Function GetBitmapData(bmp As Bitmap) As BitMapData
        ' Using disposes the caller's bitmap when this returns, so it must not be used afterwards;
        ' every caller in this class passes a freshly made bitmap.
        Using b As Bitmap = bmp
            Dim threshold As Integer = 127, index As Integer = 0

            Dim vLarguraPapel As Double = 576
            Dim scale As Double = 1
            scale = vLarguraPapel / b.Width

            Dim iMaxH As Integer = CInt(b.Height * scale)
            Dim iMaxW As Integer = CInt(b.Width * scale)

            Dim dimensions As Integer = iMaxW * iMaxH

            Dim dots As New BitArray(dimensions)

            For y As Integer = 0 To iMaxH - 1
                For x As Integer = 0 To iMaxW - 1
                    Dim xOrigem As Integer = CInt(x / scale)
                    Dim yOrigem As Integer = CInt(y / scale)
                    Dim imgCor As Color

                    ' Because CInt rounds, the source index can reach Width or Height at the right
                    ' or bottom edge. Such pixels skip GetPixel, and imgCor keeps the colour of
                    ' the previous pixel, since VB does not reset a loop-body local declared
                    ' without an initializer.
                    If xOrigem < b.Width And yOrigem < b.Height Then
                        imgCor = b.GetPixel(xOrigem, yOrigem)
                    End If

                    ' Alpha is ignored, so a transparent pixel prints according to its stored RGB.
                    ' Values below 127 become dots: grey 126 prints, 128 does not.
                    Dim nivelCinza As Integer = CInt(imgCor.R * 0.3 + imgCor.G * 0.59 + imgCor.B * 0.11)

                    dots(index) = nivelCinza < threshold : index += 1
                Next
            Next

            ' Width and Height repeat the expressions used for iMaxW and iMaxH, so they match the
            ' layout of Dots.
            Return New BitMapData() With {.Dots = dots, .Height = CInt(b.Height * scale), .Width = CInt(b.Width * scale)}
        End Using
    End Function
    ''' <summary>
    ''' Dots is row-major with index y × Width + x; True means a dark dot to print.
    ''' </summary>
    Public Class BitMapData
        Public Dots As BitArray
        Public Height As Integer
        Public Width As Integer
    End Class
    'end EscPos

    Public Sub NovoDocumento(byCaminho As String)
        ' FileMode.Create overwrites an existing file, so each preview replaces the last one at
        ' the same path.
        fs = New FileStream(byCaminho, FileMode.Create)
        fPDF = New iTextSharp.text.Document(New iTextSharp.text.Rectangle(215, 842), 0, 0, 0, 0)

        fPDFWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(fPDF, fs)
        fPDF.Open()

        ' fPilha is bound to this writer and document. NovoDocumento must therefore run before any
        ' Imprime method and before FinalizaDocumento.
        fPilha = New PilhaADD(fPDFWriter, fPDF)

        fPilha.Clear()
        fPilha.maxHeight = fHeight

    End Sub

    ''' <summary>
    ''' Exactly 285 wide is drawn as it is, wider is scaled to 285 keeping proportions, and narrower
    ''' is centred unscaled. Example: 570 × 200 becomes 285 × 100, and a 185-wide logo sits at x =
    ''' 50. The cursor then moves by the drawn height plus 5; an empty string draws nothing.
    ''' </summary>
    Public Sub ImprimeLogo(byLogoBase64 As String)
        If byLogoBase64 <> "" Then
            Dim fNewHeight As Integer
            Dim vLogo As Image = Image.FromStream(New MemoryStream(Convert.FromBase64String(byLogoBase64)))

            If vLogo.Width >= fWidth Then
                If vLogo.Width = fWidth Then
                    'desenhar original
                    fNewHeight = vLogo.Height
                    fPilha.DrawImage(vLogo, 0, fPosicaoY, vLogo.Width, vLogo.Height)
                Else
                    'redimensionar
                    fNewHeight = vLogo.Height * (fWidth / vLogo.Width)
                    vLogo = New Bitmap(vLogo, New Size(fWidth, fNewHeight))
                    fPilha.DrawImage(vLogo, 0, fPosicaoY, fWidth, fNewHeight)
                End If
            Else
                'desenhar centralizado
                fNewHeight = vLogo.Height
                fPilha.DrawImage(vLogo, (fWidth - vLogo.Width) / 2, fPosicaoY, vLogo.Width, fNewHeight)
            End If
            fPosicaoY = fPosicaoY + fNewHeight
            fPosicaoY = fPosicaoY + 5
        End If
    End Sub

    ''' <summary>
    ''' Draws the text line by line, turning each line's leading ESC/POS codes into drawing options.
    ''' ESC a 1 means centred; ESC ! 0 means normal, 1 bold, 8 compact and 9 compact bold. Any codes
    ''' left anywhere in the line are removed before QuebraLinha draws it.
    ''' </summary>
    Public Sub ImprimeTexto(byTexto As String)
        Dim J() As String = Split(byTexto, vbNewLine)
        For Each fITEM In J

            ' These are declared inside the loop without initializers, so VB keeps their values
            ' from the previous line. A line without an ESC ! code inherits the previous bold and
            ' compact state, and a blank line keeps the previous alignment.
            Dim lCentraliza As Boolean
            Dim lNegritoNovo As Boolean
            Dim lCompactado As Boolean

            If Trim(fITEM) <> "" Then

                If Left(fITEM, Len(Chr(&H1B) & "a" & Chr(1))) = Chr(&H1B) & "a" & Chr(1) Then
                    lCentraliza = True
                Else
                    lCentraliza = False
                End If

                If Left(fITEM, 1) = Chr(&H1B) Then
                    ' Any leading ESC code is cut here as three characters, so an ESC ! code is
                    ' read only when it follows an alignment code.
                    fITEM = Right(fITEM, Len(fITEM) - Len(Chr(&H1B) & "a" & Chr(1)))
                End If

                If Trim(fITEM) <> "" Then
                    If Left(fITEM, Len(Chr(&H1B) & "!" & Chr(0))) = Chr(&H1B) & "!" & Chr(0) Then
                        lCompactado = False
                        lNegritoNovo = False
                    End If
                    If Left(fITEM, Len(Chr(&H1B) & "!" & Chr(1))) = Chr(&H1B) & "!" & Chr(1) Then
                        lCompactado = False
                        lNegritoNovo = True
                    End If

                    If Left(fITEM, Len(Chr(&H1B) & "!" & Chr(8))) = Chr(&H1B) & "!" & Chr(8) Then
                        lCompactado = True
                        lNegritoNovo = False
                    End If
                    If Left(fITEM, Len(Chr(&H1B) & "!" & Chr(9))) = Chr(&H1B) & "!" & Chr(9) Then
                        lCompactado = True
                        lNegritoNovo = True
                    End If

                    If Left(fITEM, 1) = Chr(&H1B) Then
                        fITEM = Right(fITEM, Len(fITEM) - Len(Chr(&H1B) & "!" & Chr(9)))
                    End If
                End If

            End If

            fITEM = Replace(fITEM, Chr(&H1B) & "a" & Chr(0), "")
            fITEM = Replace(fITEM, Chr(&H1B) & "a" & Chr(1), "")
            fITEM = Replace(fITEM, Chr(&H1B) & "!" & Chr(0), "")
            fITEM = Replace(fITEM, Chr(&H1B) & "!" & Chr(1), "")
            fITEM = Replace(fITEM, Chr(&H1B) & "!" & Chr(8), "")
            fITEM = Replace(fITEM, Chr(&H1B) & "!" & Chr(9), "")

            ' Blank lines still reach QuebraLinha and advance the cursor by one line height.
            QuebraLinha(fITEM, lCompactado, lNegritoNovo, lCentraliza)

        Next
    End Sub

    ''' <summary>
    ''' Compact text uses 6.25 points, an 11-unit line height and 64 characters; normal text uses
    ''' 8.35 points, 13 units and 48 characters, since Integer assignment rounds 11.25 and 13.35.
    ''' Centred text is anchored at x = 142 (285 / 2 rounded) with StringAlignment.Center, and
    ''' left-aligned text at x = 11.
    ''' </summary>
    Private Sub QuebraLinha(byTexto As String, Optional byCompactado As Boolean = True, Optional byNegrito As Boolean = False, Optional byCentralizado As Boolean = True)
        Dim J(), K() As String
        Dim fPosIni As Long = 1
        Dim fBuffer As String = ""
        Dim vLarguraLinha As Integer
        Dim vPosX As Integer = 0
        Dim g As New StringFormat
        Dim fFont As Font
        Dim vNomeFonte As String = "Lucida Console"
        Dim vTamanhoFonte As Single
        Dim vTamanhoLinha As Integer
        Dim vEstilo As FontStyle

        If byCompactado = True Then
            vTamanhoFonte = 6.25
            vTamanhoLinha = vTamanhoFonte + 5
            vLarguraLinha = 64
        Else
            vTamanhoFonte = 8.35
            vTamanhoLinha = vTamanhoFonte + 5
            vLarguraLinha = 48
        End If

        If byNegrito = True Then
            vEstilo = FontStyle.Bold
        Else
            vEstilo = FontStyle.Regular
        End If

        If byCentralizado = True Then
            vPosX = fWidth / 2
            g.Alignment = StringAlignment.Center
        Else
            vPosX = 11
        End If

        fFont = New Font(vNomeFonte, vTamanhoFonte, vEstilo)

        ' Bare LF and CRLF both become CRLF before splitting, and " ** " also forces a break.
        byTexto = Replace(byTexto, vbCrLf, vbLf)
        byTexto = Replace(byTexto, vbLf, vbCrLf)

        byTexto = Replace(byTexto, " ** ", vbCrLf)
        J = Split(byTexto, vbCrLf)

        For tt As Integer = 0 To UBound(J)
            If Len(J(tt)) <= vLarguraLinha Then
                fPilha.DrawString(J(tt), fFont, Brushes.Black, vPosX, fPosicaoY, g)
                fPosicaoY += vTamanhoLinha
            Else
                fBuffer = ""

                K = Split(J(tt), " ")
                For zz As Integer = 0 To UBound(K)
                    ' A word joins the buffer while buffer, space and word still fit. Example at
                    ' 48 characters: a 40-character buffer plus a 10-character word gives 51, so
                    ' the buffer is drawn and the word retried.
                    If (fBuffer = "" And Len(K(zz)) <= vLarguraLinha) Or Len(fBuffer & " " & K(zz)) <= vLarguraLinha Then
                        If fBuffer <> "" Then
                            fBuffer = fBuffer & " "
                        End If
                        fBuffer = fBuffer & K(zz)
                    ElseIf fBuffer = "" Then
                        ' A word longer than a full line is cut into full-width chunks, and its
                        ' remainder starts the next buffer. Example: a 100-character word at 48
                        ' draws 48 and 48, leaving 4 in the buffer.
                        fPosIni = 1
                        Do While Len(Mid(K(zz), fPosIni, Len(K(zz)))) > vLarguraLinha
                            fPilha.DrawString(Mid(K(zz), fPosIni, vLarguraLinha), fFont, Brushes.Black, vPosX, fPosicaoY, g)
                            fPosicaoY += vTamanhoLinha
                            fPosIni = fPosIni + vLarguraLinha
                        Loop
                        fBuffer = Mid(K(zz), fPosIni, Len(K(zz)))
                    Else
                        ' Stepping zz back makes the loop handle the same word again against the
                        ' now empty buffer.
                        fPilha.DrawString(fBuffer, fFont, Brushes.Black, vPosX, fPosicaoY, g)
                        fPosicaoY += vTamanhoLinha
                        fBuffer = ""
                        zz = zz - 1
                    End If
                Next

                If fBuffer <> "" Then
                    fPilha.DrawString(fBuffer, fFont, Brushes.Black, vPosX, fPosicaoY, g)
                    fPosicaoY += vTamanhoLinha
                    fBuffer = ""
                End If

            End If
        Next

        If fBuffer <> "" Then
            fPilha.DrawString(fBuffer, fFont, Brushes.Black, vPosX, fPosicaoY, g)
            fPosicaoY += vTamanhoLinha
        End If
    End Sub

    ''' <summary>
    ''' The image is centred and drawn 15 units above the cursor, after which the cursor moves by
    ''' height − 15 + 4. Example: a 95-unit image at y = 300 is drawn from 285 and leaves the cursor
    ''' at 384.
    ''' </summary>
    Public Sub ImprimeQRCode(byQRCode As String, Optional byTamanhoQRCode As Integer = 95)
        Dim barcodeEncoderQr As New MessagingToolkit.Barcode.BarcodeEncoder()

        If byTamanhoQRCode = 0 Then
            byTamanhoQRCode = 95
        End If

        barcodeEncoderQr.CharacterSet = "UTF-8" 'Genericamente: UTF-8 ou UTF-16
        barcodeEncoderQr.ErrorCorrectionLevel = MessagingToolkit.Barcode.QRCode.Decoder.ErrorCorrectionLevel.L 'Evite fazer correção de erros com QRCodes em BitMap
        barcodeEncoderQr.ForeColor = Color.Black 'Defina a cor do barcode
        barcodeEncoderQr.BackColor = Color.White 'Defina a cor de fundo (se preencher isso, o barcode não fica transparente)
        barcodeEncoderQr.QuietZone = 1 'Zona de segurança
        barcodeEncoderQr.Width = byTamanhoQRCode
        barcodeEncoderQr.Height = byTamanhoQRCode
        Dim bitmapQr As Bitmap = barcodeEncoderQr.Encode(MessagingToolkit.Barcode.BarcodeFormat.QRCode, byQRCode)
        fPilha.DrawImage(bitmapQr, (fWidth - bitmapQr.Width) / 2, fPosicaoY - 15, bitmapQr.Width, bitmapQr.Height)
        fPosicaoY = fPosicaoY + bitmapQr.Height - 15
        fPosicaoY = fPosicaoY + 4

    End Sub

    ''' <summary>
    ''' The encoder is chosen as on the thermal route, but with PDF sizes. Numeric codes of 44 or
    ''' more digits use ZXing CODE_128 at 285 × 50; shorter numeric codes use MessagingToolkit
    ''' Code_128 at 235 × 50 with quiet zone 4; anything else becomes a 576 × 150 Code39 image.
    ''' </summary>
    Public Sub ImprimeBarra(byCodigoBarra As String)
        Dim vImage As Bitmap
        'necessario adicionar os gerenciado MessagingToolkit.Barcode e MessagingToolkit.QRCode
        Dim barcodeEncoder As New MessagingToolkit.Barcode.BarcodeEncoder()
        barcodeEncoder.CharacterSet = "UTF-8" 'Genericamente: UTF-8 ou UTF-16
        barcodeEncoder.ForeColor = Color.Black 'Defina a cor do barcode
        barcodeEncoder.BackColor = Color.White 'Defina a cor de fundo (se preencher isso, o barcode não fica transparente)

        If IsNumeric(byCodigoBarra) Then
            If Len(byCodigoBarra) >= 44 Then
                Dim WRITER = New ZXing.BarcodeWriter
                WRITER.Format = ZXing.BarcodeFormat.CODE_128

                Dim OPTIONS As New ZXing.Common.EncodingOptions
                OPTIONS.Width = fWidth ' largura (pode usar um OPTIONS.Width = 462; por exemplo, para deixa-lo menor)
                OPTIONS.Height = 50 ' altura
                OPTIONS.Margin = 1 ' margin
                OPTIONS.PureBarcode = True ' define que o codigo é apenas um codigo de barras

                ' define as opções
                WRITER.Options = OPTIONS

                ' ai é só gerar a imagem
                vImage = WRITER.Write(byCodigoBarra)
            Else
                barcodeEncoder.ErrorCorrectionLevel = MessagingToolkit.Barcode.QRCode.Decoder.ErrorCorrectionLevel.M
                barcodeEncoder.QuietZone = 4 'Zona de segurança
                barcodeEncoder.Width = fWidth - 50
                barcodeEncoder.Height = 50
                vImage = barcodeEncoder.Encode(MessagingToolkit.Barcode.BarcodeFormat.Code_128, byCodigoBarra)
            End If
        Else
            ' Code39 output goes through a JPEG copy into ImprimeLogo, which scales it to the
            ' column and moves the cursor itself, so the method returns early. A 576 × 150 image
            ' becomes 285 × 74.
            barcodeEncoder.QuietZone = 0 'Zona de segurança
            barcodeEncoder.Width = 576
            barcodeEncoder.Height = 150

            vImage = barcodeEncoder.Encode(MessagingToolkit.Barcode.BarcodeFormat.Code39, byCodigoBarra)
            Dim ms As New MemoryStream()
            vImage.Save(ms, ImageFormat.Jpeg)
            Dim byteImage As Byte() = ms.ToArray()
            Dim SigBase64 As String = Convert.ToBase64String(byteImage) 'Resultado!
            ImprimeLogo(SigBase64)
            Exit Sub
        End If

        ' Narrower images are centred. Full-width codes of 44 or more digits are drawn 7 units
        ' shorter, yet the cursor still advances by the full image height.
        If vImage.Width < fWidth Then
            fPilha.DrawImage(vImage, CInt((fWidth - vImage.Width) / 2), fPosicaoY, vImage.Width, vImage.Height)
        Else
            If Len(byCodigoBarra) >= 44 Then
                fPilha.DrawImage(vImage, 0, fPosicaoY, vImage.Width, vImage.Height - 7)
            Else
                fPilha.DrawImage(vImage, 0, fPosicaoY, vImage.Width, vImage.Height)
            End If
        End If

        fPosicaoY = fPosicaoY + vImage.Height
    End Sub

    ''' <summary>
    ''' Calls pintaLinhaPDF until posLinha reaches Pilha.Count, resets fPilha, then closes the
    ''' document before the writer and the stream. It needs a prior NovoDocumento, and MontarPDF
    ''' loads the file only after this returns.
    ''' </summary>
    Public Sub FinalizaDocumento()
        Do While fPilha.Pilha.Count <> fPilha.posLinha
            fPilha.pintaLinhaPDF()
        Loop
        fPilha.Reset()

        fPDF.Close()

        fPDFWriter.Close()
        fs.Close()
    End Sub

    ''' <summary>
    ''' Shows the file in frmPDF's viewer and points the viewer's default printer at byImpressora
    ''' when the names differ ignoring case. Printing uses CutMargin unless the saved setting
    ''' ReduzirPaginaMuitoGrande is 1, which switches to AdjustForPrintableArea.
    ''' </summary>
    Public Sub VisualizarPDF(byArquivo As String, byModal As Boolean, byMaximizado As Boolean, byTitulo As String, byImpressora As String)
        Try
            Dim frm As New frmPDF
            Dim Documento As PdfiumViewer.PdfDocument = PdfiumViewer.PdfDocument.Load(byArquivo)
            frm.Text = byTitulo
            frm.PdfViewer1.Document = Documento


            If byImpressora <> "" And UCase(frm.PdfViewer1.DefaultPrinter) <> UCase(byImpressora) Then
                frm.PdfViewer1.DefaultPrinter = byImpressora
            End If

            frm.PdfViewer1.DefaultPrintMode = PdfiumViewer.PdfPrintMode.CutMargin

            If fCommander.ValNull(GetSetting("Dranolix", "DOCE", "ReduzirPaginaMuitoGrande", "0"), 0) = 1 Then
                frm.PdfViewer1.DefaultPrintMode = PdfiumViewer.PdfPrintMode.AdjustForPrintableArea
            End If

            If byMaximizado Then
                frm.WindowState = FormWindowState.Maximized
            End If

            ' ShowDialog blocks until the window closes, so the form and document are disposed
            ' only afterwards; MontarPDF always passes True.
            If Not byModal Then
                frm.Show()
            Else
                frm.ShowDialog()
            End If

            frm.Dispose()
            Documento.Dispose()
        Catch ex As Exception
            ' Any failure, such as a missing or unreadable file, is shown in a message box instead
            ' of reaching the caller.
            MsgBox(ex.Message, vbOKOnly + vbCritical, "Erro")
        End Try
    End Sub

End Class
