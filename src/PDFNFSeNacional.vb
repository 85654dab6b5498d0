' Builds the PDF auxiliary document (DANFSe) for a national NFS-e from its XML. Processar loads
' the XML into a DataSet, and each section method reads rows from that DataSet and returns a
' finished PdfPTable. Processar then creates the document, adds the section tables in order,
' writes it to a ".tmp" file and copies that file into the final path through a PdfStamper, adding
' a watermark when the cancellation status is nonzero. The header and footer tables are built
' before the document exists, because their heights set its top and bottom margins. Option Compare
' Text makes every "=" string comparison here case-insensitive, including the checks on XML codes.
Option Compare Text

Imports System.Drawing.Imaging
Imports System.IO
Imports System.Xml
Imports CentralDranolix.Net
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class PDFNFSeNacional

  ' parametros fixos
  Public glCommander As New Commander
  ''' <summary>
  ''' Stream for the temporary PDF, kept as a field so the Catch in Processar can close it and a
  ''' later call can close one left open.
  ''' </summary>
  Private fs As FileStream
  ''' <summary>
  ''' Initialized here so the fPDF.Close() in the Catch has an object even when a failure happens
  ''' before Processar creates the real document.
  ''' </summary>
  Dim fPDF As New iTextSharp.text.Document
  Dim fPDFWriter As PdfWriter
  ' margens verticais
  Dim fMargemSuperior As Single = Utilities.MillimetersToPoints(4)
  Dim fMargemInferior As Single = Utilities.MillimetersToPoints(4)
  Dim fMargemEsquerdaDireita As Single = Utilities.MillimetersToPoints(5)
  ''' <summary>
  ''' Usable width between side margins: A4 is 595 points wide and 5 mm is about 14.17 points, so
  ''' this is about 566.6 points. One column is about 141.7, two about 283.3 and three about 425.
  ''' </summary>
  Dim fTotalPaginaMenosMargens As Single = PageSize.A4.Width - (fMargemEsquerdaDireita * 2)
  Dim fUmaColuna As Single = fTotalPaginaMenosMargens / 4
  Dim fDuasColunas As Single = fTotalPaginaMenosMargens / 2
  Dim fTresColunas As Single = fUmaColuna * 3

  Private fAltura As Integer
  Private fLargura As Single
  Private fWidthMaxTable As Single

  Private fForcliRemotoIE As String
  Private fForcliRemotoDocumento As String
  Private fForcliRemotoRazaoSocial As String

  Private fCommander As Commander
  Private fdbNFSeNac As Connection

  Private fFontArial5 As Font = FontFactory.GetFont("Arial", 5)
  Private fFontArial6 As Font = FontFactory.GetFont("Arial", 6)
  Private fFontArial6Bold As Font = FontFactory.GetFont("Arial", 6, 1)
  Private fFontArial7 As Font = FontFactory.GetFont("Arial", 7)
  Private fFontArial7Bold As Font = FontFactory.GetFont("Arial", 7, 1)
  Private fFontArial7RedBold As Font = FontFactory.GetFont("Arial", 7, 1, BaseColor.RED)
  Private fFontArial8 As Font = FontFactory.GetFont("Arial", 8)
  Private fFontArial8Bold As Font = FontFactory.GetFont("Arial", 8, 1)
  Private fFontArial8RedBold As Font = FontFactory.GetFont("Arial", 8, 1, BaseColor.RED)
  Private fFontArial10 As Font = FontFactory.GetFont("Arial", 10)
  Private fFontArial10Bold As Font = FontFactory.GetFont("Arial", 10, 1)
  Private fFontArial10RedBold As Font = FontFactory.GetFont("Arial", 10, 1, BaseColor.RED)
  Private fFontTimesNewRoman11 As Font = FontFactory.GetFont("Times New Roman", 11)
  Private fFontTimesNewRoman11Bold As Font = FontFactory.GetFont("Times New Roman", 11, 1)

  ''' <summary>
  ''' fDS holds the generation XML that every section method reads; fDSRet holds the optional return
  ''' XML and starts empty.
  ''' </summary>
  Private fDS As New DataSet
  Private fDSRet As New DataSet
  Private fXML As String
  ''' <summary>
  ''' Read only by Processar, so it must be set before that call to take effect; Nothing or "" skips
  ''' loading it.
  ''' </summary>
  Public pbXMLretCancNFe As String
  Private fCaminhoArquivo As String
  ''' <summary>
  ''' Any nonzero value makes Processar stamp a watermark on the final PDF; zero produces a plain
  ''' copy.
  ''' </summary>
  Private fStatusCancelar As Integer
  Dim fCorCelulaCinza As New BaseColor(230, 230, 230)

  ''' <summary>
  ''' Only stores its arguments; nothing is read or written until Processar runs.
  ''' </summary>
  Public Sub New(byCommander As Commander, byDb As Connection, byXml As String,
                 byCaminhoArquivo As String, byStatusCancelar As Integer)
    fCommander = byCommander
    fdbNFSeNac = byDb

    fXML = byXml
    fCaminhoArquivo = byCaminhoArquivo
    fStatusCancelar = byStatusCancelar
  End Sub

  ''' <summary>
  ''' Returns the current step label in every case. Only the failure path prefixes it with "Erro
  ''' PDFNFSeNacional:" and appends the exception message, so a successful run returns the last
  ''' label reached rather than "".
  ''' </summary>
  Public Function Processar() As String
    Dim lrRec As New Recordset
    Dim lsErro = ""

    ' --------------------------------------------------------------------------------------
    ' iniciar leitura do XML de geração
    ' --------------------------------------------------------------------------------------
    Try
      ' lsErro is updated before each stage so the Catch can say which stage failed.
      lsErro = "Lendo xml geração"
      ' Reset clears tables from a previous call, so a repeated Processar does not merge two XMLs
      ' into one DataSet.
      fDS.Reset()
      fDS.ReadXml(XmlReader.Create(New StringReader(fXML)))

      'preencher dataset retorno com xml
      fDSRet = New DataSet
      If pbXMLretCancNFe IsNot Nothing AndAlso pbXMLretCancNFe <> "" Then
        fDSRet.Reset()
        fDSRet.ReadXml(XmlReader.Create(New StringReader(pbXMLretCancNFe)))
      End If

      lsErro = "Montando cabeçalho"
      ' Every section is built before the document is created, because the header and footer
      ' heights are needed for the margins at document creation.
      Dim lTabelaCabecalho As PdfPTable = Cabecalho()

      lsErro = "Montando Dados NFSe"
      Dim lTabelaNFSe As PdfPTable = DadosNFSe()

      lsErro = "Montando Dados Prestador"
      Dim lTabelaPrestador As PdfPTable = DadosPrestadorFornecedor()

      lsErro = "Montando Dados Tomador"
      Dim lTabelaTomador As PdfPTable = DadosTomadorAdquirente()

      lsErro = "Montando Dados Destinatário"
      Dim lTabelaDestinatario As PdfPTable = DadosDestinatario()

      lsErro = "Montando Dados Intermediário"
      Dim lTabelaIntermediario As PdfPTable = DadosIntermediario()

      lsErro = "Montando Dados Serviço"
      Dim lTabelaServicoPrestado As PdfPTable = DadosServicoPrestado()

      lsErro = "Montando Dados Tributação Muncipal"
      Dim lTabelaTributacaoMunicipal As PdfPTable = DadosTributacaoMunicipal()

      lsErro = "Montando Dados Tributação Federal"
      Dim lTabelaTributacaoFederal As PdfPTable = DadosTributacaoFederal()

      lsErro = "Montando Dados Tributação IBS / CBS"
      Dim lTabelaTributacaoIBSCBS As PdfPTable = DadosTributacaoIBSCBS()

      lsErro = "Montando Dados Valor Total NFS-e"
      Dim lTabelaValorTotalNFSe As PdfPTable = DadosValorTotalNFSe()

      lsErro = "Montando Dados Informações Complementares"
      Dim lTabelaInformacoesComplementares As PdfPTable = DadosInformacoesComplementares()

      lsErro = "Montando rodape"
      Dim lTabelaRodape As PdfPTable = Rodape()

      lsErro = "Definido configurações da página"
      If fs IsNot Nothing Then
        fs.Close()
      End If
      ' The body is written to a temporary file first, because the PdfStamper below must read a
      ' finished PDF while writing the final file, and one path cannot serve both roles.
      fs = New FileStream(fCaminhoArquivo & ".tmp", FileMode.Create)

      ' The top margin is the header height plus 15 points and the bottom margin is the footer
      ' height, so body tables flow in the space the header and footer leave free.
      fPDF = New Document(PageSize.A4, fMargemEsquerdaDireita, fMargemEsquerdaDireita, lTabelaCabecalho.TotalHeight + 15, lTabelaRodape.TotalHeight)
      fPDFWriter = PdfWriter.GetInstance(fPDF, fs)

      lsErro = "Atribuindo cabeçalho/Rodapé"
      ' Both prebuilt tables go to PDFNComFuncoes.HeaderFooter as the writer's page event; the
      ' Document must already be bound to the writer at this point.
      fPDFWriter.PageEvent = New PDFNComFuncoes.HeaderFooter(lTabelaCabecalho, lTabelaRodape)

      lsErro = "Atribuindo dados NFSeNac"
      fPDF.Open()

      'Add Tabelas ao PDF
      fPDF.Add(lTabelaNFSe)
      ' The order of these Add calls is the order the sections appear in the PDF.
      fPDF.Add(lTabelaPrestador)
      fPDF.Add(lTabelaTomador)
      fPDF.Add(lTabelaDestinatario)
      fPDF.Add(lTabelaIntermediario)
      fPDF.Add(lTabelaServicoPrestado)
      fPDF.Add(lTabelaTributacaoMunicipal)
      fPDF.Add(lTabelaTributacaoFederal)
      fPDF.Add(lTabelaTributacaoIBSCBS)
      fPDF.Add(lTabelaValorTotalNFSe)
      fPDF.Add(lTabelaInformacoesComplementares)

      ' Closing the document finishes the PDF, and the stream is closed afterward so PdfReader can
      ' reopen the temporary file.
      fPDF.Close()
      fs.Close()

      lsErro = "Escrevendo arquivo Fisico"
      ' The reader gets its own Try/Finally so its handle on the temporary file is released even
      ' when stamping fails.
      Dim reader As New PdfReader(fCaminhoArquivo & ".tmp")
      Try
      Using lFsFinal = New FileStream(fCaminhoArquivo, FileMode.Create, FileAccess.Write, FileShare.None)
        Using stamper As New PdfStamper(reader, lFsFinal)
          ' The integer is tested as a Boolean, so 1 or any other nonzero value applies the
          ' watermark. With 0, the stamper still rewrites the temporary PDF unchanged into the
          ' final path.
          If fStatusCancelar Then
            lsErro = "Aplicando Marga D'Agua"
            AplicarMarcaDAgua(stamper, fStatusCancelar)
          End If
        End Using
      End Using
      Finally
        reader.Close()
      End Try

      ' Deletion happens only on success; a failure jumps to the Catch and leaves the ".tmp" file
      ' in place.
      If File.Exists(fCaminhoArquivo & ".tmp") = True Then
        File.Delete(fCaminhoArquivo & ".tmp")
      End If

    Catch ex As Exception
      ' Example of the result: "Erro PDFNFSeNacional: Montando cabeçalho - " followed by the
      ' exception text.
      lsErro = "Erro PDFNFSeNacional: " & lsErro & " - " & ex.Message
      ' Closes the document and stream on failure so the temporary file handle is released.
      fPDF.Close()
      If fs IsNot Nothing Then
        fs.Close()
      End If
    End Try
    Return lsErro
  End Function

  ''' <summary>
  ''' Finds the bounding box of every pixel with alpha above 10, so nearly transparent pixels count
  ''' as empty, then copies only that box. For example, opaque pixels only at x 10..19 and y 5..9
  ''' give a 10x5 rectangle at (10,5). It reads every pixel with GetPixel, so the cost grows with
  ''' width times height.
  ''' </summary>
  Function RecortarEspacosTransparentes(ByVal bmp As Bitmap) As Bitmap
    ' Each bound starts at the opposite extreme, so the first content pixel found sets all four.
    Dim top As Integer = bmp.Height
    Dim bottom As Integer = 0
    Dim left As Integer = bmp.Width
    Dim right As Integer = 0
    Dim hasContent As Boolean = False

    For y As Integer = 0 To bmp.Height - 1
      For x As Integer = 0 To bmp.Width - 1
        Dim pixelColor As Color = bmp.GetPixel(x, y)

        If pixelColor.A > 10 Then ' Achou pixel não-transparente
          If x < left Then left = x
          If x > right Then right = x
          If y < top Then top = y
          If y > bottom Then bottom = y
          hasContent = True
        End If
      Next
    Next

    If Not hasContent Then
      ' A fully transparent image comes back as the same object; otherwise a new Bitmap is
      ' returned.
      Return bmp ' Retorna a imagem original se estiver totalmente transparente
    End If

    ' right and bottom are inclusive indexes, hence the +1. A single content pixel gives a 1x1
    ' rectangle.
    Dim cropRect As New System.Drawing.Rectangle(left, top, right - left + 1, bottom - top + 1)
    Return bmp.Clone(cropRect, bmp.PixelFormat)
  End Function
  ''' <summary>
  ''' Builds a three-column header row (logo at one quarter, titles at one half, location and
  ''' environment at one quarter) and wraps it in a single-cell full-width table, which is what
  ''' Processar measures for the top margin.
  ''' </summary>
  Function Cabecalho() As PdfPTable
    Dim lrRec As New Recordset

    Dim lTabelaCabecalho As PdfPTable = Nothing
    Dim lTabelaCabecalhoFirst As PdfPTable = Nothing
    Dim lTabelaCabecalhoSecund As PdfPTable = Nothing
    Dim lTabelaCabecalhoTitle As PdfPTable = Nothing
    Dim lTabelaTituloLink As PdfPTable = Nothing
    Dim lCelula As PdfPCell = Nothing

    ' Any of these rows can be Nothing; most fields below fall back to "-" in that case.
    Dim lRowNFSe As DataRow = PDFNComFuncoes.PegarRowFilho("NFSe", "infNFSe", fDS)
    Dim lRowDPS As DataRow = PDFNComFuncoes.PegarRowFilho("DPS", "infDPS", fDS)
    Dim lRowEmiNFSe As DataRow = PDFNComFuncoes.PegarRowFilho("emit", "enderNac", fDS)

    'TABELA CABECALHO
    PDFNComFuncoes.MontaTabela(lTabelaCabecalho, fTotalPaginaMenosMargens, {fUmaColuna, fDuasColunas, fUmaColuna}, 0)

    'TABELA PRIMEIRA COLUNA
    PDFNComFuncoes.MontaTabela(lTabelaCabecalhoFirst, fUmaColuna, {fUmaColuna}, 0)

    Dim lLogo As Image = ImagemPDF(My.Resources.logo_nfs_e_horizontal, ImageFormat.Png)

    ' The logo is forced to 140x75 points whatever the resource's own size.
    lLogo.ScaleAbsolute(140, 75)

    'LOGO E TÍTULOS
    PDFNComFuncoes.CriarCelulaLimpa(lCelula, 0, 0, 2, 0, 0, 4, 0)
    lCelula.AddElement(lLogo)
    lCelula.VerticalAlignment = 5
    lTabelaCabecalhoFirst.AddCell(lCelula)


    'TÍTULOS
    PDFNComFuncoes.MontaTabela(lTabelaCabecalhoTitle, fDuasColunas, {fDuasColunas}, 0)
    PDFNComFuncoes.CriarCelulaLimpa(lCelula, 0, 0, 0, 0, 0, 5, 1)

    Dim lTituloPara1 As New Paragraph(8)
    Dim lTitulo1 = "DANFSe v2.0" & vbCrLf
    lTitulo1 &= "Documento Auxiliar da NFS-e"
    lTituloPara1.Alignment = Element.ALIGN_CENTER
    lTituloPara1.Add(New Chunk(lTitulo1, fFontArial8Bold))

    lCelula.AddElement(lTituloPara1)

    ' Only tpAmb 2 adds the red "no legal validity" line. A missing row or null value, with 0 as
    ' the fallback passed to ValNull, does not add it.
    If lRowDPS IsNot Nothing AndAlso DranolixHelpers.ValNull(lRowDPS.Item("tpAmb"), 0) = 2 Then
      Dim lTituloPara2 As New Paragraph(10)
      lTituloPara2.Alignment = Element.ALIGN_CENTER
      Dim lTitulo2 = "NFS-e SEM VALIDADE JURÍDICA"
      lTituloPara2.Add(New Chunk(lTitulo2, fFontArial8RedBold))
      lCelula.AddElement(lTituloPara2)
    End If

    lTabelaCabecalhoTitle.AddCell(lCelula)

    'TEXTO AMBIENTE GERADOR
    PDFNComFuncoes.MontaTabela(lTabelaCabecalhoSecund, fUmaColuna, {fUmaColuna}, 0)
    PDFNComFuncoes.CriarCelulaLimpa(lCelula, 0, 0, 0, 5, 2, 4, 0)

    Dim lTexto = "-"
    If lRowNFSe IsNot Nothing Then
      lTexto = String.Format("Município: {0}", lRowNFSe.Item("xLocEmi"))
    End If
    ' The UF is appended even when the NFS-e row is missing, giving text like "- - SP".
    If lRowEmiNFSe IsNot Nothing Then
      lTexto &= String.Format(" - {0}", lRowEmiNFSe.Item("UF"))
    End If
    lCelula.AddElement(New Paragraph(lTexto, fFontArial7))

    lTexto = "-"
    If lRowNFSe IsNot Nothing Then
      ' Only "2" selects the national generator text; any other value prints option 1.
      If lRowNFSe.Item("ambGer") = "2" Then
        lTexto = "Ambiente Gerador: 2 - Sefin Nacional NFS-e"
      Else
        lTexto = "Ambiente Gerador: 1 - Sistema Próprio do Município"
      End If
    End If
    lCelula.AddElement(New Paragraph(lTexto, fFontArial6))

    ' This line reads the infDPS table directly without a Nothing check, so a missing table or row
    ' throws, and Processar reports it under "Montando cabeçalho".
    If fDS.Tables("infDPS").Rows(0).Item("tpAmb") = "1" Then
      lTexto = "Tipo de Ambiente: 1 - Produção"
    Else
      lTexto = "Tipo de Ambiente: 2 - Homologação"
    End If
    lCelula.AddElement(New Paragraph(lTexto, fFontArial6))

    lTabelaCabecalhoSecund.AddCell(lCelula)

    'TABELA PRIMEIRA COLUNA
    lTabelaCabecalho.AddCell(lTabelaCabecalhoFirst)

    'TABELA SEGUNDA COLUNA
    lTabelaCabecalho.AddCell(lTabelaCabecalhoTitle)

    'TABELA TERCEIRA COLUNA
    lTabelaCabecalho.AddCell(lTabelaCabecalhoSecund)

    PDFNComFuncoes.MontaTabela(lTabelaTituloLink, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)
    ' The outer single cell holds the whole three-column table, so the header is drawn as one
    ' full-width block.
    PDFNComFuncoes.CriarCelulaLimpa(lCelula, 13, 0, 0, 0, 0, 4, 0)
    lCelula.AddElement(lTabelaCabecalho)
    PDFNComFuncoes.MontaTabela(lTabelaTituloLink, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)
    lTabelaTituloLink.AddCell(lCelula)

    Return lTabelaTituloLink
  End Function
  ''' <summary>
  ''' Builds the NFS-e identification block. The left three-quarter cell stacks four inner tables:
  ''' access key; NFS-e number, competence and processing time; DPS number, series and emission
  ''' time; and emitter, status and purpose. The right quarter holds the QR code and its notice, and
  ''' the whole block is wrapped in a full-width single-cell table, as the header is.
  ''' </summary>
  Function DadosNFSe() As PdfPTable
    Dim lTabelaDadosNFSe As PdfPTable = Nothing
    Dim lTabelaDadosNFSeFirst As PdfPTable = Nothing
    Dim lTabelaDadosNFSeSecund As PdfPTable = Nothing
    Dim lTabelaDadosNFSeThird As PdfPTable = Nothing
    Dim lTabelaDadosNFSeTitleCodes As PdfPTable = Nothing
    Dim lTabelaDadosNFSeFinal As PdfPTable = Nothing
    Dim lParagraph As Paragraph = Nothing
    Dim lCelulaInternaFirst As PdfPCell = Nothing
    Dim lTexto As String

    Dim lRowNFSe As DataRow = PDFNComFuncoes.PegarRowFilho("NFSe", "infNFSe", fDS)
    Dim lRowDPS As DataRow = PDFNComFuncoes.PegarRowFilho("DPS", "infDPS", fDS)
    Dim lRowIBSCBS As DataRow = PDFNComFuncoes.PegarRowFilho("infDPS", "IBSCBS", fDS)

    'TABELA SECUNDARIA
    PDFNComFuncoes.MontaTabela(lTabelaDadosNFSe, fTotalPaginaMenosMargens, {fTresColunas, fUmaColuna}, 0)

    'TABELA PRIMEIRA COLUNA
    PDFNComFuncoes.MontaTabela(lTabelaDadosNFSeFirst, fTresColunas, {fTresColunas}, 0)

    'TABELA CHAVE DE ACESSO
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 5, 0, 2, 4, 0)
    lParagraph = New Paragraph(9)
    lParagraph.Add(New Chunk("CHAVE DE ACESSO DA NFS-E", fFontArial6Bold))

    lCelulaInternaFirst.AddElement(lParagraph)

    lParagraph = New Paragraph(9)
    lTexto = "-"
    If lRowNFSe IsNot Nothing Then
      ' Mid from position 4 drops the first three characters of the Id attribute and keeps the
      ' rest as the displayed key.
      lTexto = Mid(lRowNFSe.Item("ID"), 4)
    End If

    lParagraph.Add(New Chunk(lTexto, fFontArial7))
    lCelulaInternaFirst.AddElement(lParagraph)
    lTabelaDadosNFSeFirst.AddCell(lCelulaInternaFirst)

    'TABELA SEGUNDA LINHA
    PDFNComFuncoes.MontaTabela(lTabelaDadosNFSeSecund, fTresColunas, {fUmaColuna, fUmaColuna, fUmaColuna}, 0)

    'TABELA NÚMERO NFS-e
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 5, 0, 2, 4, 0)
    lParagraph = New Paragraph(9)
    lParagraph.Add(New Chunk("NÚMERO DA NFS-E", fFontArial6Bold))

    lCelulaInternaFirst.AddElement(lParagraph)

    lParagraph = New Paragraph(9)
    lTexto = "-"
    If lRowNFSe IsNot Nothing Then
      lTexto = lRowNFSe.Item("nNFSe")
    End If

    lParagraph.Add(New Chunk(lTexto, fFontArial7))
    lCelulaInternaFirst.AddElement(lParagraph)
    lTabelaDadosNFSeSecund.AddCell(lCelulaInternaFirst)

    'TABELA SEGUNDA COLUNA
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 5, 0, 2, 4, 0)
    lParagraph = New Paragraph(9)
    lParagraph.Add(New Chunk("COMPETÊNCIA DA NFS-E", fFontArial6Bold))

    lCelulaInternaFirst.AddElement(lParagraph)

    lParagraph = New Paragraph(9)
    lTexto = "-"
    If lRowNFSe IsNot Nothing Then
      lTexto = CDate(lRowDPS.Item("dCompet")).ToString("dd/MM/yyyy")
    End If

    lParagraph.Add(New Chunk(lTexto, fFontArial7))
    lCelulaInternaFirst.AddElement(lParagraph)
    lTabelaDadosNFSeSecund.AddCell(lCelulaInternaFirst)

    'TABELA TERCEIRA COLUNA
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 5, 0, 2, 4, 0)
    lParagraph = New Paragraph(9)
    lParagraph.Add(New Chunk("DATA E HORA DA EMISSÃO DA NFS-E", fFontArial6Bold))

    lCelulaInternaFirst.AddElement(lParagraph)

    lParagraph = New Paragraph(9)
    lTexto = "-"
    If lRowNFSe IsNot Nothing Then
      ' dhProc is parsed by CDate and printed as day/month/year with a 24-hour time.
      lTexto = CDate(lRowNFSe.Item("dhProc")).ToString("dd/MM/yyyy HH:mm:ss")
    End If

    lParagraph.Add(New Chunk(lTexto, fFontArial7))
    lCelulaInternaFirst.AddElement(lParagraph)
    lTabelaDadosNFSeSecund.AddCell(lCelulaInternaFirst)

    'TABELA TERCEIRA LINHA
    PDFNComFuncoes.MontaTabela(lTabelaDadosNFSeThird, fTresColunas, {fUmaColuna, fUmaColuna, fUmaColuna}, 0)

    'TABELA NÚMERO DPS
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 5, 0, 2, 4, 0)
    lParagraph = New Paragraph(9)
    lParagraph.Add(New Chunk("NÚMERO DA DPS", fFontArial6Bold))

    lCelulaInternaFirst.AddElement(lParagraph)

    lParagraph = New Paragraph(9)
    lTexto = "-"
    If lRowDPS IsNot Nothing Then
      lTexto = lRowDPS.Item("nDPS")
    End If

    lParagraph.Add(New Chunk(lTexto, fFontArial7))
    lCelulaInternaFirst.AddElement(lParagraph)
    lTabelaDadosNFSeThird.AddCell(lCelulaInternaFirst)

    'TABELA SÉRIE DPS
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 5, 0, 2, 4, 0)
    lParagraph = New Paragraph(9)
    lParagraph.Add(New Chunk("SÉRIE DA DPS", fFontArial6Bold))

    lCelulaInternaFirst.AddElement(lParagraph)

    lParagraph = New Paragraph(9)
    lTexto = "-"
    If lRowDPS IsNot Nothing Then
      lTexto = lRowDPS.Item("serie")
    End If

    lParagraph.Add(New Chunk(lTexto, fFontArial7))
    lCelulaInternaFirst.AddElement(lParagraph)
    lTabelaDadosNFSeThird.AddCell(lCelulaInternaFirst)

    'TABELA DATA HORA EMISSÃO DPS
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 5, 0, 2, 4, 0)
    lParagraph = New Paragraph(9)
    lParagraph.Add(New Chunk("DATA E HORA DA EMISSÃO DA DPS", fFontArial6Bold))

    lCelulaInternaFirst.AddElement(lParagraph)

    lParagraph = New Paragraph(9)
    lTexto = "-"
    If lRowDPS IsNot Nothing Then
      lTexto = CDate(lRowDPS.Item("dhEmi")).ToString("dd/MM/yyyy HH:mm:ss")
    End If

    lParagraph.Add(New Chunk(lTexto, fFontArial7))
    lCelulaInternaFirst.AddElement(lParagraph)
    lTabelaDadosNFSeThird.AddCell(lCelulaInternaFirst)

    'TABELAS DE CÓDIDOS
    PDFNComFuncoes.MontaTabela(lTabelaDadosNFSeTitleCodes, fTresColunas, {fUmaColuna, fUmaColuna, fUmaColuna}, 0)

    'TABELA EMITENTE NFS-E
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 5, 0, 5, 4, 0)
    lParagraph = New Paragraph(9)
    lParagraph.Add(New Chunk("EMITENTE DA NFS-e", fFontArial7Bold))

    lCelulaInternaFirst.AddElement(lParagraph)

    lParagraph = New Paragraph(9)
    lTexto = "-"
    If lRowDPS IsNot Nothing Then
      ' Only codes 1 to 3 are mapped; any other value keeps "-".
      Select Case lRowDPS.Item("tpEmit")
        Case 1
          lTexto = "1 - Prestador"
        Case 2
          lTexto = "2 - Tomador"
        Case 3
          lTexto = "3 - Intermediário"
      End Select
    End If
    lParagraph.Add(New Chunk(lTexto, fFontArial7))
    lCelulaInternaFirst.AddElement(lParagraph)
    ' Only the emitter cell gets the gray background.
    lCelulaInternaFirst.BackgroundColor = New BaseColor(230, 230, 230)
    lTabelaDadosNFSeTitleCodes.AddCell(lCelulaInternaFirst)

    'TABELA SITUAÇÃO DA NFS-E
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 5, 0, 5, 4, 0)
    lParagraph = New Paragraph(9)
    lParagraph.Add(New Chunk("SITUAÇÃO DA NFS-e", fFontArial6Bold))

    lCelulaInternaFirst.AddElement(lParagraph)

    lParagraph = New Paragraph(9)
    lTexto = "-"
    If lRowNFSe IsNot Nothing Then
      ' Status codes other than 100, 102, 103 and 107 leave "-".
      Select Case lRowNFSe.Item("cStat")
        Case 100
          lTexto = "100 - NFS-e Gerada"
        Case 102
          lTexto = "102 - NFS-e de Decisão Judicial ou Administrativa"
        Case 103
          lTexto = "103 - NFS-e Avulsa"
        Case 107
          lTexto = "107 - NFS-e MEI"
      End Select
    End If

    lParagraph.Add(New Chunk(lTexto, fFontArial7))
    lCelulaInternaFirst.AddElement(lParagraph)
    lTabelaDadosNFSeTitleCodes.AddCell(lCelulaInternaFirst)

    'TABELA FINALIDADE DA NFS-E
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 5, 0, 5, 4, 0)
    lParagraph = New Paragraph(9)
    lParagraph.Add(New Chunk("FINALIDADE", fFontArial6Bold))

    lCelulaInternaFirst.AddElement(lParagraph)

    lParagraph = New Paragraph(9)

    lTexto = "-"
    If lRowIBSCBS IsNot Nothing Then
      ' Only finNFSe 0 is mapped; other values, or a missing IBSCBS row, print "-".
      If lRowIBSCBS.Item("finNFSe") = 0 Then
        lTexto = "0 - NFS-e regular"
      End If
    End If

    lParagraph.Add(New Chunk(lTexto, fFontArial7))
    lCelulaInternaFirst.AddElement(lParagraph)

    lTabelaDadosNFSeTitleCodes.AddCell(lCelulaInternaFirst)
    'ADICIONANDO TODAS AS TABELAS NA CÉLULA DA PRIMEIRA COLUNA
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 0, 0, 0, 4, 0)
    lCelulaInternaFirst.AddElement(lTabelaDadosNFSeFirst)
    lCelulaInternaFirst.AddElement(lTabelaDadosNFSeSecund)
    lCelulaInternaFirst.AddElement(lTabelaDadosNFSeThird)
    lCelulaInternaFirst.AddElement(lTabelaDadosNFSeTitleCodes)

    'TABELA PRINCIPAL
    lTabelaDadosNFSe.AddCell(lCelulaInternaFirst)
    'TABELA SEGUNDA COLUNA
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 0, 0, 0, 0, 0, 5, 1)
    If lRowNFSe IsNot Nothing Then
      ' The QR content is a query string with tpc=1 and the same trimmed key shown above, read
      ' directly from the infNFSe table.
      lTexto = String.Format("?tpc=1&chave={0}", Mid(fDS.Tables("infNFSe").Rows(0).Item("Id"), 4))
      Dim lQrCode As Image = ImagemPDF(New MessagingToolkit.Barcode.BarcodeEncoder().Encode(MessagingToolkit.Barcode.BarcodeFormat.QRCode, lTexto), ImageFormat.Png)
      ' The QR image is forced to 50x50 points.
      lQrCode.ScaleAbsolute(50, 50)
      lQrCode.Alignment = Element.ALIGN_CENTER
      lCelulaInternaFirst.AddElement(lQrCode)
    End If

    lParagraph = New Paragraph(9)
    lParagraph.Add(New Chunk("A autenticidade desta NFS-e pode ser verificada pela leitura deste código QR ou pela consulta da chave de acesso no portal nacional da NFS-e", fFontArial6))
    lParagraph.IndentationLeft = 5
    ' A negative SpacingBefore pulls the notice up closer to the QR code.
    lParagraph.SpacingBefore = -3
    lCelulaInternaFirst.AddElement(lParagraph)
    lTabelaDadosNFSe.AddCell(lCelulaInternaFirst)

    '###
    ' cria tabela final
    '###
    PDFNComFuncoes.CriarCelulaLimpa(lCelulaInternaFirst, 13, 0, 0, 0, 0, 4, 0)
    lCelulaInternaFirst.AddElement(lTabelaDadosNFSe)
    PDFNComFuncoes.MontaTabela(lTabelaDadosNFSeFinal, fTotalPaginaMenosMargens, {fTotalPaginaMenosMargens}, 0)
    lTabelaDadosNFSeFinal.AddCell(lCelulaInternaFirst)

    Return lTabelaDadosNFSeFinal
  End Function
End Class
