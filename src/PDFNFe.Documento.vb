Imports System.IO
Imports System.Xml
Imports CentralDranolix.Net
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports MessagingToolkit.Barcode

' The entry points of the DANFE that NFE.Distribuicao.vb and NFE.CartaCorrecao.vb call (New,
' Processar, ProcessarCCe, Dispose) and the sections the drawers of the other parts leave out: stub,
' header, recipient, delivery, invoices, items, additional data and the correction letter page.
Partial Public Class PDFNFe

    Private fPDF As Document
    Private fs As FileStream
    Private fArquivo As String
    Private fChave As String
    Private fProtocolo As String
    Private fStatusCancelar As Integer
    Private fLogo As Drawing.Image
    Private fTopoItens As Single
    Private fPrimeiraLinhaItens As Single
    ''' <summary>
    ''' Watermarks stamped over every page when the document is closed (homologation, cancelled,
    ''' denied).
    ''' </summary>
    Private fMarcas As New List(Of String)
    ''' <summary>
    ''' Where each page's "FOLHA n/total" goes; the total is known only once the document is closed.
    ''' </summary>
    Private fFolhas As New List(Of Single())

    Public Sub New(byCommander As Commander, byDb As Connection)
        fCommander = byCommander
        fDb = byDb
        ' The sections are 195 mm wide, centred on the A4 sheet.
        fMargemEsquerda = Utilities.MillimetersToPoints(7.5)
    End Sub

    Public Sub Processar(ByVal byArquivo As String, ByVal byCaminhoSchema As String, ByVal byXML As String, ByVal byXMLProt As String, ByVal byPastaLogo As String, ByVal byFilial As Integer, ByVal byStatusCancelar As Integer, Optional ByVal byVisualizacaoDanfeTerceiros As Boolean = False)
        fArquivo = byArquivo
        fFilial = byFilial
        fStatusCancelar = byStatusCancelar
        Try
            CarregaNFe(byCaminhoSchema, byXML, byXMLProt)

            ' A normal emission is valid only with its authorisation; the contingency forms
            ' (tpEmis other than 1) print before it.
            If fProtocolo = "" And ValNull(fDS.Tables("ide").Rows(0)("tpEmis"), "1") = "1" Then
                Throw New Exception("Protocolo de autorização não encontrado para a chave [" & fChave & "].")
            End If

            ' A third party's DANFE must not carry this branch's logo.
            fLogo = Nothing
            If Not byVisualizacaoDanfeTerceiros Then fLogo = CarregaLogo(byPastaLogo)
            If fStatusCancelar = 3 Or fStatusCancelar = 4 Then fMarcas.Add("CANCELADA")

            CarregaConfiguracoesProduto(fFilial)
            NovoDocumento()

            Canhoto()
            Cabecalho()
            Destinatario()
            Entrega()
            Fatura()
            Imposto()
            Transportadora()
            ' Fixed at the foot of the first page, so it is drawn before the items can turn the page.
            DadosAdicionais()
            Itens()

            FechaDocumento()
        Catch
            Dispose()
            If File.Exists(fArquivo & ".tmp") Then File.Delete(fArquivo & ".tmp")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' One A4 page for the registered correction letter: the note it corrects, the event and its
    ''' registration, the correction text and the conditions of use. byXMLCCe is the procEventoNFe.
    ''' </summary>
    Public Sub ProcessarCCe(byArquivo As String, byCaminhoSchema As String, byXML As String, byXMLCCe As String)
        fArquivo = byArquivo
        Try
            CarregaNFe(byCaminhoSchema, byXML, "")

            Dim lCorrecao As String = BuscaDadoByTag(byXMLCCe, "evento/infEvento", "xCorrecao", 0)
            If lCorrecao = "" Then Throw New Exception("XML sem Carta de Correção (xCorrecao) para a chave [" & fChave & "].")

            NovoDocumento()
            Dim lIde As DataRow = fDS.Tables("ide").Rows(0)
            Dim lTopo As Single = fY
            Dim lAltura As Single = 62

            ' Issuer on the left, title and the key's barcode on the right.
            fY = lTopo - lAltura
            fX = fMargemEsquerda
            fCampoComprimento = Utilities.MillimetersToPoints(127)
            PDFRetangulo(fX, fY, fCampoComprimento, lAltura)
            PDFTexto(fX + 2, lTopo - 6, FontFactory.HELVETICA, 4, 0, 0, "EMITENTE")
            PDFParagrafo(fX + 4, lTopo - 22, fCampoComprimento - 8, 14, 0, FontFactory.HELVETICA, 9, 0, 1, ValNull(fDS.Tables("emit").Rows(0)("xNome"), ""), 1.1, True)
            PDFParagrafo(fX + 4, fY + 4, fCampoComprimento - 8, lAltura - 28, 0, FontFactory.HELVETICA, 7, 0, 0, EnderecoEmitente(True), 1.2, True)
            fX = fX + fCampoComprimento
            fCampoComprimento = Utilities.MillimetersToPoints(68)
            PDFRetangulo(fX, fY, fCampoComprimento, lAltura)
            PDFTexto(fX + fCampoComprimento / 2, lTopo - 14, FontFactory.HELVETICA, 10, 1, 1, "CARTA DE CORREÇÃO ELETRÔNICA")
            CodigoBarras(fX, fY + 6, fCampoComprimento)

            fY = fY - 18
            fX = fMargemEsquerda
            PDFCampo("CHAVE DE ACESSO", ChaveFormatada(), 127)
            PDFCampo("NÚMERO / SÉRIE", NumeroNota() & " / " & SerieNota(), 34, 1)
            PDFCampo("DATA DA EMISSÃO", DataXml(lIde("dhEmi"), "dd/MM/yyyy"), 34, 1)
            fY = fY - 18
            fX = fMargemEsquerda
            PDFCampo("DESTINATÁRIO", ValNull(fDS.Tables("dest").Rows(0)("xNome"), ""), 127)
            PDFCampo("CNPJ / CPF", Documento(fDS.Tables("dest").Rows(0)), 68, 1)

            fY = fY - 12
            PDFTexto(fMargemEsquerda + 2, fY, FontFactory.HELVETICA, 7, 0, 0, "EVENTO")
            fY = fY - 21
            fX = fMargemEsquerda
            PDFCampo("ÓRGÃO", BuscaDadoByTag(byXMLCCe, "evento/infEvento", "cOrgao", 0), 20, 1)
            PDFCampo("TIPO DO EVENTO", BuscaDadoByTag(byXMLCCe, "evento/infEvento", "tpEvento", 0) & " - " & BuscaDadoByTag(byXMLCCe, "evento/infEvento", "descEvento", 0), 55)
            PDFCampo("SEQUÊNCIA", BuscaDadoByTag(byXMLCCe, "evento/infEvento", "nSeqEvento", 0), 20, 1)
            PDFCampo("DATA / HORA DO EVENTO", DataXml(BuscaDadoByTag(byXMLCCe, "evento/infEvento", "dhEvento", 0), "dd/MM/yyyy HH:mm:ss"), 50, 1)
            PDFCampo("TIPO DE AMBIENTE", If(BuscaDadoByTag(byXMLCCe, "evento/infEvento", "tpAmb", 0) = "1", "1 - PRODUÇÃO", "2 - HOMOLOGAÇÃO"), 50, 1)
            fY = fY - 18
            fX = fMargemEsquerda
            PDFCampo("PROTOCOLO DE REGISTRO", BuscaDadoByTag(byXMLCCe, "retEvento/infEvento", "nProt", 0), 45, 1)
            PDFCampo("DATA / HORA DO REGISTRO", DataXml(BuscaDadoByTag(byXMLCCe, "retEvento/infEvento", "dhRegEvento", 0), "dd/MM/yyyy HH:mm:ss"), 50, 1)
            PDFCampo("SITUAÇÃO", BuscaDadoByTag(byXMLCCe, "retEvento/infEvento", "cStat", 0) & " - " & BuscaDadoByTag(byXMLCCe, "retEvento/infEvento", "xMotivo", 0), 100)

            Dim lAlturaTexto As Single = 220
            fY = fY - 12
            PDFTexto(fMargemEsquerda + 2, fY, FontFactory.HELVETICA, 7, 0, 0, "CORREÇÃO")
            fY = fY - 3 - lAlturaTexto
            PDFRetangulo(fMargemEsquerda, fY, Utilities.MillimetersToPoints(195), lAlturaTexto)
            PDFParagrafo(fMargemEsquerda + 4, fY + 4, Utilities.MillimetersToPoints(195) - 8, lAlturaTexto - 8, 0, FontFactory.HELVETICA, 9, 0, 0, lCorrecao, 1.3, True)

            lAlturaTexto = 80
            fY = fY - 12
            PDFTexto(fMargemEsquerda + 2, fY, FontFactory.HELVETICA, 7, 0, 0, "CONDIÇÕES DE USO")
            fY = fY - 3 - lAlturaTexto
            PDFRetangulo(fMargemEsquerda, fY, Utilities.MillimetersToPoints(195), lAlturaTexto)
            PDFParagrafo(fMargemEsquerda + 4, fY + 4, Utilities.MillimetersToPoints(195) - 8, lAlturaTexto - 8, 0, FontFactory.HELVETICA, 7, 0, 0, BuscaDadoByTag(byXMLCCe, "evento/infEvento", "xCondUso", 0), 1.2, True)

            FechaDocumento()
        Catch
            Dispose()
            If File.Exists(fArquivo & ".tmp") Then File.Delete(fArquivo & ".tmp")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Errors are swallowed, as the callers dispose in their own Try blocks.
    ''' </summary>
    Public Sub Dispose()
        Try
            If fPDF IsNot Nothing Then fPDF.Close()
        Catch ex As Exception
        End Try
        Try
            If fs IsNot Nothing Then fs.Close()
            If fLogo IsNot Nothing Then fLogo.Dispose()
        Catch ex As Exception
        End Try
    End Sub

#Region "Carga"

    ''' <summary>
    ''' byXML may be the NFe or the whole nfeProc. The DataSet is shaped by the NFe schema of the
    ''' note's version (tables exist even when the note omits them), so only the NFe goes in; a
    ''' protNFe inside the nfeProc serves when no protocol is given.
    ''' </summary>
    Private Sub CarregaNFe(ByVal byCaminhoSchema As String, ByVal byXML As String, ByVal byXMLProt As String)
        Dim lXml As New XmlDocument
        lXml.LoadXml(byXML)
        If lXml.GetElementsByTagName("NFe").Count = 0 Then Throw New Exception("XML sem NF-e.")
        Dim lNFe As XmlElement = lXml.GetElementsByTagName("NFe")(0)
        If Trim(byXMLProt) = "" And lXml.GetElementsByTagName("protNFe").Count > 0 Then byXMLProt = lXml.GetElementsByTagName("protNFe")(0).OuterXml

        Dim lInfNFe As XmlElement = lNFe.GetElementsByTagName("infNFe")(0)
        fVersao = lInfNFe.GetAttribute("versao")
        fChave = SoNumeros(lInfNFe.GetAttribute("Id"))

        fDS = New DataSet
        fDS.ReadXmlSchema(byCaminhoSchema & "\nfe_v" & fVersao & ".xsd")
        fDS.ReadXml(XmlReader.Create(New StringReader(lNFe.OuterXml)))

        fMarcas.Clear()
        If ValNull(fDS.Tables("ide").Rows(0)("tpAmb"), "") = "2" Then fMarcas.Add("SEM VALOR FISCAL")

        ' Only this key's protocol counts; a denial (110, 301-303) carries a protocol too.
        fProtocolo = ""
        If Trim(byXMLProt) <> "" Then
            Dim lProt As New XmlDocument
            lProt.LoadXml(byXMLProt)
            For Each lInfProt As XmlElement In lProt.GetElementsByTagName("infProt")
                If lInfProt("chNFe") IsNot Nothing AndAlso lInfProt("chNFe").InnerText = fChave AndAlso lInfProt("nProt") IsNot Nothing Then
                    fProtocolo = lInfProt("nProt").InnerText & " - " & DataXml(lInfProt("dhRecbto").InnerText, "dd/MM/yyyy HH:mm:ss")
                    If {"110", "301", "302", "303"}.Contains(lInfProt("cStat").InnerText) Then fMarcas.Add("DENEGADA")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The branch's stored logo first, as the label does, then the logo file the caller names.
    ''' </summary>
    Private Function CarregaLogo(ByVal byPastaLogo As String) As Drawing.Image
        If fFilial > 0 Then
            Dim lFilial As New Recordset
            lFilial.Open("SELECT NFeLogotipoBase64 FROM CRP0001..Filial WHERE Codigo = " & fFilial, fDb, True)
            If Not lFilial.EOF AndAlso fCommander.ValNull(lFilial.Fields("NFeLogotipoBase64"), "") <> "" Then
                Return Drawing.Image.FromStream(New MemoryStream(Convert.FromBase64String(lFilial.Fields("NFeLogotipoBase64"))))
            End If
        End If
        If byPastaLogo <> "" AndAlso File.Exists(byPastaLogo) Then Return Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(byPastaLogo)))
        Return Nothing
    End Function

#End Region

#Region "Documento"

    ''' <summary>
    ''' The pages go to a ".tmp" file; FechaDocumento stamps it into the final file.
    ''' </summary>
    Private Sub NovoDocumento()
        If File.Exists(fArquivo) Then File.Delete(fArquivo)
        fs = New FileStream(fArquivo & ".tmp", FileMode.Create)
        fPDF = New Document(PageSize.A4, 0, 0, 0, 0)
        fPDFWriter = PdfWriter.GetInstance(fPDF, fs)
        fPDF.Open()
        fFolhas.Clear()
        fPaginas = 1
        fY = fPDF.PageSize.Height - Utilities.MillimetersToPoints(5)
    End Sub

    ''' <summary>
    ''' Adds over the drawn pages what needs the page count or lies over everything: "FOLHA n/total"
    ''' in each page's DANFE box and the watermarks.
    ''' </summary>
    Private Sub FechaDocumento()
        fPDF.Close()
        fs.Close()

        Dim lLeitor As New PdfReader(fArquivo & ".tmp")
        Using lArquivo As New FileStream(fArquivo, FileMode.Create, FileAccess.Write, FileShare.None)
            Using lStamper As New PdfStamper(lLeitor, lArquivo)
                Dim lFonte As iTextSharp.text.Font = FontFactory.GetFont(FontFactory.HELVETICA, 7, iTextSharp.text.Font.BOLD)
                Dim lTransparencia As New PdfGState With {.FillOpacity = 0.25F}
                For i As Integer = 1 To lLeitor.NumberOfPages
                    Dim lConteudo As PdfContentByte = lStamper.GetOverContent(i)
                    lConteudo.BeginText()
                    lConteudo.SetFontAndSize(lFonte.BaseFont, 7)
                    If i <= fFolhas.Count Then lConteudo.ShowTextAligned(Element.ALIGN_CENTER, "FOLHA " & i & "/" & lLeitor.NumberOfPages, fFolhas(i - 1)(0), fFolhas(i - 1)(1), 0)
                    lConteudo.EndText()

                    For lMarca As Integer = 0 To fMarcas.Count - 1
                        lConteudo.SaveState()
                        lConteudo.SetGState(lTransparencia)
                        lConteudo.BeginText()
                        lConteudo.SetFontAndSize(lFonte.BaseFont, 60)
                        lConteudo.SetGrayFill(0.3F)
                        lConteudo.ShowTextAligned(Element.ALIGN_CENTER, fMarcas(lMarca), lLeitor.GetPageSize(i).Width / 2 + lMarca * 60, lLeitor.GetPageSize(i).Height / 2 - lMarca * 60, 45)
                        lConteudo.EndText()
                        lConteudo.RestoreState()
                    Next
                Next
            End Using
        End Using
        lLeitor.Close()
        File.Delete(fArquivo & ".tmp")
    End Sub

    ''' <summary>
    ''' Pages after the first repeat the header and the item titles; ItensLinhas draws their column
    ''' lines row by row.
    ''' </summary>
    Private Sub NovaPagina()
        FimPaginaItens()
        fPDF.NewPage()
        fPaginas = fPaginas + 1
        fY = fPDF.PageSize.Height - Utilities.MillimetersToPoints(5)
        Cabecalho()
        CabecalhoItens()
    End Sub

#End Region

#Region "Seções"

    ''' <summary>
    ''' The receipt stub at the top of the first page, cut off along the dotted line.
    ''' </summary>
    Private Sub Canhoto()
        Dim lDest As DataRow = fDS.Tables("dest").Rows(0)
        Dim lTexto As String = "RECEBEMOS DE " & ValNull(fDS.Tables("emit").Rows(0)("xNome"), "") & " OS PRODUTOS E/OU SERVIÇOS CONSTANTES DA NOTA FISCAL ELETRÔNICA INDICADA AO LADO. " &
            "EMISSÃO: " & DataXml(fDS.Tables("ide").Rows(0)("dhEmi"), "dd/MM/yyyy") & "  VALOR TOTAL: R$ " & Numero(fDS.Tables("ICMSTot").Rows(0)("vNF"), "###,###,##0.00") &
            "  DESTINATÁRIO: " & ValNull(lDest("xNome"), "") & " - " & EnderecoDestinatario()

        fX = fMargemEsquerda
        fY = fY - 22
        fCampoComprimento = Utilities.MillimetersToPoints(160)
        PDFRetangulo(fX, fY, fCampoComprimento, 22)
        PDFParagrafo(fX + 2, fY + 1, fCampoComprimento - 4, 20, 0, FontFactory.HELVETICA, 6, 0, 0, lTexto, 1.1, True)

        ' The number box spans both rows of the stub.
        Dim lNumeroX As Single = fX + fCampoComprimento
        Dim lNumeroW As Single = Utilities.MillimetersToPoints(35)
        PDFRetangulo(lNumeroX, fY - 18, lNumeroW, 40)
        PDFTexto(lNumeroX + lNumeroW / 2, fY + 10, FontFactory.HELVETICA, 10, 1, 1, "NF-e")
        PDFTexto(lNumeroX + lNumeroW / 2, fY, FontFactory.HELVETICA, 8, 1, 1, "Nº " & NumeroNota())
        PDFTexto(lNumeroX + lNumeroW / 2, fY - 10, FontFactory.HELVETICA, 8, 1, 1, "SÉRIE " & SerieNota())

        fY = fY - 18
        fX = fMargemEsquerda
        PDFCampo("DATA DE RECEBIMENTO", "", 40)
        PDFCampo("IDENTIFICAÇÃO E ASSINATURA DO RECEBEDOR", "", 120)

        fY = fY - 6
        PDFLinha(fMargemEsquerda, fY, fMargemEsquerda + Utilities.MillimetersToPoints(195), , True)
        fY = fY - 6
    End Sub

    ''' <summary>
    ''' Issuer, DANFE box and access key, then the nature, protocol and registration rows. Every page
    ''' starts with it.
    ''' </summary>
    Private Sub Cabecalho()
        Dim lEmit As DataRow = fDS.Tables("emit").Rows(0)
        Dim lTopo As Single = fY
        Dim lAltura As Single = 88

        fY = lTopo - lAltura
        fX = fMargemEsquerda

        ' Issuer: logo on the left when there is one, name and address beside it.
        fCampoComprimento = Utilities.MillimetersToPoints(80)
        PDFRetangulo(fX, fY, fCampoComprimento, lAltura)
        PDFTexto(fX + 2, lTopo - 6, FontFactory.HELVETICA, 4, 0, 0, "IDENTIFICAÇÃO DO EMITENTE")
        Dim lTextoX As Single = fX + 4
        If fLogo IsNot Nothing Then
            ' The image comes in at one point per pixel; the scale fits it into a 64-point square.
            Dim lEscala As Single = Math.Min(64 / fLogo.Width, 64 / fLogo.Height)
            PDFImagem(fX + 4, fY + (lAltura - 6 - fLogo.Height * lEscala) / 2, fLogo, CInt(lEscala * 100))
            lTextoX = fX + 72
        End If
        Dim lTextoW As Single = fX + fCampoComprimento - 4 - lTextoX
        PDFParagrafo(lTextoX, lTopo - 40, lTextoW, 30, 0, FontFactory.HELVETICA, 9, 1, 1, ValNull(lEmit("xNome"), ""), 1.1, True)
        PDFParagrafo(lTextoX, fY + 4, lTextoW, lAltura - 46, 0, FontFactory.HELVETICA, 7, 1, 0, EnderecoEmitente(False), 1.25, True)

        ' DANFE box; FechaDocumento writes the page number at the spot kept in fFolhas.
        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(30)
        Dim lCentro As Single = fX + fCampoComprimento / 2
        PDFRetangulo(fX, fY, fCampoComprimento, lAltura)
        PDFTexto(lCentro, lTopo - 15, FontFactory.HELVETICA, 12, 1, 1, "DANFE")
        PDFTexto(lCentro, lTopo - 23, FontFactory.HELVETICA, 6, 1, 0, "DOCUMENTO AUXILIAR DA")
        PDFTexto(lCentro, lTopo - 30, FontFactory.HELVETICA, 6, 1, 0, "NOTA FISCAL ELETRÔNICA")
        PDFTexto(fX + 6, lTopo - 41, FontFactory.HELVETICA, 6, 0, 0, "0 - ENTRADA")
        PDFTexto(fX + 6, lTopo - 49, FontFactory.HELVETICA, 6, 0, 0, "1 - SAÍDA")
        PDFRetangulo(fX + fCampoComprimento - 22, lTopo - 52, 14, 15)
        PDFTexto(fX + fCampoComprimento - 15, lTopo - 48, FontFactory.HELVETICA, 10, 1, 1, ValNull(fDS.Tables("ide").Rows(0)("tpNF"), ""))
        PDFTexto(lCentro, lTopo - 63, FontFactory.HELVETICA, 8, 1, 1, "Nº " & NumeroNota())
        PDFTexto(lCentro, lTopo - 72, FontFactory.HELVETICA, 8, 1, 1, "SÉRIE " & SerieNota())
        fFolhas.Add(New Single() {lCentro, lTopo - 82})

        ' Barcode, key and the consultation note.
        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(85)
        PDFRetangulo(fX, lTopo - 34, fCampoComprimento, 34)
        CodigoBarras(fX, lTopo - 31, fCampoComprimento)
        PDFRetangulo(fX, lTopo - 54, fCampoComprimento, 20)
        PDFTexto(fX + 2, lTopo - 40, FontFactory.HELVETICA, 4, 0, 0, "CHAVE DE ACESSO")
        PDFTexto(fX + fCampoComprimento / 2, lTopo - 50, FontFactory.HELVETICA, 8, 1, 1, ChaveFormatada())
        PDFRetangulo(fX, fY, fCampoComprimento, lAltura - 54)
        ' site centres its text 456.5 points right of fX and sets its lines at fY + 13 and fY + 4, so
        ' both are moved to centre them in this 34-point box.
        fX = fX + fCampoComprimento / 2 - 456.5
        fY = fY + 8
        site(fFilial)
        fY = fY - 8

        Dim lRotuloProtocolo As String = "PROTOCOLO DE AUTORIZAÇÃO DE USO"
        If fMarcas.Contains("DENEGADA") Then lRotuloProtocolo = "PROTOCOLO DE DENEGAÇÃO DE USO"
        fY = fY - 18
        fX = fMargemEsquerda
        PDFCampo("NATUREZA DA OPERAÇÃO", ValNull(fDS.Tables("ide").Rows(0)("natOp"), ""), 110)
        PDFCampo(lRotuloProtocolo, fProtocolo, 85, 1)
        fY = fY - 18
        fX = fMargemEsquerda
        PDFCampo("INSCRIÇÃO ESTADUAL", ValNull(lEmit("IE"), ""), 55)
        PDFCampo("INSCRIÇÃO ESTADUAL DO SUBST. TRIBUTÁRIO", ValNull(lEmit("IEST"), ""), 55)
        PDFCampo("CNPJ / CPF", Documento(lEmit), 85, 1)
    End Sub

    Private Sub Destinatario()
        Dim lDest As DataRow = fDS.Tables("dest").Rows(0)
        Dim lEnder As DataRow = Nothing
        If fDS.Tables("enderDest").Rows.Count > 0 Then lEnder = fDS.Tables("enderDest").Rows(0)
        Dim lIde As DataRow = fDS.Tables("ide").Rows(0)

        fY = fY - 12
        PDFTexto(fMargemEsquerda + 2, fY, FontFactory.HELVETICA, 7, 0, 0, "DESTINATÁRIO / REMETENTE")
        fY = fY - 21
        fX = fMargemEsquerda
        PDFCampo("NOME / RAZÃO SOCIAL", ValNull(lDest("xNome"), ""), 115)
        PDFCampo("CNPJ / CPF", Documento(lDest), 45, 1)
        PDFCampo("DATA DA EMISSÃO", DataXml(lIde("dhEmi"), "dd/MM/yyyy"), 35, 1)
        fY = fY - 18
        fX = fMargemEsquerda
        PDFCampo("ENDEREÇO", EnderecoDestinatario(), 95)
        PDFCampo("BAIRRO / DISTRITO", If(lEnder Is Nothing, "", ValNull(lEnder("xBairro"), "")), 45)
        PDFCampo("CEP", If(lEnder Is Nothing, "", Cep(lEnder("CEP"))), 20, 1)
        PDFCampo("DATA DA SAÍDA / ENTRADA", DataXml(lIde("dhSaiEnt"), "dd/MM/yyyy"), 35, 1)
        fY = fY - 18
        fX = fMargemEsquerda
        PDFCampo("MUNICÍPIO", If(lEnder Is Nothing, "", ValNull(lEnder("xMun"), "")), 80)
        PDFCampo("FONE / FAX", If(lEnder Is Nothing, "", Fone(lEnder("fone"))), 35, 1)
        PDFCampo("UF", If(lEnder Is Nothing, "", ValNull(lEnder("UF"), "")), 10, 1)
        PDFCampo("INSCRIÇÃO ESTADUAL", ValNull(lDest("IE"), ""), 35, 1)
        PDFCampo("HORA DA SAÍDA / ENTRADA", DataXml(lIde("dhSaiEnt"), "HH:mm:ss"), 35, 1)
    End Sub

    ''' <summary>
    ''' The delivery place, when the note has one.
    ''' </summary>
    Private Sub Entrega()
        If Not fDS.Tables.Contains("entrega") Then Exit Sub
        If fDS.Tables("entrega").Rows.Count = 0 Then Exit Sub
        Dim lEntrega As DataRow = fDS.Tables("entrega").Rows(0)

        fY = fY - 12
        PDFTexto(fMargemEsquerda + 2, fY, FontFactory.HELVETICA, 7, 0, 0, "INFORMAÇÕES DO LOCAL DE ENTREGA")
        fY = fY - 21
        fX = fMargemEsquerda
        PDFCampo("NOME / RAZÃO SOCIAL", ValNull(lEntrega("xNome"), ""), 115)
        PDFCampo("CNPJ / CPF", Documento(lEntrega), 45, 1)
        PDFCampo("INSCRIÇÃO ESTADUAL", ValNull(lEntrega("IE"), ""), 35, 1)
        fY = fY - 18
        fX = fMargemEsquerda
        PDFCampo("ENDEREÇO", ValNull(lEntrega("xLgr"), "") & ", " & ValNull(lEntrega("nro"), "") & If(ValNull(lEntrega("xCpl"), "") = "", "", " - " & lEntrega("xCpl")), 95)
        PDFCampo("BAIRRO / DISTRITO", ValNull(lEntrega("xBairro"), ""), 45)
        PDFCampo("CEP", Cep(lEntrega("CEP")), 20, 1)
        PDFCampo("MUNICÍPIO / UF", ValNull(lEntrega("xMun"), "") & " - " & ValNull(lEntrega("UF"), ""), 35)
    End Sub

    ''' <summary>
    ''' The instalments, six boxes a row; a bill without instalments shows its totals instead, and a
    ''' note without either leaves the block out.
    ''' </summary>
    Private Sub Fatura()
        If fDS.Tables("dup").Rows.Count = 0 And fDS.Tables("fat").Rows.Count = 0 Then Exit Sub

        fY = fY - 12
        PDFTexto(fMargemEsquerda + 2, fY, FontFactory.HELVETICA, 7, 0, 0, "FATURA / DUPLICATA")
        fY = fY - 3
        If fDS.Tables("dup").Rows.Count > 0 Then
            fCampoComprimento = Utilities.MillimetersToPoints(32.5)
            For i As Integer = 0 To fDS.Tables("dup").Rows.Count - 1
                Dim lDup As DataRow = fDS.Tables("dup").Rows(i)
                If i Mod 6 = 0 Then
                    fY = fY - 20
                    fX = fMargemEsquerda
                End If
                PDFRetangulo(fX, fY, fCampoComprimento, 20)
                PDFTexto(fX + 2, fY + 14, FontFactory.HELVETICA, 6, 0, 0, "Núm.: " & ValNull(lDup("nDup"), ""))
                PDFTexto(fX + 2, fY + 8, FontFactory.HELVETICA, 6, 0, 0, "Venc.: " & DataXml(lDup("dVenc"), "dd/MM/yyyy"))
                PDFTexto(fX + 2, fY + 2, FontFactory.HELVETICA, 6, 0, 1, "Valor: R$ " & Numero(lDup("vDup"), "###,###,##0.00"))
                fX = fX + fCampoComprimento
            Next
        Else
            Dim lFat As DataRow = fDS.Tables("fat").Rows(0)
            fY = fY - 18
            fX = fMargemEsquerda
            PDFCampo("NÚMERO DA FATURA", ValNull(lFat("nFat"), ""), 48.75)
            PDFCampo("VALOR ORIGINAL", Numero(lFat("vOrig"), "###,###,##0.00"), 48.75, 2)
            PDFCampo("VALOR DO DESCONTO", Numero(lFat("vDesc"), "###,###,##0.00"), 48.75, 2)
            PDFCampo("VALOR LÍQUIDO", Numero(lFat("vLiq"), "###,###,##0.00"), 48.75, 2)
        End If
    End Sub

    ''' <summary>
    ''' Complementary information and the box reserved to the tax office, at the foot of the first
    ''' page, below the item grid (which ends at 114 - fAumentarItens).
    ''' </summary>
    Private Sub DadosAdicionais()
        Dim lTexto As String = ""
        If fDS.Tables("infAdic").Rows.Count > 0 Then
            Dim lInfAdic As DataRow = fDS.Tables("infAdic").Rows(0)
            If ValNull(lInfAdic("infAdFisco"), "") <> "" Then lTexto = "Inf. Fisco: " & lInfAdic("infAdFisco") & vbLf
            If ValNull(lInfAdic("infCpl"), "") <> "" Then lTexto = lTexto & "Inf. Contribuinte: " & lInfAdic("infCpl")
        End If

        Dim lTitulo As Single = 114 - fAumentarItens - 10
        Dim lBase As Single = Utilities.MillimetersToPoints(5)
        Dim lAltura As Single = lTitulo - 3 - lBase
        PDFTexto(fMargemEsquerda + 2, lTitulo, FontFactory.HELVETICA, 7, 0, 0, "DADOS ADICIONAIS")
        fX = fMargemEsquerda
        fCampoComprimento = Utilities.MillimetersToPoints(130)
        PDFRetangulo(fX, lBase, fCampoComprimento, lAltura)
        PDFTexto(fX + 2, lBase + lAltura - 5, FontFactory.HELVETICA, 4, 0, 0, "INFORMAÇÕES COMPLEMENTARES")
        ' ColumnText drops what does not fit the box.
        PDFParagrafo(fX + 2, lBase + 2, fCampoComprimento - 4, lAltura - 9, 0, FontFactory.HELVETICA, 6, 0, 0, Replace(lTexto, " ** ", vbLf), 1.2, True)
        fX = fX + fCampoComprimento
        fCampoComprimento = Utilities.MillimetersToPoints(65)
        PDFRetangulo(fX, lBase, fCampoComprimento, lAltura)
        PDFTexto(fX + 2, lBase + lAltura - 5, FontFactory.HELVETICA, 4, 0, 0, "RESERVADO AO FISCO")
    End Sub

    ''' <summary>
    ''' Item title, column headings and fTopoItens (top of the grid). Leaves fY on the first row.
    ''' On the first page the grid down to 114 - fAumentarItens is drawn whole here.
    ''' </summary>
    Private Sub CabecalhoItens()
        Dim lLargura As Single = Utilities.MillimetersToPoints(195)

        fY = fY - 12
        fX = fMargemEsquerda
        PDFTexto(fX + 2, fY, FontFactory.HELVETICA, 7, 0, 0, "DADOS DOS PRODUTOS / SERVIÇOS")
        fTopoItens = fY - 3
        Dim lBaseCabecalho As Single = fTopoItens - 16

        CabecalhoColuna(fCodigoEsquerda, fCodigoComprimento, lBaseCabecalho, "CÓDIGO", "PRODUTO")
        CabecalhoColuna(fDescricaoEsquerda, fDescricaoComprimento, lBaseCabecalho, "DESCRIÇÃO DO PRODUTO / SERVIÇO", "")
        CabecalhoColuna(fNCMSHEsquerda, fNCMSHComprimento, lBaseCabecalho, "NCM/SH", "")
        CabecalhoColuna(fCSTEsquerda, fCSTComprimento, lBaseCabecalho, "O/CST", "")
        CabecalhoColuna(fCFOPEsquerda, fCFOPComprimento, lBaseCabecalho, "CFOP", "")
        CabecalhoColuna(fUNEsquerda, fUNComprimento, lBaseCabecalho, "UN", "")
        CabecalhoColuna(fQuantidadeEsquerda, fQuantidadeComprimento, lBaseCabecalho, "QUANT.", "")
        CabecalhoColuna(fValorUnitEsquerda, fValorUnitComprimento, lBaseCabecalho, "VALOR", "UNIT.")
        CabecalhoColuna(fValorTotalEsquerda, fValorTotalComprimento, lBaseCabecalho, "VALOR", "TOTAL")
        CabecalhoColuna(fDescontoEsquerda, fDescontoComprimento, lBaseCabecalho, "VALOR", "DESC.")
        CabecalhoColuna(fBCICMSEsquerda, fBCICMSComprimento, lBaseCabecalho, "B.CÁLC.", "ICMS")
        CabecalhoColuna(fValorICMSEsquerda, fValorICMSComprimento, lBaseCabecalho, "VALOR", "ICMS")
        CabecalhoColuna(fValorIPIEsquerda, fValorIPIComprimento, lBaseCabecalho, "VALOR", "IPI")
        CabecalhoColuna(fAliqICMSEsquerda, fAliqICMSComprimento, lBaseCabecalho, "ALÍQ.", "ICMS")
        CabecalhoColuna(fAliqIPIEsquerda, fAliqIPIComprimento, lBaseCabecalho, "ALÍQ.", "IPI")
        CabecalhoColuna(fValorICMSSTEsquerda, fValorICMSSTComprimento, lBaseCabecalho, "VALOR", "ICMS ST")
        CabecalhoColuna(fValorEANEsquerda, fValorEANComprimento, lBaseCabecalho, "EAN", "")

        If fPaginas = 1 Then
            PDFRetangulo(fX, 114 - fAumentarItens, lLargura, fTopoItens - (114 - fAumentarItens))
            PDFLinha(fX, lBaseCabecalho, fX + lLargura)
            ' ItensLinhas runs the first page's separators from 114 up to fY - 3.
            fY = fTopoItens + 3
            ItensLinhas()
        Else
            PDFRetangulo(fX, lBaseCabecalho, lLargura, 16)
            ' Later pages get their separators one 8-point row at a time.
            fY = lBaseCabecalho + 9
            ItensLinhas()
            fY = lBaseCabecalho + 1
            ItensLinhas()
        End If
        fY = lBaseCabecalho - 7
        fPrimeiraLinhaItens = fY
    End Sub

    ''' <summary>
    ''' One line per piece of the wrapped description; the first line of an item carries the other
    ''' columns. A row runs from fY - 1 to fY + 7.
    ''' </summary>
    Private Sub Itens()
        Dim lProd As DataTable = fDS.Tables("prod")
        CabecalhoItens()

        For lItem As Integer = 0 To lProd.Rows.Count - 1
            Dim lLinha As DataRow = lProd.Rows(lItem)
            Dim lDescricao As String = RetornaDescricaoProduto(lItem)
            Dim lICMS As DataRow = GrupoImposto(fDS.Tables("det").Rows(lItem), "ICMS")
            Dim lIPI As DataRow = GrupoImposto(fDS.Tables("det").Rows(lItem), "IPI")
            Dim lPrimeira As Boolean = True
            Dim lLinhas As New List(Of String)
            Do
                lLinhas.Add(ProcuraBrancoTexto(lDescricao, fQuantidadeCaracteres))
            Loop While lDescricao <> ""

            ' An item starts on a new page when its lines do not fit whole on this one (unless it
            ' already starts a page).
            If fY < fPrimeiraLinhaItens And fY - 1 - (lLinhas.Count - 1) * 8 < LimiteItens() Then NovaPagina()
            For Each lTexto As String In lLinhas
                If fY - 1 < LimiteItens() Then NovaPagina()
                PDFTexto(fX + fDescricaoEsquerda + 1, fY, FontFactory.HELVETICA, 6, 0, 0, lTexto)
                If lPrimeira Then
                    ColunaItem(fCodigoEsquerda, fCodigoComprimento, 0, ValNull(lLinha("cProd"), ""))
                    ColunaItem(fNCMSHEsquerda, fNCMSHComprimento, 1, ValNull(lLinha("NCM"), ""))
                    ColunaItem(fCSTEsquerda, fCSTComprimento, 1, CSTItem(lICMS))
                    ColunaItem(fCFOPEsquerda, fCFOPComprimento, 1, ValNull(lLinha("CFOP"), ""))
                    ColunaItem(fUNEsquerda, fUNComprimento, 1, ValNull(lLinha("uCom"), ""))
                    ColunaItem(fQuantidadeEsquerda, fQuantidadeComprimento, 2, Numero(lLinha("qCom"), "###,###,##0.00##"))
                    ColunaItem(fValorUnitEsquerda, fValorUnitComprimento, 2, Numero(lLinha("vUnCom"), "###,###,##0.00##"))
                    ColunaItem(fValorTotalEsquerda, fValorTotalComprimento, 2, Numero(lLinha("vProd"), "###,###,##0.00"))
                    ColunaItem(fDescontoEsquerda, fDescontoComprimento, 2, Numero(lLinha("vDesc"), "###,###,##0.00"))
                    ColunaItem(fBCICMSEsquerda, fBCICMSComprimento, 2, Numero(ValorColuna(lICMS, "vBC"), "###,###,##0.00"))
                    ColunaItem(fValorICMSEsquerda, fValorICMSComprimento, 2, Numero(ValorColuna(lICMS, "vICMS"), "###,###,##0.00"))
                    ColunaItem(fValorIPIEsquerda, fValorIPIComprimento, 2, Numero(ValorColuna(lIPI, "vIPI"), "###,###,##0.00"))
                    ColunaItem(fAliqICMSEsquerda, fAliqICMSComprimento, 2, Numero(ValorColuna(lICMS, "pICMS"), "##0.##"))
                    ColunaItem(fAliqIPIEsquerda, fAliqIPIComprimento, 2, Numero(ValorColuna(lIPI, "pIPI"), "##0.##"))
                    ColunaItem(fValorICMSSTEsquerda, fValorICMSSTComprimento, 2, Numero(ValorColuna(lICMS, "vICMSST"), "###,###,##0.00"))
                    ColunaItem(fValorEANEsquerda, fValorEANComprimento, 1, ValNull(lLinha("cEAN"), ""))
                    lPrimeira = False
                End If
                If fPaginas > 1 Then ItensLinhas()
                fY = fY - 8
            Next
        Next

        FimPaginaItens()
    End Sub

    ''' <summary>
    ''' Closes the grid of a later page under its last row; the first page's grid is drawn whole.
    ''' </summary>
    Private Sub FimPaginaItens()
        If fPaginas > 1 Then PDFRetangulo(fMargemEsquerda, fY + 7, Utilities.MillimetersToPoints(195), fTopoItens - 16 - (fY + 7))
    End Sub

    Private Function LimiteItens() As Single
        If fPaginas = 1 Then Return 114 - fAumentarItens
        Return Utilities.MillimetersToPoints(5)
    End Function

#End Region

#Region "Auxiliares"

    ''' <summary>
    ''' One labelled box of the given width in millimetres at fX, fY, in the layout of the drawers
    ''' beside it: label in 4 points at fY + 13, value in 8-point bold at fY + 4. fX moves past it.
    ''' Alignment 0 left, 1 centre, 2 right.
    ''' </summary>
    Private Sub PDFCampo(ByVal byTitulo As String, ByVal byValor As String, ByVal byComprimento As Single, Optional ByVal byAlinhamento As Integer = 0)
        fCampoComprimento = Utilities.MillimetersToPoints(byComprimento)
        PDFRetangulo(fX, fY, fCampoComprimento, 18)
        PDFTexto(fX + 2, fY + 13, FontFactory.HELVETICA, 4, 0, 0, byTitulo)
        If byAlinhamento = 0 Then
            ' A paragraph clips text longer than the box instead of running into the next one.
            PDFParagrafo(fX + 2, fY, fCampoComprimento - 2, 20, 0, FontFactory.HELVETICA, 8, 0, 1, byValor, 0.8, False)
        ElseIf byAlinhamento = 1 Then
            PDFTexto(fX + fCampoComprimento / 2, fY + 4, FontFactory.HELVETICA, 8, 1, 1, byValor)
        Else
            PDFTexto(fX + fCampoComprimento - 2, fY + 4, FontFactory.HELVETICA, 8, 2, 1, byValor)
        End If
        fX = fX + fCampoComprimento
    End Sub

    Private Sub CabecalhoColuna(ByVal byEsquerda As Single, ByVal byComprimento As Single, ByVal byBase As Single, ByVal byLinha1 As String, ByVal byLinha2 As String)
        If byComprimento <= 0 Then Exit Sub
        If byLinha2 = "" Then
            PDFTexto(fX + byEsquerda + byComprimento / 2, byBase + 6, FontFactory.HELVETICA, 4.5, 1, 0, byLinha1)
        Else
            PDFTexto(fX + byEsquerda + byComprimento / 2, byBase + 9, FontFactory.HELVETICA, 4.5, 1, 0, byLinha1)
            PDFTexto(fX + byEsquerda + byComprimento / 2, byBase + 3, FontFactory.HELVETICA, 4.5, 1, 0, byLinha2)
        End If
    End Sub

    ''' <summary>
    ''' A column of width 0 is switched off by the branch's layout, so it prints nothing.
    ''' </summary>
    Private Sub ColunaItem(ByVal byEsquerda As Single, ByVal byComprimento As Single, ByVal byAlinhamento As Integer, ByVal byTexto As String)
        If byComprimento <= 0 Or byTexto = "" Then Exit Sub
        Dim lX As Single = fX + byEsquerda + 1
        If byAlinhamento = 1 Then lX = fX + byEsquerda + byComprimento / 2
        If byAlinhamento = 2 Then lX = fX + byEsquerda + byComprimento - 1
        PDFTexto(lX, fY, FontFactory.HELVETICA, 6, byAlinhamento, 0, byTexto)
    End Sub

    ''' <summary>
    ''' The tax groups are nested tables (det > imposto > ICMS > ICMS00, ICMSSN102…; IPI > IPITrib or
    ''' IPINT). Walks down from the item to byTabela and returns the one group filled under it.
    ''' </summary>
    Private Function GrupoImposto(ByVal byLinha As DataRow, ByVal byTabela As String) As DataRow
        For Each lRelacao As DataRelation In byLinha.Table.ChildRelations
            For Each lFilha As DataRow In byLinha.GetChildRows(lRelacao)
                If lRelacao.ChildTable.TableName = byTabela Then
                    For Each lGrupo As DataRelation In lFilha.Table.ChildRelations
                        If lFilha.GetChildRows(lGrupo).Length > 0 Then Return lFilha.GetChildRows(lGrupo)(0)
                    Next
                    Return Nothing
                End If
                Dim lAchou As DataRow = GrupoImposto(lFilha, byTabela)
                If lAchou IsNot Nothing Then Return lAchou
            Next
        Next
        Return Nothing
    End Function

    Private Function ValorColuna(ByVal byLinha As DataRow, ByVal byColuna As String) As String
        If byLinha Is Nothing Then Return ""
        If Not byLinha.Table.Columns.Contains(byColuna) Then Return ""
        Return ValNull(byLinha(byColuna), "")
    End Function

    ''' <summary>
    ''' Origin plus CST, or plus CSOSN for the Simples Nacional groups: "000", "0102".
    ''' </summary>
    Private Function CSTItem(ByVal byICMS As DataRow) As String
        If byICMS Is Nothing Then Return ""
        If ValorColuna(byICMS, "CSOSN") <> "" Then Return ValorColuna(byICMS, "orig") & ValorColuna(byICMS, "CSOSN")
        Return ValorColuna(byICMS, "orig") & ValorColuna(byICMS, "CST")
    End Function

    ''' <summary>
    ''' The XML writes decimals with a dot; the swap lets CDbl read them under the comma culture the
    ''' drawers assume. An absent value prints nothing.
    ''' </summary>
    Private Function Numero(ByVal byValor As Object, ByVal byMascara As String) As String
        If IsDBNull(byValor) OrElse byValor Is Nothing OrElse Trim(byValor) = "" Then Return ""
        Return Format(CDbl(Replace(byValor, ".", ",")), byMascara)
    End Function

    ''' <summary>
    ''' Dates keep the issuer's own offset, whatever the machine's time zone.
    ''' </summary>
    Private Function DataXml(ByVal byValor As Object, ByVal byMascara As String) As String
        If IsDBNull(byValor) OrElse byValor Is Nothing OrElse Trim(byValor) = "" Then Return ""
        Return DateTimeOffset.Parse(byValor, Globalization.CultureInfo.InvariantCulture).ToString(byMascara)
    End Function

    Private Function Documento(ByVal byLinha As DataRow) As String
        If byLinha.Table.Columns.Contains("CNPJ") AndAlso ValNull(byLinha("CNPJ"), "") <> "" Then Return Format(CDbl(byLinha("CNPJ")), "00\.000\.000\/0000\-00")
        If byLinha.Table.Columns.Contains("CPF") AndAlso ValNull(byLinha("CPF"), "") <> "" Then Return Format(CDbl(byLinha("CPF")), "000\.000\.000\-00")
        If byLinha.Table.Columns.Contains("idEstrangeiro") Then Return ValNull(byLinha("idEstrangeiro"), "")
        Return ""
    End Function

    Private Function Cep(ByVal byValor As Object) As String
        If ValNull(byValor, "") = "" Then Return ""
        Return Format(CDbl(byValor), "00000\-000")
    End Function

    Private Function Fone(ByVal byValor As Object) As String
        Dim lFone As String = SoNumeros(ValNull(byValor, ""))
        If lFone = "" Then Return ""
        If Len(lFone) = 10 Then Return Format(CDbl(lFone), "\(00\) 0000\-0000")
        Return Format(CDbl(lFone), "\(00\) 00000\-0000")
    End Function

    Private Function NumeroNota() As String
        Return Format(CDbl(fDS.Tables("ide").Rows(0)("nNF")), "000\.000\.000")
    End Function

    Private Function SerieNota() As String
        Return Format(CDbl(fDS.Tables("ide").Rows(0)("serie")), "000")
    End Function

    ''' <summary>
    ''' The key in eleven groups of four digits.
    ''' </summary>
    Private Function ChaveFormatada() As String
        Dim lGrupos As New List(Of String)
        For i As Integer = 0 To Len(fChave) - 1 Step 4
            lGrupos.Add(Mid(fChave, i + 1, 4))
        Next
        Return String.Join(" ", lGrupos)
    End Function

    Private Function EnderecoDestinatario() As String
        If fDS.Tables("enderDest").Rows.Count = 0 Then Return ""
        Dim lEnder As DataRow = fDS.Tables("enderDest").Rows(0)
        Return ValNull(lEnder("xLgr"), "") & ", " & ValNull(lEnder("nro"), "") & If(ValNull(lEnder("xCpl"), "") = "", "", " - " & lEnder("xCpl"))
    End Function

    ''' <summary>
    ''' Address of the issuer, one item a line; byDocumentos adds CNPJ and IE (the CC-e has no
    ''' separate boxes for them).
    ''' </summary>
    Private Function EnderecoEmitente(ByVal byDocumentos As Boolean) As String
        Dim lEmit As DataRow = fDS.Tables("emit").Rows(0)
        Dim lEnder As DataRow = fDS.Tables("enderEmit").Rows(0)
        Dim lTexto As String = ValNull(lEnder("xLgr"), "") & ", " & ValNull(lEnder("nro"), "") & If(ValNull(lEnder("xCpl"), "") = "", "", " - " & lEnder("xCpl")) & vbLf &
            ValNull(lEnder("xBairro"), "") & " - " & Cep(lEnder("CEP")) & vbLf &
            ValNull(lEnder("xMun"), "") & " - " & ValNull(lEnder("UF"), "")
        If Fone(lEnder("fone")) <> "" Then lTexto = lTexto & "  Fone: " & Fone(lEnder("fone"))
        If byDocumentos Then lTexto = lTexto & vbLf & "CNPJ/CPF: " & Documento(lEmit) & "   IE: " & ValNull(lEmit("IE"), "")
        Return lTexto
    End Function

    ''' <summary>
    ''' Code 128 of the key, drawn 185 points wide and centred in a box of byLargura at byX; byY is
    ''' its bottom edge.
    ''' </summary>
    Private Sub CodigoBarras(ByVal byX As Single, ByVal byY As Single, ByVal byLargura As Single)
        Dim lEncoder As New BarcodeEncoder
        lEncoder.ImageFormat = Drawing.Imaging.ImageFormat.Png
        ' Two pixels a bar module keep the bars sharp once scaled down to 30 %.
        lEncoder.Width = 616
        lEncoder.Height = 90
        lEncoder.MarginSize = 0
        Using lBarra As Drawing.Image = lEncoder.Encode(BarcodeFormat.Code_128C, fChave)
            PDFImagem(byX + (byLargura - lBarra.Width * 0.3) / 2, byY, lBarra, 30)
        End Using
    End Sub

#End Region

End Class
