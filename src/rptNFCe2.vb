Option Compare Text

Imports CentralDranolix.Net

Public Class rptNFCe2

    '---------------------------------------------------------------
    ' VARIÁVEIS
    '---------------------------------------------------------------
#Region "Variáveis"
    ''' <summary>
    ''' Replaced by a new page-sized document on each GerarPDF* call, so this first instance only
    ''' matters if Dispose runs before any PDF was generated.
    ''' </summary>
    Private fPDF As New iTextSharp.text.Document 'PDF
    ''' <summary>
    ''' Stays Nothing until a GerarPDF* call creates it, and each new PilhaADD is handed whatever
    ''' value it holds at that moment.
    ''' </summary>
    Private fPDFWriter As iTextSharp.text.pdf.PdfWriter 'PDF

    ''' <summary>
    ''' Control key of the NFE/MovimentoNFE row being printed; set by the constructor and
    ''' overwritten by GerarPDF, then concatenated into every invoice query.
    ''' </summary>
    Private fControle As Double

    ' Versão da NFe;
    Private fVersao As String

    ' Pilha que será usada para impressão do espelho;
    Private fPilha As PilhaADD

    ' Se NFCe está em contingência;
    Public fContingencia As Boolean

    ' Se é para imprimir a via do estabelecimento;
    Public fViaEstabelecimento As Boolean

    ' Quantidade de caracteres por linha no relatório;
    Private fQtdeCaracteres As Integer = 40

    ' Qtide de casas decimais que serão exibidas na NFCe
    Private fCasasDecimaisNFCe As Byte

#Region "Pen"
    Private fCaneta As Pen
#End Region

#Region "Texto"
    ''' <summary>
    ''' The three formats set where a DrawString X lands: the centre of the text, its right edge, or
    ''' its left edge.
    ''' </summary>
    Private fAlinhamentoCentro As New System.Drawing.StringFormat
    Private fAlinhamentoDireita As New System.Drawing.StringFormat
    ''' <summary>
    ''' Never given an alignment in CarregaVariaveis, so it keeps the StringFormat default and text
    ''' starts at X.
    ''' </summary>
    Private fAlinhamentoEsquerda As New System.Drawing.StringFormat
#End Region

#Region "Estilos das fontes"
    ''' <summary>
    ''' Created in CarregaVariaveis; any drawing before that call would pass Nothing fonts to the
    ''' stack.
    ''' </summary>
    Private fFonteArial7 As Font
    Private fFonteArial8 As Font
    Private fFonteArialBold5 As Font
    Private fFonteArialBold6 As Font
    Private fFonteArialBold7 As Font
    Private fFonteArialBold8 As Font
    Private fFonteArialBold10 As Font
    ''' <summary>
    ''' Despite the names, these six fonts are Lucida Console, a monospaced face, so column widths
    ''' counted in characters by CFixo line up on paper.
    ''' </summary>
    Private fFonteCourierNew6 As Font
    Private fFonteCourierNew7 As Font
    Private fFonteCourierNew8 As Font
    Private fFonteCourierNewBold6 As Font
    Private fFonteCourierNewBold7 As Font
    Private fFonteCourierNewBold8 As Font
#End Region


#Region "Espaçamentos entre linhas"
    ''' <summary>
    ''' Vertical advances, in drawing units, added to the Y cursor after a line of matching font
    ''' size.
    ''' </summary>
    Private fEspacamentoEntreLinhas8 As Integer = 8
    Private fEspacamentoEntreLinhas9 As Integer = 9
    Private fEspacamentoEntreLinhas10 As Integer = 10
    Private fEspacamentoEntreLinhas12 As Integer = 12
    Private fEspacamentoEntreLinhas15 As Integer = 15
#End Region
#End Region


    ''' <summary>
    ''' Keeps the shared helper and connection, derives the cupom database name and loads the NF-e
    ''' layout version for byControle; if no MovimentoNFE row exists, fVersao stays Nothing and
    ''' ProcessarRelatorio's schema path breaks.
    ''' </summary>
    Public Sub New(byCommander As Commander, byDbGeral As Connection, byBaseCupom As String, byImpressoraNaoFiscal As String, byControle As Double)
        MyBase.New
        fCommander = byCommander
        fDbGeral = byDbGeral

        ' Stripping ".DBO" leaves a bare database name so queries can build "Base..Table"
        ' references.
        fBaseCupom = Replace(byBaseCupom, ".DBO", "")

        fImpressoraNaoFiscal = byImpressoraNaoFiscal

        fControle = byControle

        'Padrão imprimir via cliente
        fViaEstabelecimento = False

        Dim RsTemp As Recordset = New Recordset

        ' fVersao is read only here, so a later GerarPDF with a different control still uses this
        ' control's version for the XSD and QR layout.
        RsTemp.Open("SELECT Versao FROM " & fBaseCupom + "..MovimentoNFE WHERE Controle = " & fControle,
            fDbGeral, True)
        If Not RsTemp.EOF Then
            fVersao = RsTemp.Fields("Versao")
        End If

    End Sub


    ''' <summary>
    ''' Closes and disposes the PDF document and its writer; any exception, for example from a
    ''' document never opened, is swallowed so disposal never throws.
    ''' </summary>
    Public Sub Dispose()
        Try
            fPDF.Close()
            fPDF.Dispose()
            fPDFWriter.Close()
            fPDF.Dispose()
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Connection context set by the constructor and shared by every query below; fBaseCupom is the
    ''' database name already stripped of ".DBO".
    ''' </summary>
    Private fCommander As Commander
    Private fDbGeral As Connection
    Private fBaseCupom As String
    Private fImpressoraNaoFiscal As String
    ''' <summary>
    ''' Creates fonts, pen and alignments and reads the decimal-places setting; every layout method
    ''' calls it first because all drawing depends on these fields.
    ''' </summary>
    Private Sub CarregaVariaveis()

        ' Right alignment uses StringAlignment.Far, so right-aligned values end at the X passed to
        ' DrawString, such as TMPquebra for the right margin.
        fAlinhamentoCentro.Alignment = StringAlignment.Center
        fAlinhamentoDireita.Alignment = StringAlignment.Far

        fCaneta = New Pen(Brushes.Black)

        fFonteArial7 = New Font("Arial", 7)
        fFonteArial8 = New Font("Arial", 8)
        fFonteArialBold5 = New Font("Arial", 5, FontStyle.Bold)
        fFonteArialBold6 = New Font("Arial", 6, FontStyle.Bold)
        fFonteArialBold7 = New Font("Arial", 7, FontStyle.Bold)
        fFonteArialBold8 = New Font("Arial", 8, FontStyle.Bold)
        fFonteArialBold10 = New Font("Arial", 10, FontStyle.Bold)
        fFonteCourierNew6 = New Font("Lucida Console", 6)
        fFonteCourierNew7 = New Font("Lucida Console", 7)
        fFonteCourierNew8 = New Font("Lucida Console", 8)
        fFonteCourierNewBold6 = New Font("Lucida Console", 6, FontStyle.Bold)
        fFonteCourierNewBold7 = New Font("Lucida Console", 7, FontStyle.Bold)
        fFonteCourierNewBold8 = New Font("Lucida Console", 8, FontStyle.Bold)

        ' Decides how many decimals the unit price may show: 0 keeps the default "0.00####" mask,
        ' any other value n allows n decimals by adding n-2 optional '#' after "0.00".
        fCasasDecimaisNFCe = fCommander.ValNull(fCommander.BuscaEntradaPadrao("TerminalPDVCasasDecimaisNFCe", fDbGeral), "**")
    End Sub


    ''' <summary>
    ''' Writes the invoice printout for byControle to a PDF at byCaminho: it builds the layout with
    ''' ProcessarRelatorio, paints every queued line to the document and closes both document and
    ''' file.
    ''' </summary>
    Public Function GerarPDF(byCaminho As String, byControle As Double) As Boolean
        Dim Arquivo As System.IO.FileStream

        ' FileMode.Create truncates an existing file at this path.
        Arquivo = New System.IO.FileStream(byCaminho, IO.FileMode.Create)

        ' A 215 x 842 point page with no margins; the layout width of 285 is in the stack's
        ' drawing units, and converting them to the page is left to PilhaADD.
        fPDF = New iTextSharp.text.Document(New iTextSharp.text.Rectangle(215, 842),
              0, 0, 0, 0)

        ' The writer must exist before ProcessarRelatorio, because the new PilhaADD receives
        ' fPDFWriter and fPDF when it is constructed.
        fPDFWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(fPDF, Arquivo)

        fPDF.Open()

        ' Overrides the constructor's control for the queries, while fVersao still comes from the
        ' constructor's control.
        fControle = byControle

        ' 285 is the receipt width and 1119 the maximum height stored on the stack.
        ProcessarRelatorio(285, 1119)

        ' Each pintaLinhaPDF call advances posLinha, so the loop ends once every queued command
        ' has been painted.
        While fPilha.Pilha.Count <> fPilha.posLinha
            fPilha.pintaLinhaPDF()
        End While

        ' Resetting after painting leaves the stack ready for a later print or PDF pass.
        fPilha.Reset()

        ' The document is closed before the FileStream so iTextSharp can flush its trailer into
        ' the still-open file.
        fPDF.Close()
        Arquivo.Close()

        ' Reached only when the PDF was written; a note that cannot be read throws instead.
        Return True
    End Function


    ''' <summary>
    ''' PDF counterpart of ProcessarTexto: same page setup and drain loop as GerarPDF, with no
    ''' barcode, and the header and footer only when requested.
    ''' </summary>
    Public Function GerarPDFTexto(byCaminho As String, byFilial As Long, byTexto As String, byTitulo As String,
                                  bySuprimentoSangria As Boolean, byOperadorCodigo As Integer, byOperadorNome As String, byTerminal As Integer,
                                  Optional byImprimirCabecalhoRodape As Boolean = True) As Boolean
        Dim Arquivo As System.IO.FileStream

        Arquivo = New System.IO.FileStream(byCaminho, IO.FileMode.Create)

        fPDF = New iTextSharp.text.Document(New iTextSharp.text.Rectangle(215, 842),
              0, 0, 0, 0)

        fPDFWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(fPDF, Arquivo)

        fPDF.Open()

        ' byBarra is passed empty, so the optional Code128 barcode in ProcessarTexto never appears
        ' in this PDF.
        ProcessarTexto(byWidth:=285, byFilial:=byFilial, byTexto:=byTexto, byTitulo:=byTitulo,
                       bySuprimentoSangria:=bySuprimentoSangria, byOperadorCodigo:=byOperadorCodigo,
                       byOperadorNome:=byOperadorNome, byTerminal:=byTerminal, byMaxHeight:=1119, byBarra:="",
                        byImprimirCabecalhoRodape:=byImprimirCabecalhoRodape)

        ' Paints every queued command before the document is closed, exactly as in GerarPDF.
        While fPilha.Pilha.Count <> fPilha.posLinha
            fPilha.pintaLinhaPDF()
        End While

        fPilha.Reset()

        fPDF.Close()
        Arquivo.Close()

        ' Reached only when the PDF was written; a note that cannot be read throws instead.
        Return True
    End Function


    ''' <summary>
    ''' Marks the MovimentoNFE row as printed by moving Status from 3 to 4; rows in any other status
    ''' are untouched, so repeated calls have no further effect.
    ''' </summary>
    Public Sub setImpresso(byControle As Double)
        Dim Rst As Recordset

        Rst = New Recordset

        ' The Recordset here only collects column/value pairs, which Rst.Update(False) turns into
        ' the SET part of the UPDATE statement.
        Rst.Add("", Nothing, Recordset.TP.Texto)
        Rst.Add("Status", 4, Recordset.TP.Numero)

        ' Lets the shared helper add its own date and operator columns to the same SET list before
        ' the statement is built.
        fCommander.AtribuirDataOperador(Rst)

        ' The "Status = 3" condition makes the update conditional, so only a note still in status
        ' 3 is changed.
        fDbGeral.Execute("UPDATE " + fBaseCupom + "..MovimentoNFE " + Rst.Update(False) +
                          " WHERE Controle = " & byControle &
                          " AND Status = 3")

    End Sub


    ''' <summary>
    ''' PrintPage handler: paints queued lines until pintaLinha returns False, then returns with
    ''' posLinha unchanged so the next page event resumes from that line.
    ''' </summary>
    Public Sub rptNFCe(sender As Object, Relatorio As System.Drawing.Printing.PrintPageEventArgs)
        While fPilha.Pilha.Count <> fPilha.posLinha
            ' A False return ends this page without Reset, so the remaining lines stay queued.
            If Not fPilha.pintaLinha(Relatorio) Then
                Exit Sub
            End If
        End While

        ' Reached only after every line has been painted, which clears the stack position for the
        ' next print.
        fPilha.Reset()

    End Sub

#Region "ProcessarRelatorio"
    ''' <summary>
    ''' Queues the whole NFC-e printout for fControle onto a new fPilha: emitter header, item list,
    ''' totals, payments, access key, consumer data, protocol, QR code, notes, footer and optional
    ''' card-payment receipts. byWith is capped at 285.
    ''' </summary>
    Public Sub ProcessarRelatorio(byWith As Integer, byMaxHeight As Integer)
        Dim Rst As Recordset
        Dim RstMovimentoNFe As Recordset
        Dim RstCondicaoPgto As Recordset
        Dim RstFilial As Recordset
        Dim fDadosXML As DataSet
        Dim FDadosRetorno As DataSet
        Dim TemItens As Boolean
        Dim TMPquebra As Integer = byWith
        Dim TMPPosY As Integer = 0

        Dim TMPCPF_CNPJ As String = ""
        Dim TMPidECF As String
        Dim TMPDescItens As String

        Dim TMPCodigoBarra As MessagingToolkit.Barcode.BarcodeEncoder

        Dim TMPStringNFEDOC As String
        Dim TMPCliente As Integer


        TMPCliente = 0
        ' A value of 1 selects the large layout: text centred above a 175-unit QR code with
        ' error-correction level M. Any other value puts a small QR on the left with the text
        ' beside it.
        TMPCliente = fCommander.ValNull(fCommander.BuscaEntradaPadrao("TerminalPDVQrCodeGrande", fDbGeral), "**")

        ' Caps the width at 285; wider values are cut down, narrower ones are kept.
        If TMPquebra > 285 Then
            TMPquebra = 285
        End If

        ' Each call starts a new stack bound to the current PDF writer and document, so anything
        ' queued by an earlier layout is dropped.
        fPilha = New PilhaADD(fPDFWriter, fPDF)
        fPilha.Clear()

        Rst = New Recordset

        ' Fonts and pen must exist before the first DrawString below.
        CarregaVariaveis()

        fDadosXML = New DataSet
        ' The XSD file is chosen by fVersao (for example nfe_v4.00.xsd), and it gives the DataSet
        ' tables named after XML elements such as emit, ide, prod, det and ICMSTot.
        fDadosXML.ReadXmlSchema(fCommander.Caminho & "\nfe\nfe_v" & fVersao & ".xsd")

        FDadosRetorno = New DataSet

        ' The XML comes from NFE.dbo.NFE when the connection's database is named GERAL, and from
        ' CUPOMOFFLINE otherwise; if no row exists, nothing is queued but maxHeight is still set.
        If UCase(Trim(fDbGeral.Database)) = "GERAL" Then
            Rst.Open("SELECT xml, retconsrecinfe, retconssitnfe FROM NFE.dbo.NFE WHERE Controle = " & fControle, fDbGeral, True)
        Else
            Rst.Open("SELECT xml, retconsrecinfe, retconssitnfe FROM CUPOMOFFLINE.DBO.NFE WHERE Controle = " & fControle, fDbGeral, True)
        End If

        If Not Rst.EOF Then
            RstMovimentoNFe = New Recordset

            ' The LEFT JOIN keeps the movement row even when OperadorAlt matches no operator, in
            ' which case OperadorNome is null and the footer receives "".
            RstMovimentoNFe.Open("SELECT MovimentoNFE.*, Operador.Nome AS OperadorNome FROM " & fBaseCupom + "..MovimentoNFE AS MovimentoNFE LEFT JOIN Operador ON MovimentoNFE.OperadorAlt = Operador.Codigo WHERE Controle = " & fControle, fDbGeral, True)

            If Not RstMovimentoNFe.EOF Then
                'Se o TMPCliente for = 1 então irá fazer a impressão de uma forma diferente de cupom, que é para imprimir o QR de um jeito diferente
                If UCase(Trim(fDbGeral.Database)) = "GERAL" Then
                    RstFilial = New Recordset
                    ' Branch data comes from CRP0001..Filial on the GERAL database and from the
                    ' local Filial table otherwise, keyed by the movement's FilialNFE.
                    RstFilial.Open("SELECT Logo, NFCeTokenID, NFCeToken FROM CRP0001..Filial WHERE Codigo = " & RstMovimentoNFe.Fields("FilialNFE"), fDbGeral, True)
                Else
                    RstFilial = New Recordset
                    RstFilial.Open("SELECT Logo, NFCeTokenID, NFCeToken FROM Filial WHERE Codigo = " & RstMovimentoNFe.Fields("FilialNFE"), fDbGeral, True)
                End If
                'Se encontrar o arquivo da filial...
                If Not RstFilial.EOF Then
                    'Se tiver uma logo...
                    If fCommander.ValNull(RstFilial.Fields("Logo"), "") <> "" Then
                        'Imagem vai ser colocado no centro
                        Dim TMPArrayImagem As Byte() = Convert.FromBase64String(RstFilial.Fields("Logo"))
                        ' The logo is stored as Base64 text; it is decoded and measured here, and
                        ' a fresh Image is read from the same stream for drawing.
                        Dim TMPStreamImagem As New IO.MemoryStream(TMPArrayImagem)
                        Dim TMPImage As Image = Drawing.Image.FromStream(TMPStreamImagem)
                        ' A logo at least as wide as the receipt is drawn from x = 0 at its own
                        ' size; a narrower one is centred, so a 185-wide logo on 285 starts at x =
                        ' 50.
                        If TMPImage.Width >= TMPquebra Then
                            fPilha.DrawImage(Drawing.Image.FromStream(TMPStreamImagem), 0, TMPPosY, TMPImage.Width, TMPImage.Height)
                        Else
                            fPilha.DrawImage(Drawing.Image.FromStream(TMPStreamImagem), (TMPquebra - TMPImage.Width) / 2, TMPPosY, TMPImage.Width, TMPImage.Height)
                        End If
                        ' The cursor moves below the logo plus a 5-unit gap.
                        TMPPosY = TMPPosY + TMPImage.Height
                        TMPPosY = TMPPosY + 5
                    End If
                End If
            End If

            ' tpEmis 9 marks the note as issued offline in contingency, which adds the contingency
            ' banners and the "Via Consumidor" label.
            If RstMovimentoNFe.Fields("tpEmis") = 9 Then
                fContingencia = True
            Else
                fContingencia = False
            End If

            fDadosXML.Clear()
            ' Clearing first keeps rows from an earlier load out of the tables; ReadXml fills the
            ' schema-shaped tables from the stored XML.
            fDadosXML.ReadXml(System.Xml.XmlReader.Create(New System.IO.StringReader(Rst.Fields("xml"))))

            ' A second, DOM copy of the same XML is kept only to find the qrCode element later.
            Dim xmlDocTMP As New Xml.XmlDocument
            xmlDocTMP.LoadXml(Rst.Fields("xml"))

            FDadosRetorno.Clear()

            ' The status-query answer is used only when it contains cStat 100; otherwise the
            ' receipt answer is read if present, and with neither, FDadosRetorno has no infProt
            ' table and no protocol prints.
            If fCommander.ValNull(Rst.Fields("retConsSitNFe"), "") <> "" And
               (InStr(fCommander.ValNull(Rst.Fields("retConsSitNFe"), ""), "<cStat>100</cStat>") > 0) Then
                FDadosRetorno.ReadXml(System.Xml.XmlReader.Create(New System.IO.StringReader(Rst.Fields("retConsSitNFe"))))
            ElseIf fCommander.ValNull(Rst.Fields("retConsReciNFe"), "") <> "" Then
                FDadosRetorno.ReadXml(System.Xml.XmlReader.Create(New System.IO.StringReader(Rst.Fields("retConsReciNFe"))))
            End If

            ' The emitter name wraps at 40 characters, centred on TMPquebra / 2, and QuebraLinha
            ' moves TMPPosY down 12 per line.
            QuebraLinha(fDadosXML.Tables("emit").Rows(0).Item("xNome"), fQtdeCaracteres, TMPquebra / 2,
                        TMPPosY, fAlinhamentoCentro, fFonteArialBold8, fEspacamentoEntreLinhas12)

            ' The CNPJ is turned into a number and re-masked with escaped literals, so 14 digits
            ' print as 00.000.000/0000-00 whatever the culture; the IE prints as stored.
            fPilha.DrawString("CNPJ: " & Format(CDbl(fDadosXML.Tables("emit").Rows(0).Item("CNPJ")), "00\.000\.000\/0000\-00") & "   IE: " & fDadosXML.Tables("emit").Rows(0).Item("IE"),
                              fFonteArial7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)

            TMPPosY = TMPPosY + fEspacamentoEntreLinhas9

            fPilha.DrawString(fDadosXML.Tables("enderEmit").Rows(0).Item("xLgr") & ", " & fDadosXML.Tables("enderEmit").Rows(0).Item("nro") & " - " & fDadosXML.Tables("enderEmit").Rows(0).Item("xBairro"),
                              fFonteArial7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)

            TMPPosY = TMPPosY + fEspacamentoEntreLinhas9

            fPilha.DrawString(fDadosXML.Tables("enderEmit").Rows(0).Item("xMun") & " - " & fDadosXML.Tables("enderEmit").Rows(0).Item("UF"),
                              fFonteArial7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)
            TMPPosY = TMPPosY + fEspacamentoEntreLinhas9

            ' An empty or missing phone skips the line entirely, so the cursor only advances when
            ' something is printed.
            If fCommander.ValNull(fDadosXML.Tables("enderEmit").Rows(0).Item("Fone"), "") <> "" Then
                ' More than 10 digits selects the five-digit-prefix mask (11 digits give "(00)
                ' 00000-0000"); 10 or fewer use the four-digit mask.
                If Len(fCommander.SoNumeros(fDadosXML.Tables("enderEmit").Rows(0).Item("Fone"), "")) > 10 Then
                    TMPStringNFEDOC = "Fone: " & Format(CDbl(fCommander.SoNumeros(fDadosXML.Tables("enderEmit").Rows(0).Item("Fone"), "")), "\(00\) 00000\-0000")
                Else
                    TMPStringNFEDOC = "Fone: " & Format(CDbl(fCommander.SoNumeros(fDadosXML.Tables("enderEmit").Rows(0).Item("Fone"), "")), "\(00\) 0000\-0000")
                End If
                fPilha.DrawString(TMPStringNFEDOC, fFonteArial7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas9
            End If

            TMPPosY = TMPPosY + 2
            ' The separator is drawn at the current Y and the caption below uses the same Y, since
            ' the cursor is not advanced in between.
            fPilha.DrawLine(fCaneta, 0, TMPPosY, TMPquebra, TMPPosY)

            fPilha.DrawString("Documento Auxiliar da Nota Fiscal de Consumidor Eletrônica",
                              fFonteArial7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)
            TMPPosY = TMPPosY + fEspacamentoEntreLinhas10

            ' Contingency takes precedence: a contingency note in the test environment shows only
            ' the contingency banner.
            If fContingencia Then
                fPilha.DrawString("EMITIDA EM CONTINGÊNCIA", fFonteArialBold7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
                fPilha.DrawString("Pendente de autorização", fFonteArialBold7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
            ElseIf fDadosXML.Tables("ide").Rows(0).Item("tpAmb") = 2 Then
                fPilha.DrawString("EMITIDA EM AMBIENTE DE HOMOLOGAÇÃO", fFonteArialBold7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
                fPilha.DrawString("SEM VALOR FISCAL", fFonteArialBold7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
            End If

            TMPPosY = TMPPosY + 2
            fPilha.DrawLine(fCaneta, 0, TMPPosY, TMPquebra, TMPPosY)

            TMPPosY = TMPPosY + 2

            'Geração da listagem dos produtos

            Dim TMPLinha As String
            Dim TMPLinhaCabecalho As String

            'Nas impressões feitas pelo terminal é imprimido o código do produto juntamente com o seu nome (UtilidadesPDV - fCpNFCeCupom.pas)
            'Desta forma igualmente foi feito por este do fluxo de nota
            If fCommander.ValNull(fCommander.BuscaEntradaPadrao("TerminalPDVImprimirProdutosUmaLinha", fDbGeral), "**") = 1 Then
                ' Single-line mode, chosen when the setting equals 1, builds each row from
                ' fixed-width CFixo columns: 7 + 1 + 17 + 7 + 3 + 8 + 10 = 53 characters in the
                ' 6-point monospaced bold font.
                TMPLinhaCabecalho = fCommander.CFixo("Código", 7, "T") & " " &
                                    fCommander.CFixo("Descrição", 17, "T") &
                                    fCommander.CFixo("Qtde ", 7, "N") &
                                    fCommander.CFixo("UN", 3, "T") &
                                    fCommander.CFixo("Vl Unit", 8, "N") &
                                    fCommander.CFixo("Vl Total", 10, "N")

                fPilha.DrawString(TMPLinhaCabecalho, fFonteCourierNewBold6, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas8
                TMPPosY = TMPPosY + 2
                fPilha.DrawLine(fCaneta, 0, TMPPosY, TMPquebra, TMPPosY)
                TMPPosY = TMPPosY + 2

                ' Rows of prod and det are matched by index R, so each det row must sit in the
                ' same position as its prod.
                For R = 0 To fDadosXML.Tables("prod").Rows.Count - 1
                    TMPDescItens = fDadosXML.Tables("prod").Rows(R).Item("xProd")
                    ' Additional product info, when present and non-empty, is appended after "; "
                    ' and then truncated with the rest of the description by CFixo.
                    If Not IsDBNull(fDadosXML.Tables("det").Rows(R).Item("infAdProd")) Then
                        If fDadosXML.Tables("det").Rows(R).Item("infAdProd") <> "" Then
                            TMPDescItens = TMPDescItens & "; " & fDadosXML.Tables("det").Rows(R).Item("infAdProd")
                        End If
                    End If

                    TMPidECF = fDadosXML.Tables("prod").Rows(R).Item("cProd")
                    ' TemItens is a Boolean passed where TryParse expects a Long, so it ends up
                    ' True only when cProd parses as a nonzero whole number; such codes are
                    ' printed through CLng, which drops leading zeros.
                    Long.TryParse(TMPidECF, TemItens)

                    If TemItens Then
                        TMPLinha = fCommander.CFixo(CLng(fDadosXML.Tables("prod").Rows(R).Item("cProd")), 7, "T")
                    Else
                        TMPLinha = fCommander.CFixo(fDadosXML.Tables("prod").Rows(R).Item("cProd"), 7, "T")
                    End If

                    TMPLinha = TMPLinha & " " & fCommander.CFixo(TMPDescItens, 17, "T")

                    ' The XML uses dot decimals, and swapping in a comma lets CDbl read them under
                    ' a comma-decimal culture. A whole quantity such as "2.0000" prints as 2,
                    ' while "0.750" differs from its CInt value of 1 and prints as 0,75.
                    If CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("qCom"), ".", ",")) = CInt(Replace(fDadosXML.Tables("prod").Rows(R).Item("qCom"), ".", ",")) Then
                        TMPLinha = TMPLinha & fCommander.CFixo(CInt(Replace(fDadosXML.Tables("prod").Rows(R).Item("qCom"), ".", ",")), 7, "N")
                    Else
                        TMPLinha = TMPLinha & fCommander.CFixo(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("qCom"), ".", ",")), "###,###,##0.00####"), 7, "N")
                    End If

                    TMPLinha = TMPLinha & fCommander.CFixo(fDadosXML.Tables("prod").Rows(R).Item("uCom"), 3, "T")

                    ' With the setting at 0 the price shows 2 to 6 decimals; with 3 the mask is
                    ' "###,###,##0.00#", so 1.2345 prints as 1,235.
                    If fCasasDecimaisNFCe = 0 Then
                        TMPLinha = TMPLinha & fCommander.CFixo(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vUnCom"), ".", ",")), "###,###,##0.00####"), 8, "N")
                    Else
                        TMPLinha = TMPLinha & fCommander.CFixo(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vUnCom"), ".", ",")), "###,###,##0.00" & StrDup(fCasasDecimaisNFCe - 2, "#")), 8, "N")
                    End If
                    ' The line total column shows vProd, the gross item value before any discount
                    ' or extra.
                    TMPLinha = TMPLinha & fCommander.CFixo(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vProd"), ".", ",")), "###,###,##0.00####"), 10, "N")

                    fPilha.DrawString(TMPLinha, fFonteCourierNewBold6, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                    TMPPosY = TMPPosY + fEspacamentoEntreLinhas9
                Next

                ' Takes back 2 of the last row's 9-unit advance before the separator that follows.
                TMPPosY = TMPPosY - 2
            Else
                ' Two-line header: code and description on the first line, the numeric columns on
                ' the second, with X positions matching the item drawing below.
                fPilha.DrawString("Código", fFonteArialBold7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                fPilha.DrawString("Descrição", fFonteArialBold7, Brushes.Black, 70, TMPPosY, New System.Drawing.StringFormat)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
                ' "Qtde" is right-aligned to x = 50 and "UN" left-aligned from x = 50, so the two
                ' sit on either side of that point; the item rows repeat this.
                fPilha.DrawString("Qtde", fFonteArialBold7, Brushes.Black, 50, TMPPosY, fAlinhamentoDireita)
                fPilha.DrawString("UN", fFonteArialBold7, Brushes.Black, 50, TMPPosY, New System.Drawing.StringFormat)
                fPilha.DrawString("Vl Unit", fFonteArialBold7, Brushes.Black, 130, TMPPosY, fAlinhamentoDireita)
                fPilha.DrawString("Vl Desc", fFonteArialBold7, Brushes.Black, 180, TMPPosY, fAlinhamentoDireita)
                fPilha.DrawString("Vl Acre", fFonteArialBold7, Brushes.Black, 230, TMPPosY, fAlinhamentoDireita)
                fPilha.DrawString("Vl Total", fFonteArialBold7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas10

                TMPPosY = TMPPosY + 2
                fPilha.DrawLine(fCaneta, 0, TMPPosY, TMPquebra, TMPPosY)
                TMPPosY = TMPPosY + 2

                For R = 0 To fDadosXML.Tables("prod").Rows.Count - 1
                    TMPDescItens = fDadosXML.Tables("prod").Rows(R).Item("xProd")

                    If Not IsDBNull(fDadosXML.Tables("det").Rows(R).Item("infAdProd")) Then
                        If fDadosXML.Tables("det").Rows(R).Item("infAdProd") <> "" Then
                            TMPDescItens = TMPDescItens & "; " & fDadosXML.Tables("det").Rows(R).Item("infAdProd")
                        End If
                    End If

                    TMPidECF = fDadosXML.Tables("prod").Rows(R).Item("cProd")
                    Long.TryParse(TMPidECF, TemItens)

                    If TemItens Then
                        fPilha.DrawString(CLng(fDadosXML.Tables("prod").Rows(R).Item("cProd")), fFonteCourierNew7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                    Else
                        fPilha.DrawString(fDadosXML.Tables("prod").Rows(R).Item("cProd"), fFonteCourierNew7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                    End If

                    ' Multi-line mode prints the first 35 description characters beside the code
                    ' at x = 72.
                    fPilha.DrawString(Mid(TMPDescItens, 1, 35), fFonteCourierNew7, Brushes.Black, 72, TMPPosY, New System.Drawing.StringFormat)

                    'Quebra de linha1
                    TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
                    ' Continuation lines of 47 characters start at x = 0: characters 36-82, 83-129
                    ' and 130-176. A 100-character description uses two of them, and anything past
                    ' 176 is not printed.
                    If Len(TMPDescItens) > 35 Then
                        fPilha.DrawString(Mid(TMPDescItens, 36, 47), fFonteCourierNew7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                        TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
                    End If

                    'Quebra de linha2
                    If Len(TMPDescItens) > 82 Then
                        fPilha.DrawString(Mid(TMPDescItens, 83, 47), fFonteCourierNew7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                        TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
                    End If

                    'Quebra de linha3
                    If Len(TMPDescItens) > 129 Then
                        fPilha.DrawString(Mid(TMPDescItens, 130, 47), fFonteCourierNew7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                        TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
                    End If

                    ' Same whole-number test as in single-line mode, drawn right-aligned at x =
                    ' 50.
                    If CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("qCom"), ".", ",")) = CInt(Replace(fDadosXML.Tables("prod").Rows(R).Item("qCom"), ".", ",")) Then
                        fPilha.DrawString(CInt(Replace(fDadosXML.Tables("prod").Rows(R).Item("qCom"), ".", ",")), fFonteCourierNew7, Brushes.Black, 50, TMPPosY, fAlinhamentoDireita)
                    Else
                        fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("qCom"), ".", ",")), "###,###,##0.00####"), fFonteCourierNew7, Brushes.Black, 50, TMPPosY, fAlinhamentoDireita)
                    End If

                    fPilha.DrawString(fDadosXML.Tables("prod").Rows(R).Item("uCom"), fFonteCourierNew7, Brushes.Black, 50, TMPPosY, New System.Drawing.StringFormat)

                    If fCasasDecimaisNFCe = 0 Then
                        fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vUnCom"), ".", ",")), "###,###,##0.00####"), fFonteCourierNew7, Brushes.Black, 130, TMPPosY, fAlinhamentoDireita)
                    Else
                        fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vUnCom"), ".", ",")), "###,###,##0.00" & StrDup(fCasasDecimaisNFCe - 2, "#")), fFonteCourierNew7, Brushes.Black, 130, TMPPosY, fAlinhamentoDireita)
                    End If

                    ' The four branches cover which of vDesc and vOutro exist; when neither does,
                    ' the total is vProd as given.
                    If IsDBNull(fDadosXML.Tables("prod").Rows(R).Item("vDesc")) And IsDBNull(fDadosXML.Tables("prod").Rows(R).Item("vOutro")) Then
                        fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vProd"), ".", ",")), "###,###,##0.00####"), fFonteCourierNew7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                    ElseIf Not IsDBNull(fDadosXML.Tables("prod").Rows(R).Item("vDesc")) And Not IsDBNull(fDadosXML.Tables("prod").Rows(R).Item("vOutro")) Then
                        ' With both present the discount prints with a "- " prefix, the extra
                        ' beside it, and the net total; vProd 10.00, vDesc 1.00 and vOutro 0.50
                        ' give 9,50.
                        fPilha.DrawString("- " & Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vDesc"), ".", ",")), "###,###,##0.00####"), fFonteCourierNew7, Brushes.Black, 180, TMPPosY, fAlinhamentoDireita)
                        fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vOutro"), ".", ",")), "###,###,##0.00####"), fFonteCourierNew7, Brushes.Black, 230, TMPPosY, fAlinhamentoDireita)
                        fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vProd"), ".", ",")) - CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vDesc"), ".", ",")) + CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vOutro"), ".", ",")), "###,###,##0.00####"), fFonteCourierNew7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                    ElseIf Not IsDBNull(fDadosXML.Tables("prod").Rows(R).Item("vDesc")) Then
                        ' Discount only: the discount shows negated after a leading space, and the
                        ' total is vProd - vDesc.
                        fPilha.DrawString(" " & Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vDesc"), ".", ",")) * -1, "###,###,##0.00####"), fFonteCourierNew7, Brushes.Black, 180, TMPPosY, fAlinhamentoDireita)
                        fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vProd"), ".", ",")) - CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vDesc"), ".", ",")), "###,###,##0.00####"), fFonteCourierNew7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                    Else
                        ' Extra only: the extra is shown at x = 230 and the total is vProd +
                        ' vOutro.
                        fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vOutro"), ".", ",")), "###,###,##0.00####"), fFonteCourierNew7, Brushes.Black, 230, TMPPosY, fAlinhamentoDireita)
                        fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vProd"), ".", ",")) + CDbl(Replace(fDadosXML.Tables("prod").Rows(R).Item("vOutro"), ".", ",")), "###,###,##0.00####"), fFonteCourierNew7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                    End If

                    TMPPosY = TMPPosY + fEspacamentoEntreLinhas9
                Next
            End If

            TMPPosY = TMPPosY + 2
            fPilha.DrawLine(fCaneta, 0, TMPPosY, TMPquebra, TMPPosY)
            TMPPosY = TMPPosY + 2

            'Qtde. total de itens
            fPilha.DrawString("Qtde. total de itens", fFonteArial7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
            ' The item count is the number of prod rows, not the sum of quantities.
            fPilha.DrawString(fDadosXML.Tables("prod").Rows.Count, fFonteArial7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
            ' Below, a total counts as zero only when its text is exactly "0.00"; any other text
            ' in vDesc, vOutro, vFrete or vSeg selects the itemised breakdown ending in vNF.
            TMPPosY = TMPPosY + fEspacamentoEntreLinhas9

            'Valor Total
            If fDadosXML.Tables("ICMSTot").Rows(0).Item("vDesc") <> "0.00" Or
              fDadosXML.Tables("ICMSTot").Rows(0).Item("vOutro") <> "0.00" Or
              fDadosXML.Tables("ICMSTot").Rows(0).Item("vFrete") <> "0.00" Or
              fDadosXML.Tables("ICMSTot").Rows(0).Item("vSeg") <> "0.00" Then
                'Se tiver desconto, frete ou enteada
                fPilha.DrawString("Valor total R$", fFonteArial7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("ICMSTot").Rows(0).Item("vProd"), ".", ",")), "###,###,##0.00####"), fFonteArial7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas9

                If fDadosXML.Tables("ICMSTot").Rows(0).Item("vDesc") <> "0.00" Then
                    fPilha.DrawString("Desconto R$", fFonteArial7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                    fPilha.DrawString("- " & Format(CDbl(Replace(fDadosXML.Tables("ICMSTot").Rows(0).Item("vDesc"), ".", ",")), "###,###,##0.00####"), fFonteArial7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                    TMPPosY = TMPPosY + fEspacamentoEntreLinhas9
                End If

                If fDadosXML.Tables("ICMSTot").Rows(0).Item("vFrete") <> "0.00" Then
                    fPilha.DrawString("Frete R$", fFonteArial7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                    fPilha.DrawString("+ " & Format(CDbl(Replace(fDadosXML.Tables("ICMSTot").Rows(0).Item("vFrete"), ".", ",")), "###,###,##0.00####"), fFonteArial7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                    TMPPosY = TMPPosY + fEspacamentoEntreLinhas9
                End If

                If fDadosXML.Tables("ICMSTot").Rows(0).Item("vSeg") <> "0.00" Then
                    fPilha.DrawString("Seguro R$", fFonteArial7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                    fPilha.DrawString("+ " & Format(CDbl(Replace(fDadosXML.Tables("ICMSTot").Rows(0).Item("vSeg"), ".", ",")), "###,###,##0.00####"), fFonteArial7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                    TMPPosY = TMPPosY + fEspacamentoEntreLinhas9
                End If

                If fDadosXML.Tables("ICMSTot").Rows(0).Item("vOutro") <> "0.00" Then
                    fPilha.DrawString("Acréscimo R$", fFonteArial7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                    fPilha.DrawString("+ " & Format(CDbl(Replace(fDadosXML.Tables("ICMSTot").Rows(0).Item("vOutro"), ".", ",")), "###,###,##0.00####"), fFonteArial7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                    TMPPosY = TMPPosY + fEspacamentoEntreLinhas9
                End If

                ' "Valor a Pagar" is vNF straight from the XML, not recomputed from the lines
                ' above it.
                fPilha.DrawString("Valor a Pagar R$", fFonteArialBold7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("ICMSTot").Rows(0).Item("vNF"), ".", ",")), "###,###,##0.00####"), fFonteArialBold7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
            Else
                ' With no adjustments, only the note's total vNF is printed, in bold.
                fPilha.DrawString("Valor Total R$", fFonteArialBold7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                fPilha.DrawString(Format(CDbl(Replace(fDadosXML.Tables("ICMSTot").Rows(0).Item("vNF"), ".", ",")), "###,###,##0.00####"), fFonteArialBold7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
            End If

            TMPPosY = TMPPosY + 2

            RstCondicaoPgto = New Recordset
            ' Lists each payment method name and amount linked to this movement through
            ' ItemControle.
            RstCondicaoPgto.Open("SELECT CondicoesPgto.Nome, MovimentoCondicaoPgto.Valor FROM " & fBaseCupom + "..MovimentoCondicaoPgto AS MovimentoCondicaoPgto INNER JOIN CondicoesPgto ON MovimentoCondicaoPgto.CondicaoPgto = CondicoesPgto.Codigo WHERE MovimentoCondicaoPgto.ItemControle = " & fControle, fDbGeral, True)

            ' The column header is printed only when at least one payment row exists.
            If Not RstCondicaoPgto.EOF Then
                fPilha.DrawString("FORMA PAGAMENTO", fFonteArial7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                fPilha.DrawString("VALOR PAGO R$", fFonteArial7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas9
            End If

            While Not RstCondicaoPgto.EOF
                fPilha.DrawString(RstCondicaoPgto.Fields("Nome"), fFonteArial7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                fPilha.DrawString(Format(RstCondicaoPgto.Fields("Valor"), "###,###,##0.00####"), fFonteArial7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                TMPPosY = TMPPosY + fEspacamentoEntreLinhas9
                RstCondicaoPgto.MoveNext()
            End While

            ' Reuses the recordset for a second query: the summed change for all payment rows.
            RstCondicaoPgto.Open("SELECT SUM(Troco) AS Troco FROM " & fBaseCupom + "..MovimentoCondicaoPgto AS MovimentoCondicaoPgto WHERE ItemControle = " & fControle, fDbGeral, True)

            If Not RstCondicaoPgto.EOF Then
                ' Change prints only when the sum is positive; with no payment rows SUM returns
                ' null, and ValNull supplies the fallback.
                If fCommander.ValNull(RstCondicaoPgto.Fields("Troco"), "**") > 0 Then
                    TMPPosY = TMPPosY + 2
                    fPilha.DrawString("Troco R$", fFonteArial7, Brushes.Black, 0, TMPPosY, New System.Drawing.StringFormat)
                    fPilha.DrawString(Format(RstCondicaoPgto.Fields("Troco"), "###,###,##0.00####"), fFonteArial7, Brushes.Black, TMPquebra, TMPPosY, fAlinhamentoDireita)
                    TMPPosY = TMPPosY + fEspacamentoEntreLinhas9
                End If
            End If

            'Mensagem do site

            TMPPosY = TMPPosY + 2
            fPilha.DrawLine(fCaneta, 0, TMPPosY, TMPquebra, TMPPosY)
            TMPPosY = TMPPosY + 2

            ' The lookup address comes from the emitter's state.
            fPilha.DrawString("Consulte pela Chave de Acesso em", fFonteArialBold7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)
            TMPPosY = TMPPosY + fEspacamentoEntreLinhas10
            ' States absent from getURLConsulta get an empty string, which still uses a line of
            ' height.
            fPilha.DrawString(getURLConsulta(fDadosXML.Tables("enderEmit").Rows(0).Item("UF")), fFonteArial7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)
            TMPPosY = TMPPosY + fEspacamentoEntreLinhas10

            ' Skips the first three characters of the Id attribute and prints the next 44 as
            ' eleven 4-character groups separated by spaces.
            TMPStringNFEDOC = Mid(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), 4, 4) & " " &
                              Mid(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), 8, 4) & " " &
                              Mid(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), 12, 4) & " " &
                              Mid(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), 16, 4) & " " &
                              Mid(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), 20, 4) & " " &
                              Mid(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), 24, 4) & " " &
                              Mid(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), 28, 4) & " " &
                              Mid(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), 32, 4) & " " &
                              Mid(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), 36, 4) & " " &
                              Mid(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), 40, 4) & " " &
                              Mid(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), 44, 4)

            fPilha.DrawString(TMPStringNFEDOC, fFonteArial7, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)

            TMPPosY = TMPPosY + fEspacamentoEntreLinhas9

            'QR Code do consumidor
            TMPPosY = TMPPosY + 4
            ' The settings below place the consumer and note text beside or above the QR code: X,
            ' alignment, QR size and wrap width in characters.
            Dim TMPAlinhamento As New System.Drawing.StringFormat
            Dim TmpAjustar_posx As Integer
            Dim TmpMedidaQR As Integer
            Dim TmpQtdeCaracteresQR As Integer

            ' Large layout: text centred at TMPquebra / 2, 175-unit QR, 55-character wrap. Version
            ' 4.00 uses a 110-unit QR with text from x = 110 and a 30-character wrap; other
            ' versions use 100, 105 and 33.
            If TMPCliente = 1 Then
                TMPAlinhamento = fAlinhamentoCentro
                TmpAjustar_posx = TMPquebra / 2
                TmpMedidaQR = 175
                TmpQtdeCaracteresQR = 55
            ElseIf fVersao = "4.00" Then
                TMPAlinhamento = fAlinhamentoEsquerda
                TmpAjustar_posx = 110
                TmpMedidaQR = 110
                TmpQtdeCaracteresQR = 30
            Else
                TMPAlinhamento = fAlinhamentoEsquerda
                TmpAjustar_posx = 105
                TmpMedidaQR = 100
                TmpQtdeCaracteresQR = 33
            End If
            Dim TmpPosY_TMP As Integer

            ' TmpPosY_TMP tracks the text column next to the QR separately, while TMPPosY stays at
            ' the QR's top edge until the QR is drawn.
            TmpPosY_TMP = TMPPosY + 2

            ' A dest row means an identified consumer; CNPJ is tried first, then CPF, then the
            ' foreign ID.
            If fDadosXML.Tables("dest").Rows.Count > 0 Then
                If Not IsDBNull(fDadosXML.Tables("dest").Rows(0).Item("CNPJ")) Then
                    TMPCPF_CNPJ = "CONSUMIDOR CNPJ " & fCommander.TrataMascaraDocumento(fDadosXML.Tables("dest").Rows(0).Item("CNPJ"))
                ElseIf Not IsDBNull(fDadosXML.Tables("dest").Rows(0).Item("CPF")) Then
                    ' CPF is re-masked as 000.000.000-00, which puts back leading zeros lost in
                    ' the conversion to number.
                    TMPCPF_CNPJ = "CONSUMIDOR CPF " & Format(CDbl(fDadosXML.Tables("dest").Rows(0).Item("CPF")), "000\.000\.000\-00")
                Else
                    TMPCPF_CNPJ = "CONSUMIDOR Id. Estrangeiro " & fDadosXML.Tables("dest").Rows(0).Item("idEstrangeiro")
                End If
                fPilha.DrawString(TMPCPF_CNPJ, fFonteArialBold6, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas9

                If Not IsDBNull(fDadosXML.Tables("dest").Rows(0).Item("xNome")) Then
                    ' Name and address wrap to the QR column width in 6-point monospaced bold, 8
                    ' units per line.
                    QuebraLinha(fDadosXML.Tables("dest").Rows(0).Item("xNome"), TmpQtdeCaracteresQR, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento, fFonteCourierNewBold6, fEspacamentoEntreLinhas8)
                End If

                'Endereço
                If fDadosXML.Tables("enderDest").Rows.Count > 0 Then
                    ' The address prints only when an enderDest row exists, as one string wrapped
                    ' to the column.
                    QuebraLinha(fDadosXML.Tables("enderDest").Rows(0).Item("xLgr") & ", " & fDadosXML.Tables("enderDest").Rows(0).Item("nro") & " - " & fDadosXML.Tables("enderDest").Rows(0).Item("xBairro") & " - " & fDadosXML.Tables("enderDest").Rows(0).Item("xMun") & " - " & fDadosXML.Tables("enderDest").Rows(0).Item("UF"), TmpQtdeCaracteresQR, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento, fFonteCourierNewBold6, fEspacamentoEntreLinhas8)
                End If
            Else
                TMPCPF_CNPJ = ""
                fPilha.DrawString("CONSUMIDOR NÃO IDENTIFICADO", fFonteArialBold7, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas10
            End If

            'Espaço para mudar o QrCode de Posição
            TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas9

            ' The establishment copy always carries the "Via Estabelecimento" label; the consumer
            ' copy is labelled only in contingency.
            If fViaEstabelecimento Then
                If TMPCliente = 1 Then
                    ' The large layout puts number, series, date and time on one line; the side
                    ' layouts split them over two so they fit the narrow column.
                    fPilha.DrawString("NFC-e nº " & fDadosXML.Tables("ide").Rows(0).Item("nNF") & "  Série " & fDadosXML.Tables("ide").Rows(0).Item("serie") & "  " & Format(CDate(fDadosXML.Tables("ide").Rows(0).Item("dhEmi")), "dd/MM/yyyy") & " " & Format(CDate(fDadosXML.Tables("ide").Rows(0).Item("dhEmi")), "HH:mm:ss"), fFonteArialBold6, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                    TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas10
                Else
                    fPilha.DrawString("NFC-e nº " & fDadosXML.Tables("ide").Rows(0).Item("nNF") & "  Série " & fDadosXML.Tables("ide").Rows(0).Item("serie"), fFonteArialBold6, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                    TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas10
                    fPilha.DrawString(Format(CDate(fDadosXML.Tables("ide").Rows(0).Item("dhEmi")), "dd/MM/yyyy") & " " & Format(CDate(fDadosXML.Tables("ide").Rows(0).Item("dhEmi")), "HH:mm:ss"), fFonteArialBold6, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                    TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas10
                End If
                fPilha.DrawString("Via Estabelecimento", fFonteArialBold6, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas10
            Else
                If TMPCliente = 1 Then
                    fPilha.DrawString("NFC-e nº " & fDadosXML.Tables("ide").Rows(0).Item("nNF") & "  Série " & fDadosXML.Tables("ide").Rows(0).Item("serie") & "  " & Format(CDate(fDadosXML.Tables("ide").Rows(0).Item("dhEmi")), "dd/MM/yyyy") & " " & Format(CDate(fDadosXML.Tables("ide").Rows(0).Item("dhEmi")), "HH:mm:ss"), fFonteArialBold6, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                    TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas10
                Else
                    fPilha.DrawString("NFC-e nº " & fDadosXML.Tables("ide").Rows(0).Item("nNF") & "  Série " & fDadosXML.Tables("ide").Rows(0).Item("serie"), fFonteArialBold6, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                    TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas10
                    fPilha.DrawString(Format(CDate(fDadosXML.Tables("ide").Rows(0).Item("dhEmi")), "dd/MM/yyyy") & " " & Format(CDate(fDadosXML.Tables("ide").Rows(0).Item("dhEmi")), "HH:mm:ss"), fFonteArialBold6, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                    TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas10
                End If

                If fContingencia Then
                    fPilha.DrawString("Via Consumidor", fFonteArialBold6, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                    TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas10
                End If
            End If

            ' Extra gap between the copy label and the protocol block.
            TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas9

            ' Only a return read above with a protocol has infProt; otherwise no protocol is printed.
            If FDadosRetorno.Tables.Contains("infProt") Then
                ' Only the protocol whose chNFe equals the digits of this note's Id prints, so
                ' receipts for other notes in the same answer are skipped.
                For R = 0 To FDadosRetorno.Tables("infProt").Rows.Count - 1
                    If FDadosRetorno.Tables("infProt").Rows(R).Item("chNFe") = fCommander.SoNumeros(fDadosXML.Tables("infNFe").Rows(0).Item("Id"), "") Then
                        ' A protocol number or date that cannot be read skips only that statement,
                        ' so printing continues without that line.
                        On Error Resume Next

                        fPilha.DrawString("Protocolo de Autorização: " & FDadosRetorno.Tables("infProt").Rows(R).Item("nProt"), fFonteArialBold5, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                        TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas8

                        fPilha.DrawString("Data de Autorização: " & Format(CDate(FDadosRetorno.Tables("infProt").Rows(R).Item("dhRecbto")), "dd/MM/yyyy") & " " & Format(CDate(FDadosRetorno.Tables("infProt").Rows(R).Item("dhRecbto")), "HH:mm:ss"), fFonteArialBold5, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                        TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas8

                        On Error GoTo 0
                    End If
                Next
            End If

            TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas8

            ' The banner is repeated in the QR column, in the same order as in the header:
            ' contingency first, else test environment.
            If fContingencia Then
                fPilha.DrawString("EMITIDA EM CONTINGÊNCIA", fFonteArialBold7, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas10
                fPilha.DrawString("Pendente de autorização", fFonteArial7, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas10
            ElseIf fDadosXML.Tables("ide").Rows(0).Item("tpAmb") = 2 Then
                fPilha.DrawString("EMITIDA EM AMBIENTE DE HOMOLOGAÇÃO", fFonteArialBold5, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas8
                fPilha.DrawString("SEM VALOR FISCAL", fFonteArialBold5, Brushes.Black, TmpAjustar_posx, TmpPosY_TMP, TMPAlinhamento)
                TmpPosY_TMP = TmpPosY_TMP + fEspacamentoEntreLinhas8
            End If


            ' If the XML has no qrCode element, the error is skipped and TMPValorQR is left unset.
            On Error Resume Next
            Dim TMPValorQR As String = xmlDocTMP.GetElementsByTagName("qrCode").Item(0).InnerText
            On Error GoTo 0

            TMPCodigoBarra = New MessagingToolkit.Barcode.BarcodeEncoder
            Dim TMPQRImage As Bitmap

            ' The large QR is drawn centred at the end of the text block; the side QR starts at x
            ' = 0 at the block's top.
            If TMPCliente = 1 Then
                TMPCodigoBarra.CharacterSet = "UTF-8"
                ' Level M with a 4-module quiet zone here; the small QR below uses level L and a
                ' 1-module quiet zone.
                TMPCodigoBarra.ErrorCorrectionLevel = MessagingToolkit.Barcode.QRCode.Decoder.ErrorCorrectionLevel.M
                TMPCodigoBarra.ForeColor = Color.Black
                TMPCodigoBarra.BackColor = Color.White
                TMPCodigoBarra.QuietZone = 4
                TMPCodigoBarra.Width = TmpMedidaQR
                TMPCodigoBarra.Height = TmpMedidaQR
                TMPQRImage = TMPCodigoBarra.Encode(MessagingToolkit.Barcode.BarcodeFormat.QRCode, TMPValorQR)
                TMPPosY = TmpPosY_TMP
                ' Moving TMPPosY to the text end before drawing makes the test below always take
                ' the branch that adds the QR height.
                fPilha.DrawImage(TMPQRImage, ((TMPquebra - TMPQRImage.Width) / 2), TMPPosY, TMPQRImage.Width, TMPQRImage.Height)
            Else
                TMPCodigoBarra.CharacterSet = "UTF-8"
                TMPCodigoBarra.ErrorCorrectionLevel = MessagingToolkit.Barcode.QRCode.Decoder.ErrorCorrectionLevel.L
                TMPCodigoBarra.ForeColor = Color.Black
                TMPCodigoBarra.BackColor = Color.White
                TMPCodigoBarra.QuietZone = 1
                TMPCodigoBarra.Width = TmpMedidaQR
                TMPCodigoBarra.Height = TmpMedidaQR
                TMPQRImage = TMPCodigoBarra.Encode(MessagingToolkit.Barcode.BarcodeFormat.QRCode, TMPValorQR)
                fPilha.DrawImage(TMPQRImage, 0, TMPPosY, TMPQRImage.Width, TMPQRImage.Height)

            End If
            ' Continues below the taller of the text column and the QR: 120 units of text beside a
            ' 110-unit QR resume at the text end, otherwise at the QR bottom plus 4.
            If TmpPosY_TMP - TMPPosY > TMPQRImage.Height Then
                TMPPosY = TmpPosY_TMP
            Else
                TMPPosY = TMPPosY + TMPQRImage.Height
                TMPPosY = TMPPosY + 4
            End If

            'Inclusão das observações no final da nota

            If fDadosXML.Tables("infAdic").Rows.Count > 0 Then
                ' Notes are printed only when infCpl is non-empty after trimming, under a
                ' separator.
                If Trim(fCommander.ValNull(fDadosXML.Tables("infAdic").Rows(0).Item("infCpl"), "")) <> "" Then
                    TMPPosY = TMPPosY + 2
                    fPilha.DrawLine(fCaneta, 0, TMPPosY, TMPquebra, TMPPosY)
                    TMPPosY = TMPPosY + 2

                    ' The notes wrap at 45 characters from x = 0; " ** " and line breaks in the
                    ' text force new lines in QuebraLinha.
                    QuebraLinha(Trim(fDadosXML.Tables("infAdic").Rows(0).Item("infCpl")), 45, 0, TMPPosY, New System.Drawing.StringFormat, fFonteArial7, fEspacamentoEntreLinhas9)
                End If
            End If

            ' The footer receives the altering operator's code, name and the movement's terminal.
            ImprimeRodape(TMPPosY, TMPquebra, RstMovimentoNFe.Fields("OperadorAlt"), fCommander.ValNull(RstMovimentoNFe.Fields("OperadorNome"), ""), RstMovimentoNFe.Fields("Terminal"))

            'Define se deve imprimir a via do cliente do TEF
            If fCommander.ValNull(fCommander.BuscaEntradaPadrao("TerminalPDVQuestionarImprimirViaClienteTEF", fDbGeral), "**") = 2 Then
                ' A setting of 2 appends the stored first copy of each card transaction linked to
                ' this sale's payments.
                Dim RstPrintTef As New CentralDranolix.Net.Recordset
                Dim strTef As String = ""
                Dim SQL As String

                SQL = "SELECT TEFTransacao.PrimeiraVia"
                SQL = SQL + " FROM MovimentoCondicaoPgto"
                SQL = SQL + " INNER JOIN TEFTransacao on MovimentoCondicaoPgto.Controle = TEFTransacao.ControleOrigem"
                ' This query has no database prefix, so it runs against the connection's current
                ' database, unlike the payment queries above.
                SQL = SQL + " WHERE MovimentoCondicaoPgto.ItemControle = '" & RstMovimentoNFe.Fields("Controle").ToString & "'"
                ' The CONVERT makes the text column comparable to '', so null or empty copies are
                ' filtered out in SQL.
                SQL = SQL + " AND ISNULL(CONVERT(VARCHAR(4000),TEFTransacao.PrimeiraVia),'') <> ''"
                RstPrintTef.Open(SQL, fDbGeral, True,, 10)
                Do Until RstPrintTef.EOF
                    If strTef <> "" Then
                        strTef = strTef & vbCrLf & vbCrLf
                    End If
                    ' Each copy is Base64 text decoded with code page IBM860, and copies are
                    ' separated by a blank line.
                    strTef = strTef & System.Text.Encoding.GetEncoding("IBM860").GetString(Convert.FromBase64String(RstPrintTef.Fields("PrimeiraVia")))
                    RstPrintTef.MoveNext()
                Loop
                If strTef <> "" Then
                    ' A 30-unit gap after the footer before the card-payment text.
                    TMPPosY = TMPPosY + 30
                    QuebraLinha(Trim(strTef), 45, 0, TMPPosY, New System.Drawing.StringFormat, fFonteArial7, fEspacamentoEntreLinhas9)
                End If
            End If
        End If

        ' Set even when no note row was found, so the stack always carries the caller's height
        ' limit.
        fPilha.maxHeight = byMaxHeight
    End Sub
#End Region


    ''' <summary>
    ''' Maps the emitter state code to the tax authority's NFC-e lookup page; the comparison ignores
    ''' case under Option Compare Text, and unlisted states, plus the two mapped to empty, return
    ''' "".
    ''' </summary>
    Private Function getURLConsulta(byUFEmit As String) As String

        getURLConsulta = ""

        If byUFEmit = "AC" Then
            getURLConsulta = "http://sefaznet.ac.gov.br/nfce/consulta.xhtml"
        End If
        If byUFEmit = "AM" Then
            getURLConsulta = "http://sistemas.sefaz.am.gov.br/nfceweb/formConsulta.do"
        End If
        If byUFEmit = "MA" Then
            getURLConsulta = ""
        End If
        If byUFEmit = "MT" Then
            getURLConsulta = "http://www.sefaz.mt.gov.br/nfce/consultanfce"
        End If
        If byUFEmit = "RN" Then
            getURLConsulta = "http://nfce.set.rn.gov.br/consultarNFCe.aspx"
        End If
        If byUFEmit = "RS" Then
            getURLConsulta = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx"
        End If
        If byUFEmit = "SE" Then
            getURLConsulta = ""
        End If

    End Function


    ''' <summary>
    ''' SHA-1 digest of the text's UTF-8 bytes, always 20 bytes.
    ''' </summary>
    Private Function CalculaHash(byTexto) As Byte()
        Dim TMPArray As Byte() = System.Text.Encoding.UTF8.GetBytes(byTexto)
        Dim SHA1 As New System.Security.Cryptography.SHA1CryptoServiceProvider
        CalculaHash = SHA1.ComputeHash(TMPArray)
    End Function


    ''' <summary>
    ''' Uppercase hex with the dashes removed, so bytes 0x1F and 0xA0 give "1FA0".
    ''' </summary>
    Private Function ByteToHexadecimal(byValor As Byte()) As String
        ByteToHexadecimal = BitConverter.ToString(byValor).Replace("-", "")
    End Function


    ''' <summary>
    ''' Hex of the UTF-8 bytes, so "A" gives "41" and "ç" gives "C3A7".
    ''' </summary>
    Private Function StringToHexadecimal(byTexto As String) As String
        StringToHexadecimal = BitConverter.ToString(System.Text.Encoding.UTF8.GetBytes(byTexto)).Replace("-", "")
    End Function


    ''' <summary>
    ''' Queues byTexto as wrapped lines at byPosicaoX, advancing the caller's Y by
    ''' byEspacamentoEntreLinhas for every line drawn. Wrapping is greedy by words, and a word
    ''' longer than a line is cut into line-sized pieces.
    ''' </summary>
    Private Sub QuebraLinha(byTexto As String, byQtdeCaracteresLinha As Integer, byPosicaoX As Integer, ByRef byPosicaoY As Integer, byAlinhamento As System.Drawing.StringFormat, byFont As Font, byEspacamentoEntreLinhas As Integer)
        Dim TMPlinha() As String
        Dim TMPLinhaDesc() As String
        Dim TMPQuebra As Long = 1
        Dim TMPQuebraParcial As String = ""

        ' Folding CRLF to LF and then back makes bare LF and CRLF both end up as CRLF before
        ' splitting.
        byTexto = Replace(byTexto, vbCrLf, Chr(10))
        byTexto = Replace(byTexto, Chr(10), vbCrLf)
        ' " ** " counts as an explicit line break as well.
        byTexto = Replace(byTexto, " ** ", vbCrLf)
        TMPlinha = Split(byTexto, vbCrLf)

        For i = 0 To UBound(TMPlinha)
            ' A segment that fits, including an empty one, prints as is; empty segments still
            ' consume a line of height.
            If Len(TMPlinha(i)) <= byQtdeCaracteresLinha Then
                fPilha.DrawString(TMPlinha(i), byFont, Brushes.Black, byPosicaoX, byPosicaoY, byAlinhamento)
                byPosicaoY = byPosicaoY + byEspacamentoEntreLinhas
            Else
                TMPQuebraParcial = ""

                'Separando palavra por palavra da quebra
                TMPLinhaDesc = Split(TMPlinha(i), " ")

                ' Greedy fill: with width 10, "abc defgh ijk" gives "abc defgh" (9 characters) and
                ' then "ijk".
                For X = 0 To UBound(TMPLinhaDesc)
                    'Se não tem nada mais que tem uma palavra
                    If (TMPQuebraParcial = "" And Len(TMPLinhaDesc(X)) <= byQtdeCaracteresLinha) Or
                    Len(TMPQuebraParcial & " " & TMPLinhaDesc(X)) <= byQtdeCaracteresLinha Then
                        If TMPQuebraParcial <> "" Then
                            TMPQuebraParcial = TMPQuebraParcial & " "
                        End If
                        TMPQuebraParcial = TMPQuebraParcial & TMPLinhaDesc(X)
                    ElseIf TMPQuebraParcial = "" Then
                        TMPQuebra = 1
                        While (Len(Mid(TMPLinhaDesc(X), TMPQuebra, Len(TMPLinhaDesc(X)))) > byQtdeCaracteresLinha)
                            fPilha.DrawString(Mid(TMPLinhaDesc(X), TMPQuebra, byQtdeCaracteresLinha), byFont, Brushes.Black, byPosicaoX, byPosicaoY, byAlinhamento)
                            byPosicaoY = byPosicaoY + byEspacamentoEntreLinhas

                            TMPQuebra = TMPQuebra + byQtdeCaracteresLinha
                        End While

                        TMPQuebraParcial = Mid(TMPLinhaDesc(X), TMPQuebra, Len(TMPLinhaDesc(X)))
                    Else
                        ' Flushes the full line and steps X back so the same word is tried again
                        ' on the now-empty line.
                        fPilha.DrawString(TMPQuebraParcial, byFont, Brushes.Black, byPosicaoX, byPosicaoY, byAlinhamento)
                        byPosicaoY = byPosicaoY + byEspacamentoEntreLinhas
                        TMPQuebraParcial = ""
                        X = X - 1
                    End If
                Next

                ' Whatever remains of the segment is printed before the next segment starts, so
                ' segments never share a line.
                If TMPQuebraParcial <> "" Then
                    fPilha.DrawString(TMPQuebraParcial, byFont, Brushes.Black, byPosicaoX, byPosicaoY, byAlinhamento)
                    byPosicaoY = byPosicaoY + byEspacamentoEntreLinhas

                    TMPQuebraParcial = ""
                End If
            End If
        Next

        If TMPQuebraParcial <> "" Then
            fPilha.DrawString(TMPQuebraParcial, byFont, Brushes.Black, byPosicaoX, byPosicaoY, byAlinhamento)
            byPosicaoY = byPosicaoY + byEspacamentoEntreLinhas
        End If
    End Sub


    ''' <summary>
    ''' Queues a generic slip: optional branch header, optional title, the text, optional Code128
    ''' barcode and optional footer. Width is capped at 285, and byMaxHeight ends up on the stack.
    ''' </summary>
    Public Sub ProcessarTexto(byWidth As Integer, byFilial As Long, byTexto As String, Optional byTitulo As String = "",
                              Optional bySuprimentoSangria As Boolean = False, Optional byOperadorCodigo As Integer = 0,
                              Optional byOperadorNome As String = "", Optional byTerminal As Integer = 0,
                              Optional byMaxHeight As Integer = 0, Optional byBarra As String = "",
                              Optional byImprimirCabecalhoRodape As Boolean = True)

        Dim TMPPosY As Single = 0
        Dim TMPquebra As Integer = byWidth

        If TMPquebra > 285 Then
            TMPquebra = 285
        End If

        ' Fonts must exist before the header, and the new stack drops anything queued before.
        CarregaVariaveis()


        fPilha = New PilhaADD(fPDFWriter, fPDF)
        fPilha.Clear()

        If byImprimirCabecalhoRodape Then
            ImprimeCabecalho(TMPPosY, TMPquebra, byFilial)
        End If

        ' The title uses 10-point bold with a 15-unit advance.
        If byTitulo <> "" Then
            fPilha.DrawString(byTitulo, fFonteArialBold10, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)
            TMPPosY = TMPPosY + fEspacamentoEntreLinhas15
        End If

        ' Supply/withdrawal text is drawn as one centred line with no wrapping; other text wraps
        ' at 40 characters in 8-point monospace.
        If bySuprimentoSangria Then
            fPilha.DrawString(byTexto, fFonteArialBold8, Brushes.Black, TMPquebra / 2, TMPPosY, fAlinhamentoCentro)
            TMPPosY = TMPPosY + fEspacamentoEntreLinhas12
        Else
            QuebraLinha(byTexto, fQtdeCaracteres, 0, TMPPosY, fAlinhamentoEsquerda, fFonteCourierNew8, fEspacamentoEntreLinhas10)
        End If

        If byBarra <> "" Then
            Dim TMPImagemBarra As Bitmap

            ' Requests a Code128 image 50 narrower than the receipt and 50 high; the
            ' error-correction and character-set settings are carried in the same encoder setup.
            TMPImagemBarra = (New MessagingToolkit.Barcode.BarcodeEncoder With {
                               .CharacterSet = "UTF-8",
                               .ErrorCorrectionLevel = MessagingToolkit.Barcode.QRCode.Decoder.ErrorCorrectionLevel.M,
                               .ForeColor = Color.Black,
                               .BackColor = Color.White,
                               .QuietZone = 4,
                               .Width = TMPquebra - 50,
                               .Height = 50
                             }).Encode(MessagingToolkit.Barcode.BarcodeFormat.Code128, byBarra)

            ' Centred when narrower than the receipt: a 235-wide image on 285 starts at x = 25.
            If TMPImagemBarra.Width < TMPquebra Then
                fPilha.DrawImage(TMPImagemBarra, ((TMPquebra - TMPImagemBarra.Width) / 2), TMPPosY, TMPImagemBarra.Width, TMPImagemBarra.Height)
            Else
                fPilha.DrawImage(TMPImagemBarra, 0, TMPPosY, TMPImagemBarra.Width, TMPImagemBarra.Height)
            End If

            TMPPosY = TMPPosY + TMPImagemBarra.Height
        End If

        If byImprimirCabecalhoRodape Then
            ImprimeRodape(TMPPosY, TMPquebra, byOperadorCodigo, byOperadorNome, byTerminal)
        End If

        ' Passed through to the stack for the printing code; 0 when the caller omits it.
        fPilha.maxHeight = byMaxHeight
    End Sub


    ''' <summary>
    ''' Queues a sale-control slip: header, text, the movement's date and order, a Code128 barcode
    ''' of byControle with its caption, and the footer.
    ''' </summary>
    Public Sub ProcessarTextoComBarra(byWidth As Integer, byFilial As Long, byTexto As String, byControle As Double,
                              Optional byOperadorCodigo As Integer = 0,
                              Optional byOperadorNome As String = "", Optional byTerminal As Integer = 0,
                              Optional byMaxHeight As Integer = 0)

        Dim TMPPosY As Single = 0
        Dim TMPquebra As Integer = byWidth
        Dim RstTemp As Recordset = New Recordset

        If TMPquebra > 285 Then
            TMPquebra = 285
        End If

        CarregaVariaveis()

        ' A control with no Movimento row shows a message box and returns before a new stack is
        ' made, leaving fPilha as it was.
        RstTemp.Open(
            "SELECT Movimento.Pedido, Movimento.Data" &
            " FROM Movimento" &
            " WHERE Movimento.Controle = " & byControle, fDbGeral, True)

        If RstTemp.EOF Then
            MsgBox("Movimento não econtrado!", vbCritical, "Mensagem")
            Exit Sub
        End If

        fPilha = New PilhaADD(fPDFWriter, fPDF)
        fPilha.Clear()

        ImprimeCabecalho(TMPPosY, TMPquebra, byFilial)

        ' Centred lines wrap at 49 characters, 12 units apart.
        QuebraLinha(byTexto, 49, TMPquebra / 2, TMPPosY, fAlinhamentoCentro, fFonteArialBold8, fEspacamentoEntreLinhas12)
        TMPPosY = TMPPosY + 10

        QuebraLinha("Data " & Format(RstTemp.Fields("Data"), "dd/MM/yyyy"), 49, TMPquebra / 2, TMPPosY, fAlinhamentoCentro, fFonteArialBold8, fEspacamentoEntreLinhas12)
        QuebraLinha("Pedido " & RstTemp.Fields("Pedido"), 49, TMPquebra / 2, TMPPosY, fAlinhamentoCentro, fFonteArialBold8, fEspacamentoEntreLinhas12)
        TMPPosY = TMPPosY + 10

        Dim TMPImagemBarra As Bitmap

        ' The Double control value becomes the barcode content through implicit string conversion.
        TMPImagemBarra = (New MessagingToolkit.Barcode.BarcodeEncoder With {
                           .CharacterSet = "UTF-8",
                           .ErrorCorrectionLevel = MessagingToolkit.Barcode.QRCode.Decoder.ErrorCorrectionLevel.M,
                           .ForeColor = Color.Black,
                           .BackColor = Color.White,
                           .QuietZone = 4,
                           .Width = TMPquebra - 50,
                           .Height = 50
                         }).Encode(MessagingToolkit.Barcode.BarcodeFormat.Code128, byControle)

        If TMPImagemBarra.Width < TMPquebra Then
            fPilha.DrawImage(TMPImagemBarra, ((TMPquebra - TMPImagemBarra.Width) / 2), TMPPosY, TMPImagemBarra.Width, TMPImagemBarra.Height)
        Else
            fPilha.DrawImage(TMPImagemBarra, 0, TMPPosY, TMPImagemBarra.Width, TMPImagemBarra.Height)
        End If

        ' The caption is queued at the barcode's top Y; with a 50-high image the cursor then moves
        ' 12 + 50 - 23 = 39 before the control number.
        QuebraLinha("CHAVE DE CONTROLE DA VENDA", 49, TMPquebra / 2, TMPPosY, fAlinhamentoCentro, fFonteArialBold7, fEspacamentoEntreLinhas12)
        TMPPosY = TMPPosY + TMPImagemBarra.Height - 23

        QuebraLinha(byControle, 49, TMPquebra / 2, TMPPosY, fAlinhamentoCentro, fFonteArialBold7, fEspacamentoEntreLinhas12)

        ImprimeRodape(TMPPosY, TMPquebra, byOperadorCodigo, byOperadorNome, byTerminal)

        fPilha.maxHeight = byMaxHeight
    End Sub


    ''' <summary>
    ''' Queues an installment booklet for a title, or for the title of a sale when
    ''' byControleMovimento &gt; 0. It returns True only when the first filtered query finds rows;
    ''' otherwise nothing is queued and fPilha is untouched.
    ''' </summary>
    Public Function ImprimirCarne(byWidth As Integer, byControle As Double, byControleMovimento As Double, Optional byOperadorCodigo As Integer = 0,
                              Optional byOperadorNome As String = "", Optional byTerminal As Integer = 0,
                              Optional byMaxHeight As Integer = 0) As Boolean

        Dim TMPPosY As Single = 0
        Dim TMPquebra As Integer = byWidth
        Dim RstTEMP As Recordset = New Recordset
        Dim RstTMP As Recordset = New Recordset
        Dim RstTeste As Recordset = New Recordset

        Dim TMPBaseGeral As String
        Dim TMPBaseCupom As String
        Dim TMP_SQL As String
        Dim TMPVlrMovimento As Decimal
        Dim TMPNrLinhasEmBrancoNaParcela As Integer
        Dim TMPImprimirBarraParcelamento As String
        Dim TMPImprimirSeparadorParcelas As Integer
        Dim TMPNomeCliente As String = ""
        Dim TMPImagemBarra As Bitmap

        ' 41 characters per line, the width the row columns below add up to.
        Dim TMPTamanhoLinha As Integer = 41

        ImprimirCarne = False

        ' Under Option Compare Text this test ignores case; an offline cupom base pairs with PDV
        ' for customers, anything else with GERAL/CRP0001.
        If fBaseCupom = "CUPOMOFFLINE" Then
            TMPBaseGeral = "PDV"
            TMPBaseCupom = "CUPOMOFFLINE"
        Else
            TMPBaseGeral = "GERAL"
            TMPBaseCupom = "CRP0001"
        End If

        'Busca as parcelas do título (pela venda ou pelo título)
        If byControleMovimento > 0 Then
            TMP_SQL = "SELECT Titulo.ValorTitulo, Titulo.ControleNota, Titulo.Filial, Titulo.Titulo, Titulo.Serie, Titulo.Parcelas,"
            TMP_SQL = TMP_SQL & " TituloParcelas.Controle AS ControleParcela, TituloParcelas.Parcela, TituloParcelas.Valor, TituloParcelas.DataVcto, TipoContas.TipoAcao,"
            TMP_SQL = TMP_SQL & " TituloParcelas.Data, Forcli.Codigo AS CodigoCliente, Forcli.TipoDocumento, Forcli.Documento, Forcli.Nome AS NomeCliente, TipoContas.Nome AS NomeTipo, TituloParcelas.Tipo"
            TMP_SQL = TMP_SQL & " FROM " & TMPBaseCupom & "..Titulo AS Titulo"
            TMP_SQL = TMP_SQL & " INNER JOIN " & TMPBaseCupom & "..TituloParcelas AS TituloParcelas ON Titulo.Controle = TituloParcelas.ControleTitulo"
            TMP_SQL = TMP_SQL & " INNER JOIN " & TMPBaseCupom & "..TipoContas AS TipoContas ON TituloParcelas.Tipo = TipoContas.Codigo"
            TMP_SQL = TMP_SQL & " INNER JOIN " & TMPBaseGeral & "..Forcli AS Forcli ON Forcli.Codigo = Titulo.Forcli"
            TMP_SQL = TMP_SQL & " WHERE Titulo.ControleNota = " & byControleMovimento
            ' Restricts to titles of the sale's own customer, so titles of other customers linked
            ' to the same note are excluded.
            TMP_SQL = TMP_SQL & " AND Titulo.Forcli = (SELECT Forcli FROM " & fBaseCupom & "..Movimento WHERE Controle = " & byControleMovimento & ")"
            TMP_SQL = TMP_SQL & " AND (TipoContas.Grupo = 1 OR TituloParcelas.Tipo = 1)"
            TMP_SQL = TMP_SQL & " ORDER BY TituloParcelas.Parcela, TituloParcelas.DataVcto"
        Else
            TMP_SQL = "SELECT Titulo.ValorTitulo, Titulo.ControleNota, Titulo.Filial, Titulo.Titulo, Titulo.Serie, Titulo.Parcelas,"
            TMP_SQL = TMP_SQL & " TituloParcelas.Controle AS ControleParcela, TituloParcelas.Parcela, TituloParcelas.Valor, TituloParcelas.DataVcto, TipoContas.TipoAcao,"
            TMP_SQL = TMP_SQL & " TituloParcelas.Data, Forcli.Codigo AS CodigoCliente, Forcli.TipoDocumento, Forcli.Documento, Forcli.Nome AS NomeCliente, TipoContas.Nome AS NomeTipo, TituloParcelas.Tipo"
            TMP_SQL = TMP_SQL & " FROM " & TMPBaseCupom & "..Titulo AS Titulo"
            TMP_SQL = TMP_SQL & " INNER JOIN " & TMPBaseCupom & "..TituloParcelas AS TituloParcelas ON Titulo.Controle = TituloParcelas.ControleTitulo"
            TMP_SQL = TMP_SQL & " INNER JOIN " & TMPBaseCupom & "..TipoContas AS TipoContas ON TituloParcelas.Tipo = TipoContas.Codigo"
            TMP_SQL = TMP_SQL & " INNER JOIN " & TMPBaseGeral & "..Forcli AS Forcli ON Forcli.Codigo = Titulo.Forcli"
            TMP_SQL = TMP_SQL & " WHERE Titulo.Controle = " & byControle
            TMP_SQL = TMP_SQL & " AND (TipoContas.Grupo = 1 OR TituloParcelas.Tipo = 1)"
            TMP_SQL = TMP_SQL & " ORDER BY TituloParcelas.Parcela, TituloParcelas.DataVcto"
        End If

        ' Existence check with the Grupo/Tipo filter.
        RstTEMP.Open(TMP_SQL, fDbGeral, True)

        If Not RstTEMP.EOF Then
            ' Re-runs the query with SomaDuplicata = 1 in place of that filter, so the rows
            ' printed can differ from the ones checked; the Replace only works while the text
            ' matches the condition above exactly.
            TMP_SQL = Replace(TMP_SQL, " AND (TipoContas.Grupo = 1 OR TituloParcelas.Tipo = 1)", " AND TipoContas.SomaDuplicata = 1")

            RstTEMP.Open(TMP_SQL, fDbGeral, True)

            ' Settings: "1" turns on per-installment barcodes, 1 turns on dashed separators, and
            ' the last value gives how many blank lines follow each installment.
            TMPImprimirBarraParcelamento = CStr(fCommander.ValNull(fCommander.BuscaEntradaPadrao("TerminalPDVImprimirBarraParcelamento", fDbGeral), "**"))
            TMPImprimirSeparadorParcelas = CInt(fCommander.ValNull(fCommander.BuscaEntradaPadrao("TerminalPDVCarneImprimeSeparadorParcelas", fDbGeral), "**"))
            TMPNrLinhasEmBrancoNaParcela = CInt(fCommander.ValNull(fCommander.BuscaEntradaPadrao("TerminalPDVNumeroDeLinhasEmBrancoNasParcelasCarne", fDbGeral), "**"))

            ' The terminal's printer name decides the filler character of blank lines later.
            RstTeste.Open("SELECT ImpressoraNaoFiscal FROM PDVTerminal WHERE Codigo = " & byTerminal, fDbGeral, True)

            TMP_SQL = "SELECT ValorNota"
            TMP_SQL = TMP_SQL & " FROM " & fBaseCupom & "..Movimento"
            TMP_SQL = TMP_SQL & " WHERE Movimento.Controle = " & RstTEMP.Fields("ControleNota")
            RstTMP.Open(TMP_SQL, fDbGeral, True)

            ' Uses the sale's ValorNota when the title points to an existing movement, and
            ' otherwise the title's own value.
            If Not RstTMP.EOF And RstTEMP.Fields("ControleNota") > 0 Then
                TMPVlrMovimento = RstTMP.Fields("ValorNota")
            Else
                TMPVlrMovimento = RstTEMP.Fields("ValorTitulo")
            End If

            If (TMPquebra > 285) Then
                TMPquebra = 285
            End If

            CarregaVariaveis()

            fPilha = New PilhaADD(fPDFWriter, fPDF)
            fPilha.Clear()

            ' The header branch comes from the title's Filial.
            ImprimeCabecalho(TMPPosY, TMPquebra, RstTEMP.Fields("Filial"))

            QuebraLinha("CARNÊ", 49, TMPquebra / 2, TMPPosY, fAlinhamentoCentro, fFonteArialBold8, fEspacamentoEntreLinhas12)

            TMPPosY = TMPPosY + 2

            fPilha.DrawLine(fCaneta, 0, TMPPosY, TMPquebra, TMPPosY)

            TMPPosY = TMPPosY + 2

            ' Labels are padded with dots to 7 characters so the ": " after them lines up; other
            ' types leave the label empty.
            Select Case RstTEMP.Fields("TipoDocumento")
                Case 1
                    TMPNomeCliente = "CNPJ..."
                Case 2
                    TMPNomeCliente = "CPF...."
                Case 3
                    TMPNomeCliente = "CEI...."
                Case 4
                    TMPNomeCliente = "DI....."
            End Select

            ' The customer line is cut to 41 characters before wrapping, so it always fits one
            ' line.
            QuebraLinha(Left("Cliente: " & RstTEMP.Fields("CodigoCliente") & "  " & RstTEMP.Fields("NomeCliente"), TMPTamanhoLinha), TMPTamanhoLinha, 0, TMPPosY, fAlinhamentoEsquerda, fFonteCourierNew8, fEspacamentoEntreLinhas10)
            QuebraLinha(TMPNomeCliente & ": " & RstTEMP.Fields("Documento"), TMPTamanhoLinha, 0, TMPPosY, fAlinhamentoEsquerda, fFonteCourierNew8, fEspacamentoEntreLinhas10)
            QuebraLinha("Titulo.: " & RstTEMP.Fields("Titulo") & "-" & RstTEMP.Fields("Serie"), TMPTamanhoLinha, 0, TMPPosY, fAlinhamentoEsquerda, fFonteCourierNew8, fEspacamentoEntreLinhas10)
            QuebraLinha("Valor da Compra: " & Format(TMPVlrMovimento, "###,##0.00"), TMPTamanhoLinha, 0, TMPPosY, fAlinhamentoEsquerda, fFonteCourierNew8, fEspacamentoEntreLinhas10)

            TMPPosY = TMPPosY + 2

            fPilha.DrawLine(fCaneta, 0, TMPPosY, TMPquebra, TMPPosY)

            TMPPosY = TMPPosY + 2

            ' Column header: 3 spaces, an 11-character date column, 15 blank characters and a
            ' 12-character right-aligned value, which totals 41.
            TMP_SQL = "   " & fCommander.CFixo("VENCIMENTO ", 11, "T") & fCommander.CFixo("  ", 15, "T") & fCommander.CFixo("VALOR", 12, "N")
            QuebraLinha(TMP_SQL, TMPTamanhoLinha, 0, TMPPosY, fAlinhamentoEsquerda, fFonteCourierNew8, fEspacamentoEntreLinhas10)

            TMPPosY = TMPPosY + 2

            fPilha.DrawLine(fCaneta, 0, TMPPosY, TMPquebra, TMPPosY)

            TMPPosY = TMPPosY + 2

            Do While Not RstTEMP.EOF
                ' A barcode is drawn for real installments only, meaning Tipo not 1 and TipoAcao
                ' not 0, and only when the setting is "1"; it starts 5 below the cursor, under the
                ' text line queued next.
                If (TMPImprimirBarraParcelamento = "1" And RstTEMP.Fields("Tipo") <> 1 And RstTEMP.Fields("TipoAcao") <> 0) Then
                    'gera o código de barras com o código controle da parcela
                    TMPImagemBarra = MontaBarra(RstTEMP.Fields("ControleParcela"), TMPquebra)

                    If (TMPImagemBarra.Width < TMPquebra) Then
                        fPilha.DrawImage(TMPImagemBarra, ((TMPquebra - TMPImagemBarra.Width) / 2), TMPPosY + 5, TMPImagemBarra.Width, TMPImagemBarra.Height)
                    Else
                        fPilha.DrawImage(TMPImagemBarra, 0, TMPPosY + 5, TMPImagemBarra.Width, TMPImagemBarra.Height)
                    End If
                End If

                ' The row is prefix (3) + date (11) + type name padded to 26 - Len(value) + space
                ' + value = 41; a value of "1.234,56" leaves 18 characters for the name.
                TMP_SQL = Format(RstTEMP.Fields("Valor"), "###,##0.00")
                TMP_SQL = fCommander.CFixo(RstTEMP.Fields("NomeTipo"), 26 - Len(TMP_SQL), "T") & " " & TMP_SQL

                ' Entry-type rows show their Data with a blank prefix; installments show the
                ' two-digit parcel number and due date.
                If (RstTEMP.Fields("Tipo") = 1 Or RstTEMP.Fields("TipoAcao") = 0) Then
                    QuebraLinha("   " & fCommander.CFixo(RstTEMP.Fields("Data"), 11, "T") & TMP_SQL, TMPTamanhoLinha, 0, TMPPosY, fAlinhamentoEsquerda, fFonteCourierNew8, fEspacamentoEntreLinhas10)
                Else
                    QuebraLinha(Format(RstTEMP.Fields("Parcela"), "00") & " " & fCommander.CFixo(RstTEMP.Fields("DataVcto"), 11, "T") & TMP_SQL, TMPTamanhoLinha, 0, TMPPosY, fAlinhamentoEsquerda, fFonteCourierNew8, fEspacamentoEntreLinhas10)
                End If

                If TMPImprimirBarraParcelamento = "1" Then
                    If (RstTEMP.Fields("Tipo") <> 1 And RstTEMP.Fields("TipoAcao") <> 0) Then
                        ' Moves past the barcode, minus 5 to offset the earlier +5 start.
                        TMPPosY = TMPPosY + TMPImagemBarra.Height - 5
                    End If

                    TMPPosY = TMPPosY + 2
                    ' The row whose AbsolutePosition equals RecordCount - 1 gets no separator
                    ' line.
                    If RstTEMP.RecordCount - 1 <> RstTEMP.AbsolutePosition Then
                        'adiciona uma linha separando os carnês
                        fPilha.DrawLine(fCaneta, 0, TMPPosY, TMPquebra, TMPPosY)
                        TMPPosY = TMPPosY + 2
                    End If
                Else
                    If TMPImprimirSeparadorParcelas = 1 And Not RstTEMP.AbsolutePosition = RstTEMP.RecordCount - 1 Then
                        QuebraLinha(StrDup(TMPTamanhoLinha, "-"), TMPTamanhoLinha, 0, TMPPosY, fAlinhamentoEsquerda, fFonteCourierNew8, fEspacamentoEntreLinhas10)
                    End If

                    If RstTEMP.AbsolutePosition <> RstTEMP.RecordCount - 1 Then
                        For i = 1 To TMPNrLinhasEmBrancoNaParcela
                            ' A printer name containing the tested brand gets "." as filler
                            ' instead of a space.
                            If InStr(UCase(RstTeste.Fields("ImpressoraNaoFiscal")), "DARUMA") = 0 Then
                                'SIGTRON - SMARTPOS
                                QuebraLinha(" ", TMPTamanhoLinha, 0, TMPPosY, fAlinhamentoEsquerda, fFonteCourierNew8, fEspacamentoEntreLinhas10)
                            Else
                                'DARUMA
                                QuebraLinha(".", TMPTamanhoLinha, 0, TMPPosY, fAlinhamentoEsquerda, fFonteCourierNew8, fEspacamentoEntreLinhas10)
                            End If
                        Next
                    End If
                End If

                RstTEMP.MoveNext()
            Loop

            ImprimeRodape(TMPPosY, TMPquebra, byOperadorCodigo, byOperadorNome, byTerminal)

            ' The caller's height limit is stored only when a booklet was queued.
            fPilha.maxHeight = byMaxHeight
            ImprimirCarne = True
        End If
    End Function


    ''' <summary>
    ''' Encodes byConteudo in the barcode format numbered 13 of the toolkit's enumeration, 50
    ''' narrower than byWidth and 50 high.
    ''' </summary>
    Private Function MontaBarra(byConteudo As String, byWidth As Integer) As Bitmap
        MontaBarra = (New MessagingToolkit.Barcode.BarcodeEncoder With {
                               .CharacterSet = "UTF-8",
                               .ErrorCorrectionLevel = MessagingToolkit.Barcode.QRCode.Decoder.ErrorCorrectionLevel.M,
                               .ForeColor = Color.Black,
                               .BackColor = Color.White,
                               .QuietZone = 4,
                               .Width = byWidth - 50,
                               .Height = 50
                             }).Encode(CType(13, MessagingToolkit.Barcode.BarcodeFormat), byConteudo)
    End Function


    ''' <summary>
    ''' Queues the branch header (logo, name, CNPJ/IE, address, phone, separator) and advances the
    ''' caller's Y; an unknown branch queues nothing and leaves Y unchanged.
    ''' </summary>
    Private Sub ImprimeCabecalho(ByRef byPosicaoY As Single, byWidth As Integer, byFilial As Long, Optional byOperadorCodigo As Integer = 1)
        Dim RstTEMP As Recordset = New Recordset

        If UCase(Trim(fDbGeral.Database)) = "GERAL" Then
            RstTEMP.Open("SELECT Logo, RazaoSocial,Documento, IE, Endereco, NumeroEndereco, Bairro, Cidade, UF, Fone FROM CRP0001..Filial WHERE Codigo = " & byFilial, fDbGeral, True)
        Else
            RstTEMP.Open("SELECT Logo, RazaoSocial,Documento, IE, Endereco, NumeroEndereco, Bairro, Cidade, UF, Fone FROM Filial WHERE Codigo = " & byFilial, fDbGeral, True)
        End If

        If Not RstTEMP.EOF Then
            If fCommander.ValNull(RstTEMP.Fields("Logo"), "") <> "" Then
                Dim TMPStream As IO.Stream
                Dim TMPImage As Image

                'Imagem vai ser colocado no centro
                TMPStream = New System.IO.MemoryStream(Convert.FromBase64String(RstTEMP.Fields("Logo")))
                ' As in ProcessarRelatorio, the stream is read once to measure and again to draw.
                TMPImage = Drawing.Image.FromStream(TMPStream)

                Dim TMPAlturaImagem As Integer

                If TMPImage.Width >= byWidth Then
                    ' A logo exactly the receipt width is drawn unchanged; a wider one is scaled
                    ' down proportionally.
                    If TMPImage.Width = byWidth Then
                        TMPAlturaImagem = TMPImage.Height
                        fPilha.DrawImage(Drawing.Image.FromStream(TMPStream), 0, byPosicaoY, TMPImage.Width, TMPImage.Height)
                    Else
                        Dim TMPRateio As Double

                        ' A 570 x 100 logo on 285 gives a ratio of 0.5 and is redrawn at 285 x 50.
                        TMPRateio = byWidth / TMPImage.Width
                        TMPAlturaImagem = TMPImage.Height * TMPRateio
                        TMPImage = New Bitmap(TMPImage, New Drawing.Size(byWidth, TMPAlturaImagem))
                        fPilha.DrawImage(TMPImage, 0, byPosicaoY, byWidth, TMPAlturaImagem)
                    End If
                Else
                    ' A narrower logo is centred at its own size.
                    fPilha.DrawImage(Drawing.Image.FromStream(TMPStream), (byWidth - TMPImage.Width) / 2, byPosicaoY, TMPImage.Width, TMPImage.Height)
                End If
                ' Uses the height of TMPImage, which after scaling is the resized bitmap, plus a
                ' 5-unit gap.
                byPosicaoY = byPosicaoY + TMPImage.Height + 5
            End If

            ' Branch data prints as stored here; unlike the invoice header, CNPJ and phone are not
            ' re-masked.
            QuebraLinha(RstTEMP.Fields("RazaoSocial"), fQtdeCaracteres, byWidth / 2, byPosicaoY, fAlinhamentoCentro, fFonteArialBold8, fEspacamentoEntreLinhas12)
            fPilha.DrawString("CNPJ: " & RstTEMP.Fields("Documento") & "   IE: " & RstTEMP.Fields("IE"), fFonteArial7, Brushes.Black, byWidth / 2, byPosicaoY, fAlinhamentoCentro)
            byPosicaoY = byPosicaoY + fEspacamentoEntreLinhas9
            fPilha.DrawString(RstTEMP.Fields("Endereco") & ", " & RstTEMP.Fields("NumeroEndereco") & " - " & RstTEMP.Fields("Bairro"), fFonteArial7, Brushes.Black, byWidth / 2, byPosicaoY, fAlinhamentoCentro)
            byPosicaoY = byPosicaoY + fEspacamentoEntreLinhas9
            fPilha.DrawString(RstTEMP.Fields("Cidade") & " - " & RstTEMP.Fields("UF"), fFonteArial7, Brushes.Black, byWidth / 2, byPosicaoY, fAlinhamentoCentro)

            byPosicaoY = byPosicaoY + fEspacamentoEntreLinhas9
            ' Trim on a null field would throw, so a branch row is expected to hold a Fone value,
            ' even an empty one.
            If Trim(RstTEMP.Fields("Fone")) <> "" Then
                fPilha.DrawString("Fone: " & Trim(RstTEMP.Fields("Fone")), fFonteArial7, Brushes.Black, byWidth / 2, byPosicaoY, fAlinhamentoCentro)
                byPosicaoY = byPosicaoY + fEspacamentoEntreLinhas9
            End If

            byPosicaoY = byPosicaoY + 2
            fPilha.DrawLine(fCaneta, 0, byPosicaoY, byWidth, byPosicaoY)
            byPosicaoY = byPosicaoY + 2
        End If
    End Sub


    ''' <summary>
    ''' Queues a separator and two footer lines (operator with the current date and time, terminal
    ''' with a fixed label), advancing the caller's Y by 22 units.
    ''' </summary>
    Private Sub ImprimeRodape(ByRef byPosicaoY As Single, byWidth As Integer, byCodigoOperador As Integer,
                              byNomeOperador As String, byTerminal As Integer)
        byPosicaoY = byPosicaoY + 2
        fPilha.DrawLine(fCaneta, 0, byPosicaoY, byWidth, byPosicaoY)
        byPosicaoY = byPosicaoY + 2

        fPilha.DrawString("Operador: " & byCodigoOperador & " - " & byNomeOperador, fFonteArial7, Brushes.Black, 0, byPosicaoY, fAlinhamentoEsquerda)
        ' Uses the clock at layout time, not the note's emission time, formatted by the current
        ' culture.
        fPilha.DrawString(Today & " " & TimeOfDay, fFonteArial7, Brushes.Black, byWidth, byPosicaoY, fAlinhamentoDireita)
        byPosicaoY = byPosicaoY + fEspacamentoEntreLinhas9

        fPilha.DrawString("Terminal:" & byTerminal, fFonteArial7, Brushes.Black, 0, byPosicaoY, fAlinhamentoEsquerda)
        fPilha.DrawString("Dranolix Softwares Corporativos", fFonteArial7, Brushes.Black, byWidth, byPosicaoY, fAlinhamentoDireita)
        byPosicaoY = byPosicaoY + fEspacamentoEntreLinhas9
    End Sub
End Class
