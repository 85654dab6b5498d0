' Builds a simplified DANFE label PDF for an NF-e from its XML and its authorization protocol XML.
' Processar parses both XMLs into DataSets, queries the database for the client code, status and
' branch logo, and copies emitter, recipient, delivery, volume and total data into private fields.
' It then writes either an A6 page or, through MeiaFolha, an A4 landscape sheet; MontaTabelas and
' MontaTabelas2 stack the section tables returned by the Monta functions, which read those fields
' and re-read configuration entries through fCommander. The fields must therefore be filled before
' any Monta function runs, and one page is written per copy counted in qtdeCopias. ProcessarNovo
' is a separate path that hands the same job to configuration, XmlNFE and builder types. Option
' Compare Text makes every string "=" and "<>" here ignore case, including version checks and the
' natOP match in IgnorarCfops.
Option Compare Text

Imports System.IO
Imports System.Xml

Imports itextsharp.text
Imports itextsharp.text.pdf

Imports CentralDranolix.Net

Imports MessagingToolkit.Barcode

Public Class PDFNFeEtiqueta

#Region "Variáveis Privadas"

    ''' <summary>
    ''' Output path; Processar and MeiaFolha replace it with the derived "_etiqueta.pdf" name before
    ''' writing.
    ''' </summary>
    Private fArquivo As String
    Private fs As FileStream

    ''' <summary>
    ''' Replaced by a new Document sized for A6 or A4 landscape before anything is added, so this
    ''' initial instance is not the one written.
    ''' </summary>
    Private fPDF As New Document
    Private fPDFWriter As PdfWriter

    ''' <summary>
    ''' Margins are kept in points: 5 mm is about 14.17 pt and 6 mm about 17.01 pt; MeiaFolha
    ''' overwrites all three with larger values.
    ''' </summary>
    Private fMargemSuperior As Single = iTextSharp.text.Utilities.MillimetersToPoints(5)
    Private fMargemInferior As Single = iTextSharp.text.Utilities.MillimetersToPoints(5)
    Private fMargemEsquerdaDireita As Single = iTextSharp.text.Utilities.MillimetersToPoints(6)
    ''' <summary>
    ''' Page height and width, set just before the Document is created so that its Rectangle and
    ''' fWidthMaxTable agree.
    ''' </summary>
    Private fAltura As Single
    Private fLargura As Single
    ''' <summary>
    ''' Usable width between the side margins; every Monta function sizes its tables from this,
    ''' halving it in half-sheet mode.
    ''' </summary>
    Private fWidthMaxTable As Single
    Private fCaminhoSchema As String
    Private fXml As String
    Private fXmlProt As String
    Private fVersao As String
    ''' <summary>
    ''' Filled from the database only for homologation notes not carrying the standard homologation
    ''' recipient name, or for third-party viewing; 0 otherwise.
    ''' </summary>
    Private fCodigoCliente As Long
    Private fStatus As Integer = 0
    ''' <summary>
    ''' Third-party viewing flag; when True the client and status lookup runs regardless of
    ''' environment.
    ''' </summary>
    Private fVisualizacaoDanfeTerceiros As Boolean
    ''' <summary>
    ''' Protocol number and its formatted receipt time, taken from the protocol XML row whose chNFe
    ''' equals fChave; both stay empty if no row matches or reading fails.
    ''' </summary>
    Private fProtocolo As String
    Private fdhProtocolo As String
    Private fNomeEmit As String
    Private fNumNF As String
    Private fSerie As String
    Private fTipoNF As String
    Private fDocumentoEmit As String
    Private fIEEmit As String
    Private fEnderecoEmit As String
    Private fCidadeEmit As String
    Private fUFEmit As String
    Private fCEPEmit As String
    Private fFoneEmit As String
    Private fNomeDest As String
    Private fDocumentoDest As String
    Private fIEDest As String
    Private fEnderecoDest As String
    Private fCidadeDest As String
    Private fUFDest As String
    Private fCEPDest As String
    Private fNomeEntrega As String
    Private fDocumentoEntrega As String
    Private fIEEntrega As String
    Private fEnderecoEntrega As String
    Private fCidadeEntrega As String
    Private fUFEntrega As String
    Private fCEPEntrega As String
    Private fChave As String
    ''' <summary>
    ''' Code 128 barcode bitmap of the access key, drawn in MontaChaveDeAcesso.
    ''' </summary>
    Private fBarra As Drawing.Image
    Private fLogo As Drawing.Image
    ''' <summary>
    ''' Logo ready for iTextSharp; stays Nothing when no logo source is found, and semLogo then
    ''' tells MontaEmitente to print a blank cell.
    ''' </summary>
    Private imgLogo As iTextSharp.text.Image
    ''' <summary>
    ''' Logo path with its last four characters (the extension) removed, used as the base for the
    ''' "_etiq.jpg" file saved from the database logo.
    ''' </summary>
    Private fLogoCaminho As String
    Private fValor As String
    ''' <summary>
    ''' Volume count kept as text; "0" marks it as not informed, which MontaDestinatario prints as
    ''' "Não informado".
    ''' </summary>
    Private fQtdes As String
    Private fFilial As Integer = 0

    ''' <summary>
    ''' Set when the delivery address has replaced the recipient, so the separate delivery block is
    ''' not printed again.
    ''' </summary>
    Private trocouEndereco As Boolean
    ''' <summary>
    ''' Number of label pages to write; stays 1 unless qVol is used as the copy count.
    ''' </summary>
    Private qtdeCopias As Int16 = 1
    ''' <summary>
    ''' 1-based number of the page being built; incremented before each extra page so
    ''' MontaDestinatario can print "n/total".
    ''' </summary>
    Private contVolumes As Int16 = 1
    ''' <summary>
    ''' True when neither the branch's stored logo nor the logo file exists.
    ''' </summary>
    Private semLogo As Boolean

    'Dados do Commander
    Private fCommander As Commander
    Private fDb As Connection

    ''' <summary>
    ''' NF-e XML; first read without a schema to find the version, then reloaded with the matching
    ''' XSD.
    ''' </summary>
    Private fDs As New DataSet
    ''' <summary>
    ''' Protocol XML; only its infProt table is read.
    ''' </summary>
    Private fDSProt As New DataSet

    ''' <summary>
    ''' Fonts are created once per instance and shared by every Monta function.
    ''' </summary>
    Private mFontArial8 As Font = FontFactory.GetFont("Arial", 8)
    Private mFontArial8Bold As Font = FontFactory.GetFont("Arial", 8, Font.BOLD)

    Private mFontTimesNewRoman9 As Font = FontFactory.GetFont("Times New Roman", 9)
    Private mFontTimesNewRoman9Bold As Font = FontFactory.GetFont("Times New Roman", 9, Font.BOLD)
    Private mFontTimesNewRoman10Bold As Font = FontFactory.GetFont("Times New Roman", 10, Font.BOLD)

#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Keeps each single character that IsNumeric accepts, in order, so "NFe123" gives "123"; an
    ''' input with none, or an empty input, returns byValorDefault.
    ''' </summary>
    Public Function SoNumeros(ByVal byValor As String, Optional ByVal byValorDefault As String = "") As String
        Dim fcSerie As String
        Dim i As Int16
        Dim fcCar As String = "" : Dim fcRet As String = ""

        For i = 1 To Len(byValor)
            fcCar = Mid(byValor, i, 1)
            If IsNumeric(fcCar) Then fcRet = fcRet & fcCar
        Next

        If fcRet = "" Then fcRet = byValorDefault

        fcSerie = fcRet
        SoNumeros = fcSerie
    End Function

    ''' <summary>
    ''' Two modes chosen by byRetorna: with the "**" marker the result is numeric, with DBNull or
    ''' any non-numeric value giving 0; otherwise only DBNull is replaced by byRetorna and any other
    ''' value passes through unchanged.
    ''' </summary>
    Private Function ValNull(ByVal byValor As Object, Optional ByVal byRetorna As String = "**") As Object
        ' Numeric mode lets callers compare configuration entries with "= 1" even when the entry
        ' is missing or blank, as both become 0.
        If byRetorna = "**" Then
            If IsDBNull(byValor) Or Not IsNumeric(byValor) Then
                ValNull = 0
            Else
                ValNull = byValor
            End If
        Else
            ' Non-null values such as "abc" are returned as they are in this mode, so
            ' ValNull(DBNull.Value, " ") gives " " but ValNull("abc", " ") gives "abc".
            If IsDBNull(byValor) Then
                ValNull = byRetorna
            Else
                ValNull = byValor
            End If
        End If
    End Function

#End Region

#Region "Inicia Processo de Montagem do PDF"

    ''' <summary>
    ''' The Commander and Connection are kept for every configuration lookup and query made later,
    ''' including those inside the Monta functions.
    ''' </summary>
    Sub New(ByVal byCommander As Commander, ByVal byDb As Connection)
        fCommander = byCommander
        fDb = byDb
    End Sub

    ''' <summary>
    ''' Runs the whole label in one call: parse both XMLs, look up database data, fill the fields,
    ''' then write the PDF to a temporary file and copy it to the final "_etiqueta.pdf" path.
    ''' </summary>
    Public Sub Processar(ByVal byArquivo As String, ByVal byCaminhoSchema As String, ByVal byXML As String, ByVal byXMLProt As String, ByVal byPastaLogo As String, ByVal byFilial As Integer, ByVal byStatusCancelar As Integer, Optional ByVal byVisualizacaoDanfeTerceiros As Boolean = False)
        Dim fcSQL As String
        Dim fRsDados As New Recordset
        Dim fRsFilial As New Recordset

        fArquivo = byArquivo
        fCaminhoSchema = byCaminhoSchema
        fXml = byXML
        fXmlProt = byXMLProt
        fFilial = byFilial
        ' For "C:\logos\filial.jpg" this gives "C:\logos\filial", so the saved branch logo becomes
        ' "C:\logos\filial_etiq.jpg"; the path must end in a four-character extension such as
        ' ".jpg".
        fLogoCaminho = byPastaLogo.Substring(0, byPastaLogo.Length - 4)
        semLogo = False

        'Pega Versao utilizada para a NFE
        fDs.Reset()
        ' A schema-less read is enough to get the version and Id attributes needed to pick the XSD
        ' used below.
        fDs.ReadXml(XmlReader.Create(New StringReader(fXml)))
        fVersao = fDs.Tables("infNFe").Rows(0)("Versao")

        ' The Id attribute carries a text prefix before the key digits; stripping to digits gives
        ' the key used for the barcode, the database lookups and the protocol match.
        fChave = SoNumeros(fDs.Tables("infNFe").Rows(0)("ID"))

        Dim fcTexto As String

        Dim encoder As BarcodeEncoder

        ' The barcode is drawn at 308x60 pixels with no quiet-zone margin; PdfPCell later scales
        ' it to the cell width.
        encoder = New BarcodeEncoder
        encoder.ImageFormat = Imaging.ImageFormat.Png
        encoder.Width = 308
        encoder.Height = 60
        encoder.MarginSize = 0

        ' Code 128 subset C encodes pairs of digits, which is why the key is reduced to digits
        ' first.
        fBarra = encoder.Encode(BarcodeFormat.Code_128C, fChave)

        fVisualizacaoDanfeTerceiros = byVisualizacaoDanfeTerceiros

        fCodigoCliente = 0
        fStatus = 0

        ' tpAmb 2 is the homologation environment; the client and status lookup runs for
        ' homologation notes whose recipient name differs from the standard homologation text, or
        ' whenever third-party viewing is requested.
        If (fDs.Tables("ide").Rows(0).Item("tpAmb") = 2 And fDs.Tables("dest").Rows(0).Item("xNOME") <> "NF-E EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL") Or fVisualizacaoDanfeTerceiros = True Then
            fcSQL = "SELECT Movimento.Forcli, MovimentoNFE.Status"
            fcSQL = fcSQL & " FROM GERAL..MovimentoNFE AS MovimentoNFE"
            fcSQL = fcSQL & " LEFT JOIN GERAL..Movimento AS Movimento ON MovimentoNFE.Controle = Movimento.Controle"
            fcSQL = fcSQL & " WHERE MovimentoNFE.Chave = '" & fChave & "'"
            fRsDados.Open(fcSQL, fDb, True)

            If Not fRsDados.Eof Then
                ' Numeric mode of ValNull turns a NULL Forcli or Status into 0.
                fCodigoCliente = fCommander.ValNull(fRsDados.Fields("Forcli"), "**")
                fStatus = fCommander.ValNull(fRsDados.Fields("Status"), "**")
            End If
        End If

        ' A positive branch code reads the logo from the branch record; a branch code of 0 or less
        ' skips the logo lookup entirely and falls back to branch 1 for the name-display setting.
        If byFilial > 0 Then
            fRsFilial.Open("SELECT NFeLogotipoBase64 FROM CRP0001..Filial WHERE Codigo = " & byFilial, fDb, True)
            If fCommander.ValNull(fRsFilial.Fields("NFeLogotipoBase64"), "") <> "" Then
                ' The Base64 logo is decoded, saved as a JPEG beside the logo folder path and
                ' reloaded from that file into an iTextSharp image.
                fLogo = Drawing.Image.FromStream(New MemoryStream(Convert.FromBase64String(fRsFilial.Fields("NFeLogotipoBase64"))))
                fLogo.Save(fLogoCaminho & "_etiq.jpg", Imaging.ImageFormat.Jpeg)

                imgLogo = iTextSharp.text.Image.GetInstance(fLogoCaminho & "_etiq.jpg")
            Else
                ' With no stored logo the file given in byPastaLogo is used; if that file is
                ' missing too the label prints a blank logo cell.
                If File.Exists(byPastaLogo) Then
                    imgLogo = iTextSharp.text.Image.GetInstance(byPastaLogo)
                Else
                    semLogo = True
                End If
            End If
        Else
            fFilial = 1
        End If

        'Recarrega o XML com o schema da versão da NFE
        If fVersao <> "" Then
            ' Rebuilding the DataSet from the version's XSD creates every table and column the
            ' schema defines, so sections absent from the XML, such as entrega or vol, exist with
            ' zero rows and missing fields read as DBNull.
            fDs = Nothing
            fDs = New DataSet
            ' The schema file is looked up by version: version "4.00" reads "nfe_v4.00.xsd" from
            ' the schema folder.
            fDs.ReadXmlSchema(fCaminhoSchema & "\nfe_v" & fVersao & ".xsd")
            fDs.ReadXml(XmlReader.Create(New StringReader(fXml)))
        End If

        'Pega Protocolo de Autorização
        Try
            ' Any failure reading the protocol is caught, leaving fProtocolo and fdhProtocolo
            ' unset so the label still prints without them.
            fDSProt.ReadXml(XmlReader.Create(New StringReader(fXmlProt)))

            ' Every infProt row is checked; if several carry this key, the last one wins.
            For i As Integer = 0 To fDSProt.Tables("infProt").Rows.Count - 1
                If fDSProt.Tables("infProt").Rows(i)("chNFe") = fChave Then
                    fProtocolo = fDSProt.Tables("infProt").Rows(i)("nProt")
                    ' dhRecbto is parsed once per part and printed as day/month/year followed by
                    ' hours:minutes:seconds.
                    fdhProtocolo = Format(CDate(fDSProt.Tables("infProt").Rows(i)("dhRecbto")), "dd/MM/yyyy") & " " & Format(CDate(fDSProt.Tables("infProt").Rows(i)("dhRecbto")), "HH:mm:ss")
                End If
            Next
        Catch ex As Exception

        End Try

        'Pega Tipo da NF - Entrada e Saida
        fTipoNF = fDs.Tables("ide").Rows(0)("tpNF")
        ' The note number is parsed as a number and printed with group separators in the current
        ' culture, so 1234 prints as 1,234 or 1.234.
        fNumNF = Format(CDbl(fDs.Tables("ide").Rows(0)("nNF")), "###,###,##0")
        fSerie = fDs.Tables("ide").Rows(0)("serie")

        'Define Opção de imprimir o nome Fantasia na Emissão de Notas
        Dim byOpcaoImprimirNomeFantasia As Byte
        Dim fNomeFantasia As String = ""

        ' The setting key is the branch code padded to seven digits plus the setting name, so
        ' branch 3 reads "0000003ImprimirNomeFantasia"; an empty entry means 0, otherwise CByte
        ' converts it.
        If fCommander.BuscaEntradaPadrao(Format(fFilial, "0000000") & "ImprimirNomeFantasia", fDb) = "" Then
            byOpcaoImprimirNomeFantasia = CByte(0)
        Else
            byOpcaoImprimirNomeFantasia = CByte(fCommander.BuscaEntradaPadrao(Format(fFilial, "0000000") & "ImprimirNomeFantasia", fDb))
        End If

        fNomeFantasia = ""

        Try
            ' Missing or null xFant raises inside the Try and is ignored, leaving the trade name
            ' empty.
            If byOpcaoImprimirNomeFantasia = 1 Then fNomeFantasia = fDs.Tables("emit").Rows(0)("xFant")
        Catch ex As Exception

        End Try

        ' An empty trade name, whether the option is off or xFant is absent, falls back to the
        ' legal name xNOME.
        If fNomeFantasia = "" Then fNomeFantasia = fDs.Tables("emit").Rows(0)("xNOME")

        'Dados Emitente
        fNomeEmit = fNomeFantasia

        If Not IsDBNull(fDs.Tables("emit").Rows(0)("CNPJ")) Then
            ' CDbl drops leading zeros and the mask restores them: 12345678000100 prints
            ' "12.345.678/0001-00"; a CPF emitter with 12345678900 prints "123.456.789-00".
            fDocumentoEmit = Format(CDbl(fDs.Tables("emit").Rows(0)("CNPJ")), "00\.000\.000\/0000\-00")
        Else
            fDocumentoEmit = Format(CDbl(fDs.Tables("emit").Rows(0)("CPF")), "000\.000\.000\-00")
        End If

        fIEEmit = fDs.Tables("emit").Rows(0)("IE")

        fEnderecoEmit = fDs.Tables("enderemit").Rows(0)("xLGR") & ", " & fDs.Tables("enderemit").Rows(0)("NRO") & " - " & fDs.Tables("enderemit").Rows(0)("xbairro")
        fCidadeEmit = fDs.Tables("enderemit").Rows(0)("xmun")
        ' An 8-digit CEP such as 12345678 prints "12.345-678"; a null cep makes CDbl fail.
        fCEPEmit = Format(CDbl(fDs.Tables("enderemit").Rows(0)("cep")), "00\.000\-000")
        fUFEmit = fDs.Tables("enderemit").Rows(0)("UF")

        ' The length test is on the raw value with "0" for null; a 10-character value uses the
        ' landline mask, so 1133334444 prints "(11) 3333-4444", and any other length uses the
        ' 5-digit-prefix mask, so 11933334444 prints "(11) 93333-4444".
        If Len(fCommander.ValNull(fDs.Tables("enderemit").Rows(0)("fone"), "0")) = 10 Then
            fFoneEmit = Format(CDbl(Replace(Replace(fCommander.ValNull(fDs.Tables("enderemit").Rows(0)("fone"), "0"), "(", "", 1, -1, CompareMethod.Text), ")", "", 1, -1, CompareMethod.Text)), "\(00\) 0000\-0000")
        Else
            fFoneEmit = Format(CDbl(Replace(Replace(fCommander.ValNull(fDs.Tables("enderemit").Rows(0)("fone"), "0"), "(", "", 1, -1, CompareMethod.Text), ")", "", 1, -1, CompareMethod.Text)), "\(00\) 00000\-0000")
        End If

        'Dados Destinatario
        fNomeDest = fDs.Tables("dest").Rows(0)("xNome")

        If Not IsDBNull(fDs.Tables("dest").Rows(0)("CNPJ")) Then
            fDocumentoDest = Format(CDbl(fDs.Tables("dest").Rows(0)("CNPJ")), "00\.000\.000\/0000\-00")
        ElseIf Not IsDBNull(fDs.Tables("dest").Rows(0)("CPF")) Then
            fDocumentoDest = Format(CDbl(fDs.Tables("dest").Rows(0)("CPF")), "000\.000\.000\-00")
        Else
            Try
                ' When neither CNPJ nor CPF is present the foreign id is printed as 11 digits; a
                ' failure there leaves fDocumentoDest unset.
                fDocumentoDest = Format(CDbl(fDs.Tables("dest").Rows(0)("idEstrangeiro")), "00000000000")
            Catch ex As Exception

            End Try
        End If

        ' Null IE becomes a single space so the label shows an empty value after "IE:".
        fIEDest = ValNull(fDs.Tables("dest").Rows(0)("IE"), " ")

        fcTexto = fDs.Tables("enderdest").Rows(0)("xLgr") & ", " & fDs.Tables("enderdest").Rows(0)("nro") & " - " & fCommander.ValNull(fDs.Tables("enderdest").Rows(0)("xBairro"), " ")

        ' Address complements are read only for versions other than 1.10 and 2.00, giving text
        ' such as "Rua A, 10, Sala 2 - Centro".
        If fVersao <> "1.10" And fVersao <> "2.00" Then
            If Not IsDBNull(fDs.Tables("enderdest").Rows(0)("xCpl")) AndAlso Trim(fDs.Tables("enderdest").Rows(0)("xCpl")) <> "" Then
                fcTexto = fDs.Tables("enderdest").Rows(0)("xLgr") & ", " & fDs.Tables("enderdest").Rows(0)("nro") & ", " & fDs.Tables("enderdest").Rows(0)("xCpl") & " - " & fCommander.ValNull(fDs.Tables("enderdest").Rows(0)("xBairro"), " ")
            End If
        End If

        fEnderecoDest = fcTexto
        fCidadeDest = fDs.Tables("enderdest").Rows(0)("xMun")

        Try
            ' A missing or non-numeric recipient CEP is ignored and prints empty; valid values
            ' print as "12345-678".
            fCEPDest = Format(CDbl(fDs.Tables("enderdest").Rows(0)("CEP")), "00000-000")
        Catch ex As Exception

        End Try

        fUFDest = fDs.Tables("enderdest").Rows(0)("UF")

        ' vNF uses a dot as decimal point; turning it into a comma lets CDbl parse it under a
        ' comma-decimal culture, so "1234.5" becomes 1234.5 and prints "1.234,50".
        fValor = Format(CDbl(Replace(fDs.Tables("ICMSTot").Rows(0)("vNF"), ".", ",", 1, -1, CompareMethod.Text)), "###,###,##0.00")

        ' The vol table exists because of the schema, so a note without volumes has zero rows here
        ' and fQtdes becomes "0".
        If fDs.Tables("vol").Rows.Count > 0 Then
            If Not IsDBNull(fDs.Tables("vol").Rows(0)("qVol")) Then
                fQtdes = fCommander.ValNull(fDs.Tables("vol").Rows(0)("qVol"), "0")

                ' With NFEImpressaoCopiasVolumes set to 1 and the nature of operation not listed
                ' in the ignore setting, qVol becomes the page count: qVol 3 writes three labels
                ' numbered 1/3, 2/3 and 3/3.
                If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoCopiasVolumes", fDb), "**") = 1 Then
                    If Not IgnorarCfops() Then
                        ' A qVol of 0 or less keeps qtdeCopias at 1.
                        If Convert.ToInt16(fQtdes) > 0 Then qtdeCopias = Convert.ToInt16(fQtdes)
                    End If
                End If
            Else
                fQtdes = "0"
            End If
        Else
            fQtdes = "0"
        End If

        'Dados Entrega
        If fVersao <> "1.10" And fVersao <> "2.00" And fVersao <> "3.10" Then
            ' Delivery data is read only for versions other than 1.10, 2.00 and 3.10, and only
            ' when the note has an entrega row.
            If fDs.Tables("entrega").Rows.Count > 0 Then
                fNomeEntrega = fDs.Tables("entrega").Rows(0)("xNome")

                If Not IsDBNull(fDs.Tables("entrega").Rows(0)("CNPJ")) Then
                    ' An empty CNPJ string is skipped as well as a null one, leaving the delivery
                    ' document empty.
                    If fDs.Tables("entrega").Rows(0)("CNPJ") <> "" Then fDocumentoEntrega = Format(CDbl(fCommander.ValNull(fDs.Tables("entrega").Rows(0)("CNPJ"), "**")), "00\.000\.000\/0000\-00")
                ElseIf Not IsDBNull(fDs.Tables("entrega").Rows(0)("CPF")) Then
                    If fDs.Tables("entrega").Rows(0)("CPF") <> "" Then fDocumentoEntrega = Format(CDbl(fDs.Tables("entrega").Rows(0)("CPF")), "000\.000\.000\-00")
                End If

                ' Delivery address text is built as for the recipient, adding the complement only
                ' when it is present and not blank.
                fIEEntrega = ValNull(fDs.Tables("entrega").Rows(0)("IE"), " ")
                fcTexto = fDs.Tables("entrega").Rows(0)("xLgr") & ", " & fDs.Tables("entrega").Rows(0)("nro") & " - " & fCommander.ValNull(fDs.Tables("entrega").Rows(0)("xBairro"), " ")

                If Not IsDBNull(fDs.Tables("entrega").Rows(0)("xCpl")) AndAlso Trim(fDs.Tables("entrega").Rows(0)("xCpl")) <> "" Then
                    fcTexto = fDs.Tables("entrega").Rows(0)("xLgr") & ", " & fDs.Tables("entrega").Rows(0)("nro") & ", " & fDs.Tables("entrega").Rows(0)("xCpl") & " - " & fCommander.ValNull(fDs.Tables("entrega").Rows(0)("xBairro"), " ")
                End If

                fEnderecoEntrega = fcTexto

                If Not IsDBNull(fDs.Tables("entrega").Rows(0)("CEP")) Then
                    fCEPEntrega = Format(CDbl(fDs.Tables("entrega").Rows(0)("CEP")), "00000-000")
                End If

                fCidadeEntrega = fDs.Tables("entrega").Rows(0)("xMun")
                fUFEntrega = fDs.Tables("entrega").Rows(0)("UF")

                ' With NFEImpressaoTrocarEndereco set to 1 the delivery party fully replaces the
                ' recipient fields, and trocouEndereco then stops the separate delivery block from
                ' printing.
                If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoTrocarEndereco", fDb), "**") = 1 Then
                    fNomeDest = fNomeEntrega
                    fDocumentoDest = fDocumentoEntrega
                    fIEDest = fIEEntrega
                    fEnderecoDest = fEnderecoEntrega
                    fCidadeDest = fCidadeEntrega
                    fUFDest = fUFEntrega
                    fCEPDest = fCEPEntrega

                    trocouEndereco = True
                End If
            End If
        End If

        ' Half-sheet mode writes its own file in MeiaFolha; the branch below writes the A6 label.
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            MeiaFolha()
        Else
            ' iTextSharp's A6 is 297x420 pt; with 17.01 pt side margins the usable width is about
            ' 263 pt.
            fAltura = PageSize.A6.Height
            fLargura = PageSize.A6.Width
            fWidthMaxTable = fLargura - (fMargemEsquerdaDireita * 2)

            ' The last four characters are replaced, so "nota.pdf" becomes "nota_etiqueta.pdf"; an
            ' existing file of that name is deleted first.
            fArquivo = (fArquivo.Substring(0, fArquivo.Length - 4)) & "_etiqueta.pdf"

            If File.Exists(fArquivo) Then File.Delete(fArquivo)
            ' Closes a stream left from an earlier run on this instance before the temporary file
            ' is recreated.
            If Not fs Is Nothing Then fs.Close()

            ' Pages are first written to "<output>.tmp", then copied to the final name below.
            fs = New FileStream(fArquivo & ".tmp", FileMode.Create)
            Try
            fPDF = New Document(New Rectangle(fLargura, fAltura), fMargemEsquerdaDireita, fMargemEsquerdaDireita, fMargemSuperior, fMargemInferior)
            fPDFWriter = PdfWriter.GetInstance(fPDF, fs)

            fPDF.Open()

            MontaTabelas()

            ' contVolumes starts at 1 for the first page; each pass adds a page and increments it,
            ' so qtdeCopias 3 gives pages 1, 2 and 3, and the loop ends when the counter reaches
            ' the copy count.
            If qtdeCopias > 1 Then
                Do
                    fPDF.NewPage()

                    contVolumes += +1

                    MontaTabelas()

                Loop While contVolumes <> qtdeCopias
            End If

            fPDF.Close()
            Finally
                ' The temporary stream is closed even if building a page throws, so the file is
                ' not left open.
                fs.Close()
            End Try

            ' The temporary PDF is read back and written through a PdfStamper into the final file,
            ' after which the temporary file is deleted.
            Dim reader As New PdfReader(fArquivo & ".tmp")

            Using stream As New FileStream(fArquivo, FileMode.Create, FileAccess.Write, FileShare.None)
                Dim stamper = New PdfStamper(reader, stream)

                For i As Int32 = 1 To reader.NumberOfPages Step 1
                    Dim font As Font = FontFactory.GetFont(iTextSharp.text.FontFactory.HELVETICA, 7, Font.BOLD)

                Next

                stamper.Dispose()
            End Using

            reader.Close()
            If File.Exists(fArquivo & ".tmp") Then
                File.Delete(fArquivo & ".tmp")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the same label through separate helper types: settings go into a ConfigEtiquetaNFE,
    ''' note data into a DadosNota, and an IDanfeEtiquetaBuilder assembles the sections for
    ''' DranolixPDFGenerator.
    ''' </summary>
    Public Sub ProcessarNovo(ByVal byArquivo As String, ByVal byCaminhoSchema As String, ByVal byXML As String, ByVal byXMLProt As String, ByVal byPastaLogo As String, ByVal byFilial As Integer, ByVal byStatusCancelar As Integer, Optional ByVal byVisualizacaoDanfeTerceiros As Boolean = False)

        Dim configManager As New ConfigEtiquetaNFE()
        ' Caminhos gerados a partir das pastas recebidas
        Dim pastaDestino As String = System.IO.Path.GetDirectoryName(byArquivo)
        ' The logo file sits beside byPastaLogo with "_etiq.jpg" replacing its extension, matching
        ' the name Processar saves.
        Dim pastaLogo As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(byPastaLogo), System.IO.Path.GetFileNameWithoutExtension(byPastaLogo) & "_etiq.jpg")

        configManager.ImprimirNomeFantasia = BuscaEtiquetaConfig.ImprimirNomeFantasiaConfig(byFilial, fCommander, fDb)
        configManager.ImprimirMeiaFolha = BuscaEtiquetaConfig.EtiquetaModoMeiaFolhaA4(fCommander, fDb)
        ' The logo is on unless NFEImpressaoRemoveLogotipo is 1; missing or non-numeric entries
        ' count as 0.
        configManager.UsarLogo = Not (ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoRemoveLogotipo", fDb), "**") = 1)
        If configManager.UsarLogo Then
            configManager.Logo = BuscaEtiquetaConfig.BuscaLogo(byFilial, pastaLogo, fDb)
            ' Without a stored or saved logo the header goes without it, as semLogo does in Processar.
            configManager.UsarLogo = configManager.Logo IsNot Nothing
        End If

        ' Both flags use ValNull's numeric mode, so only an entry equal to 1 turns them on.
        configManager.ImprimirDestinatarioReduzido = (ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoReduzirDestinatario", fDb), "**") = 1)

        configManager.ImprimirItens = (ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoAdicionaItens", fDb), "**") = 1)


        Dim dadosNota As New DadosNota()

        ' The key read here is passed to the protocol lookup, so the NFE data must be read before
        ' the protocol.
        dadosNota.NFE = XmlNFE.RetornaDadosNfeXml(byXML, byCaminhoSchema)
        dadosNota.Protocolo = XmlNFE.RetornaDadosProtocoloNfeXml(byXMLProt, dadosNota.NFE.Chave)
        ' An unreadable protocol gives Nothing; the label then prints without it, as Processar does.
        If dadosNota.Protocolo Is Nothing Then dadosNota.Protocolo = New DadosProtocoloNFE
        ' The remaining XmlNFE calls receive no XML; they follow RetornaDadosNfeXml in this order.
        dadosNota.Identificacao = XmlNFE.RetornaDadosIdentificacaoNfeXml(byVisualizacaoDanfeTerceiros)
        dadosNota.Emitente = XmlNFE.RetornaDadosEmitenteNfe(configManager.ImprimirNomeFantasia)
        dadosNota.Destinatario = XmlNFE.RetornaDadosDestinatario(dadosNota.NFE.Versao)
        dadosNota.Itens = XmlNFE.RetornaDadosItens()
        dadosNota.Volume = XmlNFE.RetornaDadosVolume()
        dadosNota.ValorTotal = XmlNFE.RetornaValorTotal()
        dadosNota.NotaSemClienteDefinido()


        ' Half-sheet mode picks the A4 builder and otherwise the A6 builder; both receive the same
        ' section calls in the same order.
        Dim etiquetaContainer As IDanfeEtiquetaBuilder
        If (configManager.ImprimirMeiaFolha) Then
            etiquetaContainer = New MontaEtiquetaMeiaFolhaA4()
        Else
            etiquetaContainer = New MontaEtiquetaA6()
        End If

        etiquetaContainer.AddTitulo()
        etiquetaContainer.AddChaveDeAcesso(dadosNota.NFE.Chave)
        etiquetaContainer.AddProtocolo(dadosNota.Identificacao.Tipo, dadosNota.Identificacao.Numero, dadosNota.Identificacao.Serie, dadosNota.Protocolo.Protocolo, dadosNota.Protocolo.DataHoraRecebimento)
        etiquetaContainer.AddEmitente(configManager.UsarLogo, configManager.Logo, dadosNota.Emitente)
        etiquetaContainer.AddDestinatario(configManager.ImprimirDestinatarioReduzido, configManager.ImprimirItens, dadosNota.Destinatario, dadosNota.ValorTotal)

        ' Unlike Processar, the output name comes from the access key: key digits plus
        ' "_etiqueta.pdf" in byArquivo's folder.
        DranolixPDFGenerator.Generate(etiquetaContainer.Build(), System.IO.Path.Combine(pastaDestino, String.Format("{0}_etiqueta.pdf", dadosNota.NFE.Chave)))

    End Sub

    ''' <summary>
    ''' Returns True only when the note's natOP equals the NomeFiscal of one of the configured
    ''' operation codes; otherwise it returns the default False.
    ''' </summary>
    Private Function IgnorarCfops() As Boolean
        ' A list such as "5102,6102" becomes "5102','6102" so it fits inside IN ('...'); single
        ' quotes are doubled first, and a null entry becomes "0".
        Dim fcIgnorar As String = CType(ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoCopiasVolumesIgnorarCFOPS", fDb), "0"), String).Replace("'", "''").Replace(",", "','")
        Dim rsCfops As New Recordset

        Try
            ' A failing query is ignored and the loop below reads from the recordset as it stands.
            rsCfops.Open("SELECT NomeFiscal FROM OperacoesFiscais WHERE Codigo IN ('" & fcIgnorar & "')", fDb, True)
        Catch ex As Exception

        End Try

        ' The comparison ignores case because of Option Compare Text; the first match ends the
        ' search.
        Do While Not rsCfops.EOF
            If fDs.Tables("ide").Rows(0).Item("natOP") = rsCfops.Fields("NomeFiscal") Then
                IgnorarCfops = True

                Exit Do
            End If

            rsCfops.MoveNext()
        Loop
    End Function

    ''' <summary>
    ''' Writes the half-sheet label: an A4 page turned landscape with two label slots side by side,
    ''' built by MontaTabelas2, using the same temporary-file and copy steps as Processar.
    ''' </summary>
    Public Sub MeiaFolha()
        ' Swapping A4's width and height gives 842 pt wide by 595 pt tall, i.e. landscape.
        fAltura = PageSize.A4.Width
        fLargura = PageSize.A4.Height

        fMargemInferior = iTextSharp.text.Utilities.MillimetersToPoints(6)
        fMargemSuperior = iTextSharp.text.Utilities.MillimetersToPoints(6)
        fMargemEsquerdaDireita = iTextSharp.text.Utilities.MillimetersToPoints(8)

        ' With 8 mm (about 22.68 pt) side margins the usable width is about 796.6 pt, so each
        ' half-sheet label is about 398 pt wide.
        fWidthMaxTable = fLargura - (fMargemEsquerdaDireita * 2)

        fArquivo = (fArquivo.Substring(0, fArquivo.Length - 4)) & "_etiqueta.pdf"

        If File.Exists(fArquivo) Then File.Delete(fArquivo)
        If Not fs Is Nothing Then fs.Close()

        fs = New FileStream(fArquivo & ".tmp", FileMode.Create)
        fPDF = New Document(New Rectangle(fLargura, fAltura), fMargemEsquerdaDireita, fMargemEsquerdaDireita, fMargemSuperior, fMargemInferior)
        fPDFWriter = PdfWriter.GetInstance(fPDF, fs)

        fPDF.Open()

        ' Pages repeat per volume exactly as in the A6 path, each page built by MontaTabelas2.
        MontaTabelas2()

        If qtdeCopias > 1 Then
            Do
                fPDF.NewPage()

                contVolumes += +1

                MontaTabelas2()

            Loop While contVolumes <> qtdeCopias
        End If

        fPDF.Close()
        fs.Close()

        ' The temporary PDF is copied through a PdfStamper to the final name and then deleted.
        Dim reader As New PdfReader(fArquivo & ".tmp")

        Using stream As New FileStream(fArquivo, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim stamper = New PdfStamper(reader, stream)

            For i As Int32 = 1 To reader.NumberOfPages Step 1
                Dim font As Font = FontFactory.GetFont(iTextSharp.text.FontFactory.HELVETICA, 7, Font.BOLD)

            Next

            stamper.Dispose()
        End Using

        reader.Close()
        If File.Exists(fArquivo & ".tmp") Then
            File.Delete(fArquivo & ".tmp")
        End If

    End Sub

#End Region

#Region "Montando PDF"

    ''' <summary>
    ''' Adds the A6 sections top to bottom; each one is a separate table whose borders line up with
    ''' the next to look like one box.
    ''' </summary>
    Public Sub MontaTabelas()
        fPDF.Add(MontaTitulo())
        fPDF.Add(MontaChaveDeAcesso())
        fPDF.Add(MontaProtocolo())
        fPDF.Add(MontaEmitente())

        ' NFEImpressaoReduzirDestinatario set to 1 prints only name, document, IE and UF of the
        ' recipient.
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoReduzirDestinatario", fDb), "**") = 1 Then
            fPDF.Add(MontaDestinatarioReduzido())
        Else
            fPDF.Add(MontaDestinatario())
        End If

        ' The items table is added after the recipient; MontaDestinatario leaves out its quantity
        ' and total column in this case.
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoAdicionaItens", fDb), "**") = 1 Then fPDF.Add(MontaItens())

        If fVersao <> "1.10" And fVersao <> "2.00" And fVersao <> "3.10" Then
            If fDs.Tables("entrega").Rows.Count > 0 Then
                ' The delivery block prints only when the note has delivery data,
                ' NFEImpressaoRemoveEndereco is not 1 and the address was not already moved into
                ' the recipient.
                If Not (ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoRemoveEndereco", fDb), "**") = 1 Or trocouEndereco) Then
                    fPDF.Add(MontaEntrega())
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stacks the same sections as MontaTabelas into a half-width table1, then places that table in
    ''' the left cell of a full-width two-column table2, and again in the right cell unless the
    ''' right half is to be left blank.
    ''' </summary>
    Public Sub MontaTabelas2()
        Dim table1 As PdfPTable
        Dim table2 As PdfPTable
        Dim cell2 As PdfPCell
        Dim semEntrega As Boolean = False

        table1 = New PdfPTable(1)

        table1.DefaultCell.Border = 0

        ' table1 is half the usable width; the Monta functions read the half-sheet setting and
        ' size themselves to the same half, so they fit inside it.
        table1.TotalWidth = fWidthMaxTable / 2
        table1.LockedWidth = True

        table2 = New PdfPTable(2)
        table2.LockedWidth = True
        table2.TotalWidth = fWidthMaxTable

        table1.AddCell(MontaTitulo)
        table1.AddCell(MontaChaveDeAcesso)
        table1.AddCell(MontaProtocolo)
        table1.AddCell(MontaEmitente)

        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoReduzirDestinatario", fDb), "**") = 1 Then
            table1.AddCell(MontaDestinatarioReduzido)
        Else
            table1.AddCell(MontaDestinatario)
        End If

        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoAdicionaItens", fDb), "**") = 1 Then table1.AddCell(MontaItens)

        ' The delivery block is skipped for versions 1.10, 2.00 and 3.10, when there is no entrega
        ' row, when NFEImpressaoRemoveEndereco is 1, or when the address was moved into the
        ' recipient.
        If fVersao = "1.10" Or fVersao = "2.00" Or fVersao = "3.10" Then semEntrega = True

        If fDs.Tables("entrega").Rows.Count <= 0 Then semEntrega = True
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoRemoveEndereco", fDb), "**") = 1 Then semEntrega = True
        If trocouEndereco = True Then semEntrega = True

        If semEntrega = False Then table1.AddCell(MontaEntrega)

        'Célula (um bloco - Endereço da DANFE) da Tebela 2 
        cell2 = New PdfPCell()
        ' Border 8 is iTextSharp's right side, so the left copy draws the dividing line between
        ' the two halves.
        cell2.Border = 8
        cell2.AddElement(table1)
        cell2.PaddingRight = 10
        table2.AddCell(cell2)

        'Célula (um bloco - Endereço da DANFE) da Tebela 2
        If Not (ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoMeiaFolhaEmBranco", fDb), "**") = 1) Then
            ' The same table1 is added to both cells, so the right half is an identical copy;
            ' border 4 is the left side.
            cell2 = New PdfPCell()
            cell2.Border = 4
            cell2.AddElement(table1)
            cell2.PaddingLeft = 10
            table2.AddCell(cell2)
        Else
            ' With NFEImpressaoMeiaFolhaEmBranco set to 1 the right half gets an empty borderless
            ' cell, keeping table2 at two cells so the row completes.
            Dim pt As New PdfPCell
            cell2.PaddingRight = 10
            pt.Border = 0
            table2.AddCell(pt)
        End If

        ' Only table2 is added to the document, so both halves go onto the page together.
        fPDF.Add(table2)
    End Sub

    ''' <summary>
    ''' Single-cell title table; like every Monta function it uses half the usable width in
    ''' half-sheet mode and the full width otherwise.
    ''' </summary>
    Public Function MontaTitulo() As PdfPTable
        Dim table As PdfPTable
        Dim cell As PdfPCell
        Dim p As Paragraph

        'Tabela Título
        table = New PdfPTable(1)
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            table.TotalWidth = fWidthMaxTable / 2
        Else
            table.TotalWidth = fWidthMaxTable
        End If

        table.LockedWidth = True
        ' SpacingAfter 5 puts a 5 pt gap between the title and the key box.
        table.SpacingAfter = 5

        'Coluna Título
        p = New Paragraph
        p.Add(New Chunk("DANFe Simplificado - Etiqueta", mFontTimesNewRoman9Bold))
        p.Alignment = 1
        cell = New PdfPCell()
        cell.Border = 0
        cell.AddElement(p)
        table.AddCell(cell)

        Return table
    End Function

    ''' <summary>
    ''' Builds a three-row box: caption, barcode and the key digits, with the barcode and digits
    ''' drawn as one bordered area.
    ''' </summary>
    Public Function MontaChaveDeAcesso() As PdfPTable
        Dim table As PdfPTable
        Dim cell As PdfPCell
        Dim p As Paragraph
        Dim img As Image

        'Título Chave de Acesso
        table = New PdfPTable(1)
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            table.TotalWidth = fWidthMaxTable / 2
        Else
            table.TotalWidth = fWidthMaxTable
        End If

        table.LockedWidth = True

        'Imagem Chave de Acesso
        img = ImagemPDF(fBarra, Imaging.ImageFormat.Png)

        'Coluna Título
        p = New Paragraph("Chave de Acesso", mFontArial8Bold)
        p.Alignment = 1
        ' The caption cell keeps the default full border, opening the box.
        cell = New PdfPCell()
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p)
        table.AddCell(cell)

        'Coluna Imagem Chave de Acesso
        cell = New PdfPCell(img, True)
        ' Border 13 is top, left and right (1+4+8) with no bottom, and the True argument scales
        ' the barcode to the cell width.
        cell.Border = 13
        cell.HorizontalAlignment = 1
        cell.UseAscender = True
        table.AddCell(cell)

        'Coluna Chave de Acesso NFE
        p = New Paragraph(fChave, mFontArial8)
        p.Alignment = 1
        cell = New PdfPCell()
        ' Border 14 is bottom, left and right (2+4+8), so no line separates the barcode from the
        ' digits below it.
        cell.Border = 14
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p)
        table.AddCell(cell)

        Return table
    End Function

    ''' <summary>
    ''' Four-column row: the entry/exit legend, the shaded tpNF value, protocol number with its
    ''' time, and number with series.
    ''' </summary>
    Public Function MontaProtocolo()
        Dim table As PdfPTable
        Dim cell As PdfPCell
        Dim p As Paragraph

        'Tabela Protocolo
        table = New PdfPTable(4)
        table.LockedWidth = True

        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            table.TotalWidth = fWidthMaxTable / 2
        Else
            table.TotalWidth = fWidthMaxTable
        End If

        ' Widths are relative: they sum to 133.2, so on the 263 pt A6 width the columns are about
        ' 49, 16, 131 and 66 pt.
        table.SetWidths(New Single() {25, 8.3, 66.6, 33.3})

        'Coluna Entrada NF
        p = New Paragraph
        ' The legend explains the single digit shown in the next, shaded cell, which holds tpNF (0
        ' for entry, 1 for exit).
        p.Add(New Chunk("0 - Entrada", mFontArial8))
        p.Add(New Chunk(vbNewLine, p.Font))
        p.Add(New Chunk("1 - Saída", mFontArial8))
        p.Alignment = 1
        p.Leading = 10
        cell = New PdfPCell()
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p)
        table.AddCell(cell)

        'Coluna ENTRADA/SAÍDA
        p = New Paragraph
        p.Add(New Chunk(fTipoNF, mFontTimesNewRoman10Bold))
        p.Alignment = 1
        cell = New PdfPCell()
        cell.BackgroundColor = BaseColor.LightGray
        cell.PaddingTop = 5
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p)
        table.AddCell(cell)

        'Coluna Protocolo, Data
        p = New Paragraph
        ' Empty protocol fields print as a blank cell when the protocol XML had no matching row.
        p.Add(New Chunk(fProtocolo, mFontArial8))
        p.Add(New Chunk(vbNewLine, p.Font))
        p.Add(New Chunk(fdhProtocolo, mFontArial8))
        p.Alignment = 1
        p.Leading = 10
        cell = New PdfPCell()
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p)
        table.AddCell(cell)

        'Coluna Série
        p = New Paragraph
        ' fNumNF already carries group separators from Processar.
        p.Add(New Chunk("N° " & fNumNF, mFontArial8))
        p.Add(New Chunk(vbNewLine, p.Font))
        p.Add(New Chunk("Série: " & fSerie, mFontArial8))
        p.Alignment = 1
        p.Leading = 10
        cell = New PdfPCell()
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p)
        table.AddCell(cell)

        Return table
    End Function

    ''' <summary>
    ''' Emitter block: a header row, then a nested table holding an optional logo column and the
    ''' emitter text; the header goes into the outer table and the nested table becomes its second
    ''' row.
    ''' </summary>
    Public Function MontaEmitente()
        Dim table As PdfPTable
        Dim table2 As PdfPTable
        Dim cell As PdfPCell
        Dim p As Paragraph

        'Tabela Emitente
        table = New PdfPTable(1)
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            table.TotalWidth = fWidthMaxTable / 2
        Else
            table.TotalWidth = fWidthMaxTable
        End If

        table.LockedWidth = True

        'Coluna Emitente
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoRemoveLogotipo", fDb), "**") = 1 Then
            ' With NFEImpressaoRemoveLogotipo set to 1 the nested table has one column, so the
            ' text cell uses the full width.
            table2 = New PdfPTable(1)

            If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
                table2.TotalWidth = fWidthMaxTable / 2
            Else
                table2.TotalWidth = fWidthMaxTable
            End If

            table2.LockedWidth = True

            p = New Paragraph("Emitente", mFontArial8Bold)
            p.Alignment = 1
            cell = New PdfPCell()
            cell.UseAscender = True
            cell.HorizontalAlignment = 1
            cell.AddElement(p)
            table.AddCell(cell)
        Else
            ' Otherwise two columns split 25/75 put the logo to the left of the text.
            table2 = New PdfPTable(2)
            table2.LockedWidth = True

            If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
                table2.TotalWidth = fWidthMaxTable / 2
            Else
                table2.TotalWidth = fWidthMaxTable
            End If

            table2.SetWidths({25, 75})

            p = New Paragraph("Emitente", mFontArial8Bold)
            p.Alignment = 1
            cell = New PdfPCell()
            cell.UseAscender = True
            cell.HorizontalAlignment = 1
            cell.AddElement(p)
            table.AddCell(cell)

            ' Without a logo a one-space paragraph keeps the cell count, so the text still falls
            ' in the second column.
            If semLogo Then
                Dim pa As New Paragraph(" ")
                cell = New PdfPCell(pa)
            Else
                cell = New PdfPCell(imgLogo, True)
            End If

            cell.NoWrap = True
            ' Border 12 is left and right only, so the logo and text sit inside the side borders
            ' without lines between rows.
            cell.Border = 12
            cell.HorizontalAlignment = 1
            cell.VerticalAlignment = 5
            cell.UseAscender = True
            table2.AddCell(cell)
        End If

        ' Name and details go in separate paragraphs so the name can use the larger bold font.
        p = New Paragraph
        p.Leading = 10
        p.Add(New Chunk(fNomeEmit, mFontTimesNewRoman10Bold))
        p.Add(New Chunk(vbNewLine, p.Font))
        p.ExtraParagraphSpace = 0

        Dim p2 As New Paragraph
        p2.Leading = 10
        ' The "CNPJ:" caption is printed even when fDocumentoEmit holds a CPF.
        p2.Add(New Chunk("CNPJ: ", mFontArial8Bold))
        p2.Add(New Chunk(fDocumentoEmit, mFontArial8))
        p2.Add(New Chunk("    IE: ", mFontArial8Bold))
        p2.Add(New Chunk(fIEEmit & vbNewLine, mFontArial8))
        p2.Add(New Chunk("ENDEREÇO: ", mFontArial8Bold))
        p2.Add(New Chunk(fEnderecoEmit & vbNewLine, mFontArial8))
        p2.Add(New Chunk("CIDADE: ", mFontArial8Bold))
        p2.Add(New Chunk(fCidadeEmit, mFontArial8))
        p2.Add(New Chunk("    UF: ", mFontArial8Bold))
        p2.Add(New Chunk(fUFEmit & vbNewLine, mFontArial8))
        p2.Add(New Chunk("CEP: ", mFontArial8Bold))
        p2.Add(New Chunk(fCEPEmit, mFontArial8))
        p2.Add(New Chunk("    FONE: ", mFontArial8Bold))
        p2.Add(New Chunk(fFoneEmit, mFontArial8))

        cell = New PdfPCell()
        cell.Border = 12
        cell.AddElement(p)
        cell.AddElement(p2)

        table2.AddCell(cell)
        ' Adding the nested table as a cell makes it the second row under the "Emitente" header.
        table.AddCell(table2)

        Return table
    End Function

    ''' <summary>
    ''' Recipient block: with items enabled it returns just the header and recipient text; otherwise
    ''' a 75/25 row puts the recipient beside a quantity and total column.
    ''' </summary>
    Public Function MontaDestinatario()
        Dim table As PdfPTable
        Dim cell As PdfPCell
        Dim p As Paragraph

        'Tabela Principal
        table = New PdfPTable(1)

        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            table.TotalWidth = fWidthMaxTable / 2
        Else
            table.TotalWidth = fWidthMaxTable
        End If

        table.LockedWidth = True

        'Tabela 2 - Exibe (Destinatário, Quantidades e Valor Total)
        Dim table2 As PdfPTable

        'Cria TABELAS
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoAdicionaItens", fDb), "**") = 1 Then
            ' This one-column table2 is built for the items case, but that case returns before
            ' table2 is used.
            table2 = New PdfPTable(1)
            table2.LockedWidth = True

            If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
                table2.TotalWidth = fWidthMaxTable / 2
            Else
                table2.TotalWidth = fWidthMaxTable
            End If

            table2.DefaultCell.Border = 0
        Else
            table2 = New PdfPTable(2)
            table2.LockedWidth = True

            If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
                table2.TotalWidth = fWidthMaxTable / 2
            Else
                table2.TotalWidth = fWidthMaxTable
            End If

            ' The recipient takes 75% and the quantity and total column 25%.
            table2.SetWidths({75, 25})

            table2.DefaultCell.Border = 0
        End If

        'Tabela 3 - Quantidades e Valor Total
        Dim table3 As PdfPTable = New PdfPTable(1)

        ' table3 is a quarter of the label width: fWidthMaxTable/4 on A6, and fWidthMaxTable/8, a
        ' quarter of the half-width label, in half-sheet mode.
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            table3.TotalWidth = fWidthMaxTable / 8
        Else
            table3.TotalWidth = fWidthMaxTable / 4
        End If

        table3.LockedWidth = True

        'Fim Cria TABELAS

        'Tabela 1 (Principal) - Linha 1 - Cabeçalho Destinatario - Orientação Horizontal
        p = New Paragraph("Destinatário", mFontArial8Bold)
        p.Alignment = 1
        cell = New PdfPCell()
        cell.Border = 13
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p)
        table.AddCell(cell)

        'Conteudo Destinatario
        p = New Paragraph
        p.ExtraParagraphSpace = 0
        p.Add(New Chunk(fNomeDest, mFontTimesNewRoman10Bold))
        p.Add(New Chunk(vbNewLine, p.Font))
        p.Leading = 10

        Dim p2 As New Paragraph
        p2.Leading = 10
        p2.Add(New Chunk("CNPJ/CPF: ", mFontArial8Bold))
        p2.Add(New Chunk(fDocumentoDest, mFontArial8))
        p2.Add(New Chunk("    IE: ", mFontArial8Bold))
        p2.Add(New Chunk(fIEDest & vbNewLine, mFontArial8))
        p2.Add(New Chunk("ENDEREÇO: ", mFontArial8Bold))
        p2.Add(New Chunk(fEnderecoDest & vbNewLine, mFontArial8))
        p2.Add(New Chunk("CIDADE: ", mFontArial8Bold))
        p2.Add(New Chunk(fCidadeDest, mFontArial8))
        p2.Add(New Chunk("    UF: ", mFontArial8Bold))
        p2.Add(New Chunk(fUFDest & vbNewLine, mFontArial8))
        p2.Add(New Chunk("CEP: ", mFontArial8Bold))
        p2.Add(New Chunk(fCEPDest, mFontArial8))

        ' The test is against 0, so a missing or non-numeric entry takes this branch while any
        ' other number, not just 1, takes the recipient-only branch.
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoAdicionaItens", fDb), "**") = 0 Then
            'Adiciona Destinatário na Tabela 2 - PRIMEIRA COLUNA
            cell = New PdfPCell()
            cell.AddElement(p)
            cell.AddElement(p2)
            table2.AddCell(cell)
        Else
            'Impressão Somente (Destinatário)
            cell = New PdfPCell()
            cell.AddElement(p)
            cell.AddElement(p2)
            table.AddCell(cell)

            ' Returning here leaves out quantities and total, since MontaItens prints its own
            ' total row.
            Return table
        End If

        'Cabeçalho Quantidades - Orientação Horizontal
        p = New Paragraph("Quantidades", mFontArial8Bold)
        p.Alignment = 1
        cell = New PdfPCell()
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p)
        table3.AddCell(cell)

        'Informar Total de Volumes
        If fQtdes = "0" Then
            ' "0" means no volume count was found, not zero volumes.
            p2 = New Paragraph("Não informado", mFontArial8)
        ElseIf qtdeCopias > 1 Then
            ' With several copies each page shows its position, such as "2/3 Volumes"; with one
            ' copy the raw qVol prints, such as "3 Volumes".
            p2 = New Paragraph(contVolumes.ToString() + "/" + qtdeCopias.ToString() + " Volumes", mFontArial8)
        Else
            p2 = New Paragraph(fQtdes & " Volumes", mFontArial8)
        End If

        p2.Alignment = 1
        cell = New PdfPCell()
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p2)
        table3.AddCell(cell)

        'Separa quantidade do Valor Total
        p2 = New Paragraph(" ")
        ' A shaded empty cell separates the volume count from the total.
        cell = New PdfPCell()
        cell.BackgroundColor = BaseColor.LightGray
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p2)
        table3.AddCell(cell)

        'Valor Total
        If CType(fCommander.BuscaEntradaPadrao("NFEImpressaoRemoverValores", fDb), String) <> "1" Then
            ' Values print unless NFEImpressaoRemoverValores is the text "1".
            p = New Paragraph("Valor Total", mFontArial8Bold)
            p.Alignment = 1
            cell = New PdfPCell()
            cell.UseAscender = True
            cell.HorizontalAlignment = 1
            cell.AddElement(p)
            table3.AddCell(cell)

            p2 = New Paragraph("R$ " & fValor, mFontArial8)
            p2.Alignment = 1
            cell = New PdfPCell()
            cell.UseAscender = True
            cell.HorizontalAlignment = 1
            cell.VerticalAlignment = 5
            cell.AddElement(p2)
            table3.AddCell(cell)
        End If

        'Adiciona Tabela 3 (Quantidades e Valor Total) na Tabela 2
        table2.AddCell(table3)

        cell = New PdfPCell()
        ' The bottom border depends on what follows: if the delivery block follows, the cell keeps
        ' only its side borders, and otherwise it closes the box.
        If (fVersao <> "1.10" And fVersao <> "2.00" And fVersao <> "3.10") Then
            If fDs.Tables("entrega").Rows.Count <= 0 Or (ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoRemoveEndereco", fDb), "**") = 1) Or trocouEndereco Then
                ' Border 30 contains the bottom, left and right bits (2+4+8).
                cell.Border = 30
            Else
                ' Border 12 leaves top and bottom open; the delivery header below draws the
                ' dividing line.
                cell.Border = 12
            End If
        Else
            ' Versions 1.10, 2.00 and 3.10 never print a delivery block, so the box is closed with
            ' border 14.
            cell.Border = 14
        End If

        cell.AddElement(table2)
        table.AddCell(cell)

        Return table
    End Function

    ''' <summary>
    ''' Short recipient form: name, then document, IE and UF on one line, plus a right-aligned total
    ''' row when items are off and values are not removed.
    ''' </summary>
    Public Function MontaDestinatarioReduzido()
        Dim table As PdfPTable
        Dim cell As PdfPCell
        Dim p As Paragraph

        table = New PdfPTable(1)
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            table.TotalWidth = fWidthMaxTable / 2
        Else
            table.TotalWidth = fWidthMaxTable
        End If
        table.LockedWidth = True

        Dim table2 As PdfPTable = New PdfPTable(1)
        table2.LockedWidth = True
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            table2.TotalWidth = fWidthMaxTable / 2
        Else
            table2.TotalWidth = fWidthMaxTable
        End If
        table2.DefaultCell.Border = 0

        'Tabela 1 (Principal) - Linha 1 - Cabeçalho Destinatario - Orientação Horizontal
        p = New Paragraph("Destinatário", mFontArial8Bold)
        p.Alignment = 1
        cell = New PdfPCell()
        cell.Border = 13
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p)
        table.AddCell(cell)

        p = New Paragraph
        p.ExtraParagraphSpace = 0
        p.Add(New Chunk(fNomeDest, mFontTimesNewRoman10Bold))
        p.Add(New Chunk(vbNewLine, p.Font))
        p.Leading = 10
        Dim p2 As New Paragraph
        p2.Leading = 10
        p2.Add(New Chunk("CNPJ/CPF: ", mFontArial8Bold))
        p2.Add(New Chunk(fDocumentoDest, mFontArial8))
        p2.Add(New Chunk("    IE: ", mFontArial8Bold))
        p2.Add(New Chunk(fIEDest, mFontArial8))
        p2.Add(New Chunk("    UF: ", mFontArial8Bold))
        p2.Add(New Chunk(fUFDest, mFontArial8))

        'Impressão Somente (Destinatário)
        cell = New PdfPCell()
        cell.AddElement(p)
        cell.AddElement(p2)
        table.AddCell(cell)

        ' With items enabled the total is left to MontaItens, which prints it below the item list.
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoAdicionaItens", fDb), "**") = 0 Then
            If CType(fCommander.BuscaEntradaPadrao("NFEImpressaoRemoverValores", fDb), String) <> "1" Then
                p = New Paragraph
                p.Add(New Chunk("Valor Total: ", mFontArial8Bold))
                p.Add(New Chunk("R$ " & fValor, mFontArial8))
                ' Alignment 2 right-aligns "Valor Total: R$ ..." in the row.
                p.Alignment = 2
                cell = New PdfPCell()
                If fVersao <> "1.10" And fVersao <> "2.00" And fVersao <> "3.10" Then
                    If fDs.Tables("entrega").Rows.Count <= 0 Or (ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoRemoveEndereco", fDb), "**") = 1) Or trocouEndereco = True Then
                        'Nao mostra o endereço de entrega
                        cell.Border = 30
                    Else
                        ' 12+2 is left, right and bottom borders, matching what the full recipient
                        ' form uses ahead of the delivery block.
                        cell.Border = 12 + 2
                    End If
                Else
                    cell.Border = 12
                End If
                cell.UseAscender = True
                cell.HorizontalAlignment = 1
                cell.AddElement(p)
                table.AddCell(cell)
            End If
        End If

        Return table
    End Function

    ''' <summary>
    ''' Delivery block printed under the recipient when the note has separate delivery data that was
    ''' not moved into the recipient.
    ''' </summary>
    Public Function MontaEntrega()
        Dim table As PdfPTable
        Dim cell As PdfPCell
        Dim p As Paragraph

        table = New PdfPTable(1)
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            table.TotalWidth = fWidthMaxTable / 2
        Else
            table.TotalWidth = fWidthMaxTable
        End If
        table.LockedWidth = True

        p = New Paragraph("Informações de Entrega", mFontArial8Bold)
        p.Alignment = 1
        cell = New PdfPCell()
        ' Border 14 leaves the top open so the header joins the open-bottomed block above it.
        cell.Border = 14
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p)
        table.AddCell(cell)

        p = New Paragraph()
        p.Leading = 10
        p.Add(New Chunk("NOME: ", mFontArial8Bold))
        p.Add(New Chunk(fNomeEntrega & vbNewLine, mFontArial8))
        ' The "CNPJ:" caption is also used when the delivery party has a CPF.
        p.Add(New Chunk("CNPJ: ", mFontArial8Bold))
        p.Add(New Chunk(fDocumentoEntrega, mFontArial8))
        p.Add(New Chunk("    IE: ", mFontArial8Bold))
        p.Add(New Chunk(fIEEntrega & vbNewLine, mFontArial8))
        p.Add(New Chunk("ENDEREÇO: ", mFontArial8Bold))
        p.Add(New Chunk(fEnderecoEntrega & vbNewLine, mFontArial8))
        p.Add(New Chunk("CIDADE: ", mFontArial8Bold))
        p.Add(New Chunk(fCidadeEntrega, mFontArial8))
        p.Add(New Chunk("    UF: ", mFontArial8Bold))
        p.Add(New Chunk(fUFEntrega, mFontArial8))
        p.Add(New Chunk("    CEP: ", mFontArial8Bold))
        p.Add(New Chunk(fCEPEntrega, mFontArial8))

        cell = New PdfPCell()
        cell.AddElement(p)
        table.AddCell(cell)

        Return table
    End Function

    ''' <summary>
    ''' Item list: code, description and quantity for every prod row, followed by the total row or a
    ''' closing border.
    ''' </summary>
    Public Function MontaItens()
        Dim rsProd As New Recordset

        'Tabela Principal - 2 Linhas e 1 Coluna
        Dim table As PdfPTable
        Dim cell As PdfPCell
        Dim p As Paragraph

        table = New PdfPTable(1)
        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            table.TotalWidth = fWidthMaxTable / 2
        Else
            table.TotalWidth = fWidthMaxTable
        End If
        table.LockedWidth = True

        Dim table2 As PdfPTable = New PdfPTable(3)

        If ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoModoMeiaFolha", fDb), "**") = 1 Then
            table2.TotalWidth = fWidthMaxTable / 2
        Else
            table2.TotalWidth = fWidthMaxTable
        End If

        ' Relative widths give the description 70% and the code and quantity columns 15% each.
        table2.SetWidths({15, 70, 15})
        table2.LockedWidth = True
        table2.DefaultCell.Border = 0
        table2.DefaultCell.UseAscender = True

        'Tabela 1 (Principal) - Linha 1 - Cabeçalho Itens - Orientação Horizontal
        p = New Paragraph("Itens", mFontArial8Bold)
        p.Alignment = 1
        cell = New PdfPCell()
        ' 13-1 is 12, left and right only, so the items continue the box started above.
        cell.Border = 13 - 1
        cell.UseAscender = True
        cell.HorizontalAlignment = 1
        cell.AddElement(p)
        table.AddCell(cell)

        p = New Paragraph("Código", mFontArial8Bold)
        p.Alignment = 1
        cell = New PdfPCell()
        cell.AddElement(p)
        cell.UseAscender = True
        table2.AddCell(cell)

        p = New Paragraph("Descrição", mFontArial8Bold)
        p.Alignment = 0
        cell = New PdfPCell()
        cell.AddElement(p)
        cell.UseAscender = True
        table2.AddCell(cell)

        p = New Paragraph("Qtde", mFontArial8Bold)
        p.Alignment = 1
        cell = New PdfPCell()
        cell.AddElement(p)
        cell.UseAscender = True
        table2.AddCell(cell)

        ' Rows come from the prod table in document order; a note without products prints only the
        ' column headers.
        For x As Integer = 0 To fDs.Tables("prod").Rows.Count - 1
            p = New Paragraph(fDs.Tables("prod").Rows(x)("cProd"), mFontArial8)
            p.Alignment = 1
            cell = New PdfPCell()

            cell.AddElement(p)
            cell.UseAscender = True

            table2.AddCell(cell)

            ' With NFEImpressaoConcatenarLoteEtiqueta set to "1", the first traceability row's lot
            ' is put in front of the description, as "L123 - Product".
            If fCommander.BuscaEntradaPadrao("NFEImpressaoConcatenarLoteEtiqueta", fDb) = "1" Then
                ' GetChildRows follows the schema relation between prod and its traceability rows;
                ' only childArray(0) is used when there are several.
                Dim childArray As DataRow() = fDs.Tables("prod").Rows(x).GetChildRows("FK_prod_rastro")

                If childArray.Length > 0 Then
                    p = New Paragraph(childArray(0)("nLote") + " - " + fDs.Tables("prod").Rows(x)("xProd"), mFontArial8)
                Else
                    p = New Paragraph(fDs.Tables("prod").Rows(x)("xProd"), mFontArial8)
                End If
            Else
                p = New Paragraph(fDs.Tables("prod").Rows(x)("xProd"), mFontArial8)
            End If

            p.Alignment = 0
            cell = New PdfPCell()
            ' A 10 pt fixed height keeps each description to one line, so long text is cut instead
            ' of growing the row.
            cell.FixedHeight = 10
            cell.AddElement(p)
            cell.UseAscender = True
            table2.AddCell(cell)

            ' qCom uses a dot as decimal point and is converted like the total: "2.5000" parses to
            ' 2.5, and the "##0.####" mask drops trailing zeros, printing "2,5 UN".
            p = New Paragraph(Format(CDbl(Replace(fDs.Tables("prod").Rows(x)("qCom"), ".", ",", 1, -1, CompareMethod.Text)), "###,###,##0.####") & " " & fDs.Tables("prod").Rows(x)("uCom"), mFontArial8)
            p.Alignment = 1
            cell = New PdfPCell()
            cell.AddElement(p)
            cell.UseAscender = True
            table2.AddCell(cell)
        Next

        cell = New PdfPCell()
        cell.Border = 13 - 1
        cell.UseAscender = True
        cell.AddElement(table2)
        table.AddCell(cell)

        'Linha Valor Total
        If CType(fCommander.BuscaEntradaPadrao("NFEImpressaoRemoverValores", fDb), String) <> "1" Then
            ' The right-aligned total row closes the box with border 30 (bottom, left and right).
            Dim pe As New Paragraph
            pe.Add(New Chunk("Valor Total: ", mFontArial8Bold))
            pe.Add(New Chunk("R$ " & fValor, mFontArial8))
            pe.Alignment = 2
            cell = New PdfPCell()
            cell.Border = 30
            cell.UseAscender = True
            cell.HorizontalAlignment = 1
            cell.AddElement(pe)
            table.AddCell(cell)

            Return table
        Else
            ' With values removed, an empty cell with only a bottom border (2) still closes the
            ' box.
            cell = New PdfPCell()
            cell.Border = 2
            cell.UseAscender = True
            cell.AddElement(New Paragraph(""))
            table.AddCell(cell)

            Return table
        End If
    End Function

#End Region

End Class
