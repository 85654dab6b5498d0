Option Compare Text

Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports CentralDranolix.Net

Partial Public Class NFE

    ''' <summary>
    ''' Builds, signs, validates and stores the NF-e/NFC-e of one pending MovimentoNFE row and sends
    ''' it in a synchronous enviNFe. The answer is recorded by NFeAutorizacaoSincrono4. A failure
    ''' before the send is recorded on the row through Imprime (status 2).
    ''' </summary>
    Private Sub ProcessarNFEModoSincrono(byControle As Double)
        ' tblNFE holds the queued MovimentoNFE row. It is requeried later because the branch
        ' defaults below and the key step in GerarNFe write to the database row, not to this
        ' recordset.
        Dim tblNFE As New Recordset
        Dim tblFilial As New Recordset
        Dim tblAux As New Recordset
        Dim lNFe As XmlDocument

        ' The Double control number is turned into a Long with CLng, so the WHERE clause always
        ' gets a whole-number literal. The same CLng value is used in every later UPDATE for this
        ' row.
        tblNFE.Open("SELECT * FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE WHERE Controle = " & CLng(byControle), dbNFE, True, 0, 10, 0, "")
        tblFilial.Open(SQLFilialNFE(tblNFE.Fields("FilialNFE")), dbNFE)
        ' When no branch matches the row's FilialNFE, the reason is recorded with Imprime and
        ' nothing else runs: no schema load, no note, no send.
        If tblFilial.EOF Then
            Imprime("Filial [" & tblNFE.Fields("FilialNFE") & "] não encontrada...", byControle)
            Exit Sub
        End If

        ' A row queued without version, environment or emission type takes the branch's.
        If fCommander.ValNull(tblNFE.Fields("Versao"), "") = "" Or fCommander.ValNull(tblNFE.Fields("Ambiente"), "**") = 0 Or fCommander.ValNull(tblNFE.Fields("tpEmis"), "**") = 0 Then
            ' The branch defaults are read once. The same recordset then gathers only the columns
            ' missing on the row, so a row that already has a version, environment or emission
            ' type keeps its own value.
            tblAux.Open("SELECT VersaoNfe, AmbienteNFE, TpEmissao FROM " & fBaseCRP & ".Filial AS Filial WHERE Codigo = " & CLng(tblFilial.Fields("Codigo")), dbNFE, True, 0, 10, 0, "")
            tblAux.Clear()
            If fCommander.ValNull(tblNFE.Fields("Versao"), "") = "" Then tblAux.Add("Versao", tblAux.Fields("VersaoNfe"), Recordset.TP.Texto)
            If fCommander.ValNull(tblNFE.Fields("Ambiente"), "**") = 0 Then tblAux.Add("Ambiente", tblAux.Fields("AmbienteNFE"), Recordset.TP.Inteiro)
            If fCommander.ValNull(tblNFE.Fields("tpEmis"), "**") = 0 Then tblAux.Add("tpEmis", Math.Max(1, fCommander.ValNull(tblAux.Fields("TpEmissao"), "**")), Recordset.TP.Inteiro)
            fCommander.AtribuirDataOperador(tblAux)
            ' The SET list holds only the columns added above plus whatever AtribuirDataOperador
            ' adds. The Requery that follows reloads the row, so the schema check and GerarNFe see
            ' the filled values.
            dbNFE.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & tblAux.Update(False) & " WHERE Controle = " & CLng(byControle))
            tblNFE.Requery()
        End If

        ' It answers True only on the call that loads the file; the loaded version tells it is there.
        CarregaXSDeSchema(tblNFE.Fields("Versao"))
        ' A version that could not be loaded leaves fVersaoCarregada at some other value. The row
        ' then gets a message and the note is never built, because GerarNFe validates against that
        ' schema.
        If fVersaoCarregada <> tblNFE.Fields("Versao") Then
            Imprime("Schema da NF-e versão [" & tblNFE.Fields("Versao") & "] não carregado.", byControle)
            Exit Sub
        End If

        ' GerarNFe records its own reason on the row before returning Nothing, so this caller just
        ' stops without a second message.
        lNFe = GerarNFe(tblFilial, tblNFE)
        If lNFe Is Nothing Then Exit Sub

        ' The key, number and lote were written to the row while the note was built.
        tblNFE.Requery()
        Dim lEnvio As New XmlDocument
        ' The envelope takes its version from the row and its idLote from the row's Lote, which
        ' the key step wrote. indSinc 1 asks for synchronous processing. The default namespace
        ' makes the imported NFe element share the envelope's namespace.
        lEnvio.LoadXml("<enviNFe xmlns=""" & xmlNameSpace & """ versao=""" & tblNFE.Fields("Versao") & """><idLote>" & tblNFE.Fields("Lote") & "</idLote><indSinc>1</indSinc></enviNFe>")
        ' The signed NFe root, including its Signature and any infNFeSupl, is deep-copied into the
        ' envelope document. A node owned by another XmlDocument cannot be appended without
        ' ImportNode.
        lEnvio.DocumentElement.AppendChild(lEnvio.ImportNode(lNFe.DocumentElement, True))

        NFeAutorizacaoSincrono4(tblFilial, lEnvio, tblNFE)
    End Sub

    ''' <summary>
    ''' Fills the DataSet shaped by nfe\nfe_vX.xsd table by table from the movement, its items,
    ''' customer, carrier, bills and payments, as NFCom.GerarNFCom does for its model; then signs,
    ''' adds the NFC-e QR code, stores the XML in NFE..NFE and validates it. Returns Nothing when
    ''' the note could not be built or failed validation; the reason is on the row.
    ''' </summary>
    Private Function GerarNFe(bytblFilial As Recordset, bytblNFE As Recordset) As XmlDocument
        Dim tblMovimento As New Recordset
        Dim tblItens As New Recordset
        Dim tblAux As New Recordset
        Dim rowXML As DataRow
        Dim XML As New XmlDocument
        ' lEtapa names the stage in progress. Each section sets it before working so that the
        ' outer Catch can say where an exception came from, for example "Item 3 | ... | ICMS".
        Dim lEtapa As String = "Select Movimento"
        Dim lControle As Long = CLng(bytblNFE.Fields("Controle"))
        Dim lModelo As Integer = bytblNFE.Fields("ModeloNFe")
        Dim lAmbiente As Integer = bytblNFE.Fields("Ambiente")
        Dim lTpEmis As Integer = bytblNFE.Fields("tpEmis")
        ' A CodigoRegimeTributario of 1 marks a Simples Nacional branch. ICMSItem then writes
        ' CSOSN groups instead of CST groups.
        Dim lSimples As Boolean = fCommander.ValNull(bytblFilial.Fields("CodigoRegimeTributario"), "**") = 1

        Try
            Dim SQL As String = "SELECT Movimento.*, OperacoesFiscais.NomeFiscal, CondicoesPgto.IndiceFormaPgto,"
            SQL &= " Forcli.TipoDocumento AS ForcliTipoDocumento, Forcli.Documento AS ForcliDocumento, Forcli.RazaoSocial AS ForcliRazaoSocial, Forcli.Nome AS ForcliNome,"
            SQL &= " Forcli.Endereco AS ForcliEndereco, Forcli.NumeroEndereco AS ForcliNumeroEndereco, Forcli.EnderecoComplemento AS ForcliEnderecoComplemento,"
            SQL &= " Forcli.Bairro AS ForcliBairro, Forcli.UF AS ForcliUF, Forcli.CEP AS ForcliCEP, Forcli.Fone AS ForcliFone, Forcli.IE AS ForcliIE, Forcli.SUFRAMA, Forcli.EmailNFE,"
            SQL &= " Cidade.CodigoMunicipioFol AS ForcliCidadeIBGE, Cidade.Nome AS ForcliCidadeNome, LivPaises.Codigo AS ForcliPaisCodigo, LivPaises.Nome AS ForcliPaisNome,"
            SQL &= " EnderecoEntrega.TipoDocumento AS EntregaTipoDocumento, EnderecoEntrega.Documento AS EntregaDocumento, EnderecoEntrega.Nome AS EntregaNome,"
            SQL &= " EnderecoEntrega.Endereco AS EntregaEndereco, EnderecoEntrega.NumeroEndereco AS EntregaNumeroEndereco, EnderecoEntrega.EnderecoComplemento AS EntregaEnderecoComplemento,"
            SQL &= " EnderecoEntrega.Bairro AS EntregaBairro, EnderecoEntrega.UF AS EntregaUF, EnderecoEntrega.CEP AS EntregaCEP, EnderecoEntrega.IE AS EntregaIE,"
            SQL &= " EntregaCidade.CodigoMunicipioFol AS EntregaCidadeIBGE, EntregaCidade.Nome AS EntregaCidadeNome,"
            SQL &= " MovimentoAux.TextoAdicional"
            SQL &= " FROM " & fBaseCupom & ".Movimento AS Movimento"
            SQL &= " LEFT JOIN Forcli ON Movimento.Forcli = Forcli.Codigo"
            SQL &= " LEFT JOIN Cidade ON Forcli.CodigoCidade = Cidade.Codigo"
            SQL &= " LEFT JOIN LivPaises ON Forcli.CodPais = LivPaises.Codigo"
            SQL &= " LEFT JOIN OperacoesFiscais ON Movimento.Natureza = OperacoesFiscais.Codigo"
            SQL &= " LEFT JOIN CondicoesPgto ON CondicoesPgto.Codigo = Movimento.FormaPgto"
            SQL &= " LEFT JOIN Endereco AS EnderecoEntrega ON Movimento.EndEntrega = EnderecoEntrega.Codigo"
            SQL &= " LEFT JOIN Cidade AS EntregaCidade ON EnderecoEntrega.CodigoCidade = EntregaCidade.Codigo"
            SQL &= " LEFT JOIN MovimentoAux ON MovimentoAux.Controle = Movimento.Controle"
            SQL &= " WHERE Movimento.Controle = " & lControle
            ' Every join is a LEFT JOIN, so a movement without a customer, city, country, delivery
            ' address or extra text still returns its single row. The missing parts come back as
            ' nulls and are tested with ValNull below.
            tblMovimento.Open(SQL, dbNFE, True, 0, 10, 0, "")
            If tblMovimento.EOF Then
                Imprime("Erro gerando NOTA. Erro: MOVIMENTO NÃO ENCONTRADO. Controle: " & lControle, lControle)
                Return Nothing
            End If
            ' The series must be numeric because it is later written with CLng. A non-numeric
            ' series is refused here with a clear message instead of failing inside the Catch.
            If Not IsNumeric(tblMovimento.Fields("Serie")) Then
                Imprime("Série não numérica...", lControle)
                Return Nothing
            End If

            ' The key also writes number, series, date and lote on the row; the lote is the row's own
            ' Controle, one note per synchronous lote.
            lEtapa = "Chave de acesso"
            Dim lChave As String
            ' Punctuation is stripped from the branch document before the test. A document left
            ' with digits only uses the numeric key routine. One that still holds letters after
            ' stripping is not numeric and goes to the alphanumeric routine.
            If IsNumeric(Regex.Replace(bytblFilial.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "")) Then
                lChave = CalcularChaveNFE2(bytblNFE, bytblFilial, tblMovimento.Fields("Data"), tblMovimento.Fields("Nota"), tblMovimento.Fields("Serie"), lControle, lTpEmis)
            Else
                lChave = CalcularChaveNFEAlfaNumerica(bytblNFE, bytblFilial, tblMovimento.Fields("Data"), tblMovimento.Fields("Nota"), tblMovimento.Fields("Serie"), lControle, lTpEmis)
            End If
            ' An empty key ends generation with Nothing. No message is written at this point.
            If lChave = "" Then Return Nothing
            ' The row is read again after the key step. Numero, Digito, finNFE, ChaveComplementar,
            ' dhCont and xJust from this read feed cNF, cDV, finNFe, NFref and the contingency
            ' fields.
            tblAux.Open("SELECT Numero, Digito, finNFE, ChaveComplementar, dhCont, xJust FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE WHERE Controle = " & lControle, dbNFE, True, 0, 10, 0, "")

            Dim lFuso As String = FusoHorario(fCommander.ValNull(bytblFilial.Fields("HorarioVerao"), "**"), fCommander.ValNull(bytblFilial.Fields("FusoHorario"), ""))
            ' The emission date comes from the movement, but the time of day is the current clock,
            ' followed by the offset that FusoHorario returns for the branch's time-zone and
            ' daylight-saving settings. The same string is reused as dhSaiEnt on an NF-e.
            Dim lEmissao As String = Format(CDate(tblMovimento.Fields("Data")), "yyyy-MM-dd") & "T" & Format(Now, "HH:mm:ss") & lFuso
            Dim lUFDestino As String = fCommander.ValNull(tblMovimento.Fields("ForcliUF"), "")
            ' An NF-e (model 55) always gets a dest group. An NFC-e gets one only when the
            ' customer has a document.
            Dim lTemDestinatario As Boolean = fCommander.ValNull(tblMovimento.Fields("ForcliDocumento"), "") <> "" Or lModelo = 55

            lEtapa = "Identificação"
            ' ds is shared between notes. Clearing it removes every row of the previous note, so
            ' its rows cannot nest into this one.
            ds.Clear()
            rowXML = ds.Tables("infNFe").Rows.Add()
            rowXML("versao") = bytblNFE.Fields("Versao")
            rowXML("Id") = "NFe" & lChave
            ' The *_Id columns are filled by the DataSet when a row is added. Reading one back and
            ' writing it into the children's link column is how GetXml nests ide, emit, det and
            ' the other groups under this infNFe.
            Dim lInfNFe_Id As Long = rowXML("infNFe_Id")

            rowXML = ds.Tables("ide").Rows.Add()
            rowXML("infNFe_Id") = lInfNFe_Id
            Dim lIde_Id As Long = rowXML("ide_Id")
            ' cUF is written with two digits and cNF with eight. For example, a Numero of 1234
            ' becomes "00001234".
            rowXML("cUF") = Format(bytblFilial.Fields("cUF"), "00")
            rowXML("cNF") = Format(tblAux.Fields("Numero"), "00000000")
            rowXML("natOp") = Left(fCommander.ValNull(tblMovimento.Fields("NomeFiscal"), "VENDA"), 60)
            rowXML("mod") = lModelo
            rowXML("serie") = CLng(tblMovimento.Fields("Serie"))
            rowXML("nNF") = tblMovimento.Fields("Nota")
            rowXML("dhEmi") = lEmissao
            If lModelo = 55 Then rowXML("dhSaiEnt") = lEmissao
            ' CFOPs from 5 up are outgoing operations, as GravarGNRE reads them.
            rowXML("tpNF") = If(tblMovimento.Fields("Natureza") >= "5", 1, 0)
            ' idDest is 1 when there is no recipient or the recipient's UF equals the branch's, 3
            ' when the UF is "EX", and 2 otherwise. For example, branch SP and customer RJ gives
            ' 2.
            If Not lTemDestinatario OrElse lUFDestino = bytblFilial.Fields("UF") Then
                rowXML("idDest") = 1
            ElseIf lUFDestino = "EX" Then
                rowXML("idDest") = 3
            Else
                rowXML("idDest") = 2
            End If
            rowXML("cMunFG") = bytblFilial.Fields("CidadeIBGE")
            ' tpImp is 1 for a model 55 note and 4 for any other model.
            rowXML("tpImp") = If(lModelo = 55, 1, 4)
            rowXML("tpEmis") = lTpEmis
            rowXML("cDV") = tblAux.Fields("Digito")
            rowXML("tpAmb") = lAmbiente
            Dim lFinalidade As Integer = fCommander.ValNull(tblAux.Fields("finNFE"), "**")
            rowXML("finNFe") = If(lFinalidade = 0, 1, lFinalidade)
            Dim lIndIEDest As Integer = 9
            Dim lIEDestino As String = Trim(fCommander.ValNull(tblMovimento.Fields("ForcliIE"), ""))
            ' Option Compare Text makes the "ISENTO" test ignore case. For a model 55 note: an IE
            ' of "isento" gives indIEDest 2, a numbered IE gives 1, and a blank IE keeps 9. Model
            ' 65 always keeps 9.
            If lModelo = 55 And lIEDestino <> "" Then lIndIEDest = If(lIEDestino = "ISENTO", 2, 1)
            ' indFinal is 1 for every NFC-e and for a non-contributor recipient (9). For example,
            ' a model 55 note to a customer with a numbered IE gets 0.
            rowXML("indFinal") = If(lModelo = 65 Or lIndIEDest = 9, 1, 0)
            Dim lPresenca As Integer = fCommander.ValNull(tblMovimento.Fields("IndicadorPresenca"), "**")
            rowXML("indPres") = If(lPresenca = 0, 1, lPresenca)
            ' indIntermed is written only for presence codes 2, 3, 4 and 9. A missing presence is
            ' written as indPres 1 and never reaches this test.
            If lPresenca = 2 Or lPresenca = 3 Or lPresenca = 4 Or lPresenca = 9 Then rowXML("indIntermed") = fCommander.ValNull(tblMovimento.Fields("Intermediador"), "**")
            rowXML("procEmi") = 0
            rowXML("verProc") = My.Application.Info.Version.ToString
            ' dhCont and xJust are written only when the emission type is not normal (1) and a
            ' contingency time was stored on the row. The contingency time gets the same offset as
            ' the emission time.
            If lTpEmis <> 1 And Not IsDBNull(tblAux.Fields("dhCont")) Then
                rowXML("dhCont") = Format(CDate(tblAux.Fields("dhCont")), "yyyy-MM-ddTHH:mm:ss") & lFuso
                rowXML("xJust") = tblAux.Fields("xJust")
            End If
            ' Complementary, adjustment and return notes refer to the note they complete.
            If lFinalidade > 1 And fCommander.ValNull(tblAux.Fields("ChaveComplementar"), "") <> "" Then
                rowXML = ds.Tables("NFref").Rows.Add()
                rowXML("ide_Id") = lIde_Id
                rowXML("refNFe") = tblAux.Fields("ChaveComplementar")
            End If

            lEtapa = "Emitente"
            rowXML = ds.Tables("emit").Rows.Add()
            rowXML("infNFe_Id") = lInfNFe_Id
            Dim lEmit_Id As Long = rowXML("emit_Id")
            Documento(rowXML, bytblFilial.Fields("TipoDocumento"), bytblFilial.Fields("Documento"))
            rowXML("xNome") = Left(bytblFilial.Fields("RazaoSocial"), 60)
            If fCommander.ValNull(bytblFilial.Fields("Nome"), "") <> "" Then rowXML("xFant") = Left(bytblFilial.Fields("Nome"), 60)
            ' Only the digits of the emitter's IE are kept.
            rowXML("IE") = fCommander.SoNumeros(bytblFilial.Fields("IE"))
            ' CNAE is written only together with IM. A branch with a CNAE but no IM gets neither.
            If fCommander.ValNull(bytblFilial.Fields("IM"), "") <> "" Then
                rowXML("IM") = bytblFilial.Fields("IM")
                If fCommander.ValNull(bytblFilial.Fields("CNAE"), "") <> "" Then rowXML("CNAE") = fCommander.SoNumeros(bytblFilial.Fields("CNAE"))
            End If
            ' A CRT of 0 or null is raised to 1, the same rule that sets lSimples.
            rowXML("CRT") = Math.Max(1, fCommander.ValNull(bytblFilial.Fields("CodigoRegimeTributario"), "**"))
            rowXML = ds.Tables("enderEmit").Rows.Add()
            rowXML("emit_Id") = lEmit_Id
            Endereco(rowXML, bytblFilial.Fields("Endereco"), bytblFilial.Fields("NumeroEndereco"), bytblFilial.Fields("EnderecoComplemento"), bytblFilial.Fields("Bairro"),
                     bytblFilial.Fields("CidadeIBGE"), bytblFilial.Fields("NomeCidade"), bytblFilial.Fields("UF"), bytblFilial.Fields("CEP"), bytblFilial.Fields("Fone"))

            If lTemDestinatario Then
                lEtapa = "Destinatário"
                rowXML = ds.Tables("dest").Rows.Add()
                rowXML("infNFe_Id") = lInfNFe_Id
                Dim lDest_Id As Long = rowXML("dest_Id")
                Dim lDocumento As String = fCommander.ValNull(tblMovimento.Fields("ForcliDocumento"), "")
                ' TipoDocumento 1 keeps letters and digits of a CNPJ, 2 keeps the digits of a CPF,
                ' and any other value, null included, writes the document unchanged as
                ' idEstrangeiro.
                Select Case fCommander.ValNull(tblMovimento.Fields("ForcliTipoDocumento"), "**")
                    Case 1 : rowXML("CNPJ") = Regex.Replace(lDocumento, "[^a-zA-Z0-9]", "")
                    Case 2 : rowXML("CPF") = fCommander.SoNumeros(lDocumento)
                    Case Else : rowXML("idEstrangeiro") = lDocumento
                End Select
                ' The authorities require this name on every homologation note.
                If lAmbiente = 2 Then
                    rowXML("xNome") = "NF-E EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL"
                Else
                    ' The legal name is used, falling back to the trade name when the legal name
                    ' is null, and cut to 60 characters.
                    rowXML("xNome") = Left(fCommander.ValNull(tblMovimento.Fields("ForcliRazaoSocial"), tblMovimento.Fields("ForcliNome")), 60)
                End If
                rowXML("indIEDest") = lIndIEDest
                ' The recipient's IE is written only for indIEDest 1. An exempt (2) or
                ' non-contributor (9) recipient gets only indIEDest.
                If lIndIEDest = 1 Then rowXML("IE") = fCommander.SoNumeros(lIEDestino)
                If fCommander.ValNull(tblMovimento.Fields("SUFRAMA"), "") <> "" Then rowXML("ISUF") = tblMovimento.Fields("SUFRAMA")
                ' Only the first address of a semicolon-separated EmailNFE list goes into the
                ' note.
                If fCommander.ValNull(tblMovimento.Fields("EmailNFE"), "") <> "" Then rowXML("email") = Split(tblMovimento.Fields("EmailNFE"), ";")(0)
                ' enderDest is built only when the customer has a street. Its UF is the same
                ' lUFDestino that chose idDest, and it also receives country and phone.
                If fCommander.ValNull(tblMovimento.Fields("ForcliEndereco"), "") <> "" Then
                    rowXML = ds.Tables("enderDest").Rows.Add()
                    rowXML("dest_Id") = lDest_Id
                    Endereco(rowXML, tblMovimento.Fields("ForcliEndereco"), tblMovimento.Fields("ForcliNumeroEndereco"), tblMovimento.Fields("ForcliEnderecoComplemento"), tblMovimento.Fields("ForcliBairro"),
                             tblMovimento.Fields("ForcliCidadeIBGE"), tblMovimento.Fields("ForcliCidadeNome"), lUFDestino, tblMovimento.Fields("ForcliCEP"), tblMovimento.Fields("ForcliFone"),
                             tblMovimento.Fields("ForcliPaisCodigo"), tblMovimento.Fields("ForcliPaisNome"))
                End If
            End If

            ' A delivery address is added for any model whenever the movement points to one with a
            ' street. Endereco skips country and phone here because the table is named entrega, so
            ' the DBNull phone is never read.
            If fCommander.ValNull(tblMovimento.Fields("EntregaEndereco"), "") <> "" Then
                rowXML = ds.Tables("entrega").Rows.Add()
                rowXML("infNFe_Id") = lInfNFe_Id
                Documento(rowXML, tblMovimento.Fields("EntregaTipoDocumento"), tblMovimento.Fields("EntregaDocumento"))
                rowXML("xNome") = Left(fCommander.ValNull(tblMovimento.Fields("EntregaNome"), ""), 60)
                Endereco(rowXML, tblMovimento.Fields("EntregaEndereco"), tblMovimento.Fields("EntregaNumeroEndereco"), tblMovimento.Fields("EntregaEnderecoComplemento"), tblMovimento.Fields("EntregaBairro"),
                         tblMovimento.Fields("EntregaCidadeIBGE"), tblMovimento.Fields("EntregaCidadeNome"), tblMovimento.Fields("EntregaUF"), tblMovimento.Fields("EntregaCEP"), DBNull.Value)
                If fCommander.ValNull(tblMovimento.Fields("EntregaIE"), "") <> "" Then rowXML("IE") = fCommander.SoNumeros(tblMovimento.Fields("EntregaIE"))
            End If

            ' Each registered document for the branch becomes one autXML entry. TipoDocumento 2
            ' writes a CPF; anything else writes a CNPJ with punctuation removed.
            tblAux.Open("SELECT TipoDocumento, Documento FROM " & fBaseCRP & ".FilialAutorizacaoXML AS FilialAutorizacaoXML WHERE Modelo = 'NF-e' AND Filial = " & CLng(bytblFilial.Fields("Codigo")), dbNFE, True, 0, 10, 0, "")
            Do While Not tblAux.EOF
                rowXML = ds.Tables("autXML").Rows.Add()
                rowXML("infNFe_Id") = lInfNFe_Id
                rowXML(If(tblAux.Fields("TipoDocumento") = 2, "CPF", "CNPJ")) = Regex.Replace(tblAux.Fields("Documento").ToString, "[^a-zA-Z0-9]", "")
                tblAux.MoveNext()
            Loop

            lEtapa = "Itens"
            SQL = "SELECT MovimentoItem.*, Produto.Referencia, Produto.NomeNota, Produto.Nome AS NomeProduto, Produto.CodigoCest, Produto.UnidadeTrib, Produto.EnquadramentoIPI,"
            SQL &= " ISNULL(MovimentoItem.OrigemICMSItem, Produto.OrigemICMS) AS OrigemICMS, MovimentoItemAux.DIFALvalorIcmsUFdestino"
            SQL &= " FROM " & fBaseCupom & ".MovimentoItem AS MovimentoItem"
            SQL &= " INNER JOIN Produto ON MovimentoItem.Produto = Produto.Codigo"
            SQL &= " LEFT JOIN MovimentoItemAux ON MovimentoItemAux.ControleDoItem = MovimentoItem.Controle"
            ' Items with NaoSomaNF 2 are left out of the note. Items with NaoSomaNF 1 are listed
            ' but do not add to vProd. The ORDER BY makes nItem follow the stored item order.
            SQL &= " WHERE MovimentoItem.ItemControle = " & lControle & " AND ISNULL(MovimentoItem.NaoSomaNF,0) <> 2 ORDER BY MovimentoItem.Item"
            tblItens.Open(SQL, dbNFE, True, 0, 10, 0, "")
            If tblItens.EOF Then
                Imprime("Nota fiscal sem itens.", lControle)
                Return Nothing
            End If

            Dim lTot As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
            ' Every ICMSTot field starts at 0, so the totals row gets all of them even when no
            ' item adds to a field. The case-insensitive comparer lets helpers build keys such as
            ' "v" & "PIS".
            For Each lCampo In {"vBC", "vICMS", "vICMSDeson", "vFCPUFDest", "vICMSUFDest", "vICMSUFRemet", "vFCP", "vBCST", "vST", "vFCPST", "vFCPSTRet", "vProd", "vFrete", "vSeg", "vDesc", "vII", "vIPI", "vIPIDevol", "vPIS", "vCOFINS", "vOutro"}
                lTot(lCampo) = 0
            Next
            ' Item fragments are keyed by nItem. OrdenaXML looks them up through each det's nItem
            ' attribute, so every item added in the loop needs an entry.
            Dim lFragmentos As New Dictionary(Of Integer, String)
            Dim nItem As Integer = 0

            Do While Not tblItens.EOF
                nItem += 1
                lEtapa = "Item " & nItem & " | " & tblItens.Fields("Produto") & " - " & tblItens.Fields("Descricao")

                rowXML = ds.Tables("det").Rows.Add()
                rowXML("infNFe_Id") = lInfNFe_Id
                rowXML("nItem") = nItem
                Dim lDet_Id As Long = rowXML("det_Id")

                Dim lQuantidade As Decimal = fCommander.ValNull(tblItens.Fields("Quantidade"), "**")
                Dim lUnitario As Decimal = fCommander.ValNull(tblItens.Fields("ValorUnitario"), "**")
                Dim lValorProduto As Decimal = fCommander.ValNull(tblItens.Fields("TotalItem"), "**")
                ' When the stored total is zero, the product value is quantity times unit price
                ' rounded to cents. For example, 3 × 1.3333 = 3.9999 becomes 4.00.
                If lValorProduto = 0 Then lValorProduto = Math.Round(lQuantidade * lUnitario, 2)
                Dim lSomaTotal As Boolean = fCommander.ValNull(tblItens.Fields("NaoSomaNF"), "**") <> 1
                Dim lUnidade As String = fCommander.ValNull(tblItens.Fields("UN"), "UN")
                Dim lUnidadeTrib As String = fCommander.ValNull(tblItens.Fields("UnidadeTrib"), "")
                If lUnidadeTrib = "" Then lUnidadeTrib = lUnidade
                Dim lQuantidadeTrib As Decimal = fCommander.ValNull(tblItens.Fields("QtdTrib"), "**")
                ' The taxable unit and quantity fall back to the commercial ones when they are not
                ' set.
                If lQuantidadeTrib = 0 Then lQuantidadeTrib = lQuantidade
                ' The item discount is its own discount plus its share of the movement discount.
                ' Other charges likewise add the apportioned surcharge.
                Dim lDesconto As Decimal = fCommander.ValNull(tblItens.Fields("ValorDesconto"), "**") + fCommander.ValNull(tblItens.Fields("ValorDescontoRateio"), "**")
                Dim lOutros As Decimal = fCommander.ValNull(tblItens.Fields("ValorOutrosItem"), "**") + fCommander.ValNull(tblItens.Fields("ValorAcrescimoRateio"), "**")
                Dim lFrete As Decimal = fCommander.ValNull(tblItens.Fields("ValorFreteItem"), "**")
                Dim lSeguro As Decimal = fCommander.ValNull(tblItens.Fields("ValorSeguroItem"), "**")
                Dim lEAN As String = fCommander.ValNull(tblItens.Fields("barraitem"), "")
                ' An item without a barcode is written as "SEM GTIN" in both cEAN and cEANTrib.
                If lEAN = "" Then lEAN = "SEM GTIN"

                rowXML = ds.Tables("prod").Rows.Add()
                rowXML("det_Id") = lDet_Id
                rowXML("cProd") = If(fCommander.ValNull(tblItens.Fields("Referencia"), "") <> "", tblItens.Fields("Referencia"), tblItens.Fields("Produto"))
                rowXML("cEAN") = lEAN
                ' The item's own description comes first, then the product's invoice name, then
                ' its plain name. The result is trimmed and cut to 120 characters.
                rowXML("xProd") = Left(Trim(fCommander.ValNull(tblItens.Fields("Descricao"), fCommander.ValNull(tblItens.Fields("NomeNota"), tblItens.Fields("NomeProduto")))), 120)
                rowXML("NCM") = fCommander.SoNumeros(tblItens.Fields("ncm"), "00")
                If fCommander.ValNull(tblItens.Fields("CodigoCest"), "") <> "" Then rowXML("CEST") = fCommander.SoNumeros(tblItens.Fields("CodigoCest"))
                ' The item CFOP falls back to the movement's Natureza and keeps only its digits.
                rowXML("CFOP") = fCommander.SoNumeros(fCommander.ValNull(tblItens.Fields("NaturezaItem"), tblMovimento.Fields("Natureza")))
                rowXML("uCom") = lUnidade
                rowXML("qCom") = ValorXML(lQuantidade, 4)
                rowXML("vUnCom") = ValorXML(lUnitario, 4)
                rowXML("vProd") = ValorXML(lValorProduto, 2)
                rowXML("cEANTrib") = lEAN
                rowXML("uTrib") = lUnidadeTrib
                rowXML("qTrib") = ValorXML(lQuantidadeTrib, 4)
                ' The taxable unit price is the product value divided by the taxable quantity. For
                ' example, 10.00 over 4 gives 2.5000. When both quantities are zero the Decimal
                ' division throws, and the outer Catch records the item stage.
                rowXML("vUnTrib") = ValorXML(lValorProduto / lQuantidadeTrib, 4)
                If lFrete > 0 Then rowXML("vFrete") = ValorXML(lFrete, 2)
                If lSeguro > 0 Then rowXML("vSeg") = ValorXML(lSeguro, 2)
                If lDesconto > 0 Then rowXML("vDesc") = ValorXML(lDesconto, 2)
                ' Freight, insurance, discount and other charges appear on the item only when
                ' positive.
                If lOutros > 0 Then rowXML("vOutro") = ValorXML(lOutros, 2)
                rowXML("indTot") = If(lSomaTotal, 1, 0)
                If fCommander.ValNull(tblMovimento.Fields("PedidoCliente"), "") <> "" Then rowXML("xPed") = Left(tblMovimento.Fields("PedidoCliente"), 15)

                ' vProd counts only items with indTot 1. Freight, insurance, discount and other
                ' charges are added for every item, including those excluded from vProd.
                If lSomaTotal Then lTot("vProd") += lValorProduto
                lTot("vFrete") += lFrete : lTot("vSeg") += lSeguro : lTot("vDesc") += lDesconto : lTot("vOutro") += lOutros

                rowXML = ds.Tables("imposto").Rows.Add()
                rowXML("det_Id") = lDet_Id
                Dim lImposto_Id As Long = rowXML("imposto_Id")

                lEtapa &= " | ICMS"
                ' ICMSItem writes the ICMS group and adds the item's bases and values to lTot
                ' itself.
                ICMSItem(tblItens, lImposto_Id, lSimples, lTot)

                ' The IPI group is written only on model 55, and only when CSTIPI returns a code
                ' for the item.
                If lModelo = 55 Then
                    Dim lCSTIPI As String = fCommander.ValNull(CSTIPI(tblItens, tblItens, tblItens), "")
                    If lCSTIPI <> "" Then
                        rowXML = ds.Tables("IPI").Rows.Add()
                        rowXML("imposto_Id") = lImposto_Id
                        Dim lIPI_Id As Long = rowXML("IPI_Id")
                        ' An item without an IPI framework code gets "999".
                        rowXML("cEnq") = If(fCommander.ValNull(tblItens.Fields("EnquadramentoIPI"), "") <> "", tblItens.Fields("EnquadramentoIPI"), "999")
                        lCSTIPI = Format(CInt(lCSTIPI), "00")
                        ' The CST is normalised to two digits first, so "0" becomes "00". Codes
                        ' 00, 49, 50 and 99 carry base, rate and value and add to vIPI. Every
                        ' other code gets the IPINT group with the CST alone.
                        If lCSTIPI = "00" Or lCSTIPI = "49" Or lCSTIPI = "50" Or lCSTIPI = "99" Then
                            rowXML = ds.Tables("IPITrib").Rows.Add()
                            rowXML("IPI_Id") = lIPI_Id
                            rowXML("CST") = lCSTIPI
                            rowXML("vBC") = ValorXML(tblItens.Fields("BaseIpi"), 2)
                            rowXML("pIPI") = ValorXML(tblItens.Fields("aliqipi"), 4)
                            rowXML("vIPI") = ValorXML(tblItens.Fields("ValorIpi"), 2)
                            lTot("vIPI") += fCommander.ValNull(tblItens.Fields("ValorIpi"), "**")
                        Else
                            rowXML = ds.Tables("IPINT").Rows.Add()
                            rowXML("IPI_Id") = lIPI_Id
                            rowXML("CST") = lCSTIPI
                        End If
                    End If
                End If

                ' PIS and COFINS are written for every item of both models from the item's stored
                ' CST, base, rate and value.
                PisCofinsItem(tblItens, lImposto_Id, "PIS", tblItens.Fields("CSTpis"), tblItens.Fields("basepis"), tblItens.Fields("PercPIS"), tblItens.Fields("ValorPIS"), lTot)
                PisCofinsItem(tblItens, lImposto_Id, "COFINS", tblItens.Fields("CSTCofins"), tblItens.Fields("BaseCofins"), tblItens.Fields("PercCOFINS"), tblItens.Fields("ValorCOFINS"), lTot)

                ' The destination state's share of ICMS (DIFAL) on sales to final consumers in other states.
                Dim lDifal As Decimal = fCommander.ValNull(tblItens.Fields("DIFALvalorIcmsUFdestino"), "**")
                If lDifal > 0 Then
                    Dim lBase As Decimal = fCommander.ValNull(tblItens.Fields("baseICM"), "**")
                    ' When the item has no ICMS base, the product value serves as the DIFAL base.
                    If lBase = 0 Then lBase = lValorProduto
                    Dim lInter As Decimal = fCommander.ValNull(tblItens.Fields("aliqicm"), "**")
                    rowXML = ds.Tables("ICMSUFDest").Rows.Add()
                    rowXML("imposto_Id") = lImposto_Id
                    rowXML("vBCUFDest") = ValorXML(lBase, 2)
                    rowXML("pFCPUFDest") = ValorXML(0, 4)
                    ' The destination rate is the interstate rate plus the DIFAL as a percentage
                    ' of the base. For example, base 100.00, interstate 12 and DIFAL 6.00 give 12
                    ' + 6 = 18.0000. The whole share goes to the destination: partition 100, FCP
                    ' and sender share 0.
                    rowXML("pICMSUFDest") = ValorXML(lInter + lDifal / lBase * 100, 4)
                    rowXML("pICMSInter") = ValorXML(lInter, 2)
                    rowXML("pICMSInterPart") = ValorXML(100, 4)
                    rowXML("vFCPUFDest") = ValorXML(0, 2)
                    rowXML("vICMSUFDest") = ValorXML(lDifal, 2)
                    rowXML("vICMSUFRemet") = ValorXML(0, 2)
                    lTot("vICMSUFDest") += lDifal
                End If

                ' The item's tax-reform fragment is built from its own control number and the
                ' taxable unit and quantity, and is inserted later by OrdenaXML.
                lFragmentos(nItem) = IS_IBS_CBS_Item(tblItens.Fields("Controle"), lUnidadeTrib, ValorXML(lQuantidadeTrib, 4))
                tblItens.MoveNext()
            Loop

            lEtapa = "Totais"
            rowXML = ds.Tables("total").Rows.Add()
            rowXML("infNFe_Id") = lInfNFe_Id
            Dim lTotal_Id As Long = rowXML("total_Id")
            rowXML = ds.Tables("ICMSTot").Rows.Add()
            rowXML("total_Id") = lTotal_Id
            ' GetXml writes columns in the table's column order, so the order of this loop does
            ' not change the output.
            For Each lCampo In lTot.Keys
                rowXML(lCampo) = ValorXML(lTot(lCampo), 2)
            Next
            ' vNF is products minus discount and relieved ICMS, plus ST, FCP-ST, freight,
            ' insurance, other charges, import tax, IPI and returned IPI. For example, 100 − 10 +
            ' 5 + 3 = 98.00. DIFAL and FCP are not part of it.
            Dim lValorNota As Decimal = lTot("vProd") - lTot("vDesc") - lTot("vICMSDeson") + lTot("vST") + lTot("vFCPST") + lTot("vFrete") + lTot("vSeg") + lTot("vOutro") + lTot("vII") + lTot("vIPI") + lTot("vIPIDevol")
            rowXML("vNF") = ValorXML(lValorNota, 2)

            lEtapa = "Transporte"
            rowXML = ds.Tables("transp").Rows.Add()
            rowXML("infNFe_Id") = lInfNFe_Id
            Dim lTransp_Id As Long = rowXML("transp_Id")
            ' An NFC-e always has modFrete 9. An NF-e takes the movement's TipoFrete, with 9 when
            ' it is null, and then gets carrier, vehicle and volumes.
            rowXML("modFrete") = If(lModelo = 65, 9, fCommander.ValNull(tblMovimento.Fields("TipoFrete"), 9))
            If lModelo = 55 Then Transporte(tblMovimento, lTransp_Id)

            If lModelo = 55 Then
                lEtapa = "Cobrança"
                ' The bills tied to this note are read with their instalments in order. The
                ' invoice (fat) uses the first row's bill, and each instalment becomes one dup.
                tblAux.Open("SELECT Titulo.Titulo, Titulo.ValorTitulo, TituloParcelas.Parcela, TituloParcelas.DataVcto, TituloParcelas.Valor FROM CRP0001..Titulo AS Titulo INNER JOIN CRP0001..TituloParcelas AS TituloParcelas ON TituloParcelas.ControleTitulo = Titulo.Controle WHERE Titulo.ControleNota = " & lControle & " ORDER BY TituloParcelas.Parcela", dbNFE, True, 0, 10, 0, "")
                If Not tblAux.EOF Then
                    rowXML = ds.Tables("cobr").Rows.Add()
                    rowXML("infNFe_Id") = lInfNFe_Id
                    Dim lCobr_Id As Long = rowXML("cobr_Id")
                    rowXML = ds.Tables("fat").Rows.Add()
                    rowXML("cobr_Id") = lCobr_Id
                    rowXML("nFat") = tblAux.Fields("Titulo")
                    rowXML("vOrig") = ValorXML(tblAux.Fields("ValorTitulo"), 2)
                    ' The discount is written as zero, so vLiq always equals vOrig.
                    rowXML("vDesc") = ValorXML(0, 2)
                    rowXML("vLiq") = ValorXML(tblAux.Fields("ValorTitulo"), 2)
                    Do While Not tblAux.EOF
                        rowXML = ds.Tables("dup").Rows.Add()
                        rowXML("cobr_Id") = lCobr_Id
                        ' The instalment number is written with three digits, so 1 becomes "001".
                        rowXML("nDup") = Format(tblAux.Fields("Parcela"), "000")
                        rowXML("dVenc") = Format(CDate(tblAux.Fields("DataVcto")), "yyyy-MM-dd")
                        rowXML("vDup") = ValorXML(tblAux.Fields("Valor"), 2)
                        tblAux.MoveNext()
                    Loop
                End If
            End If

            lEtapa = "Pagamento"
            ' The computed note value is passed so that a sale without payment rows is paid in one
            ' detPag of exactly vNF.
            Pagamento(tblMovimento, lInfNFe_Id, lValorNota, lModelo)

            ' infIntermed is written only when Intermediador is 1 and an intermediary CNPJ is
            ' stored. The presence-based indIntermed above reads the same field.
            If fCommander.ValNull(tblMovimento.Fields("Intermediador"), "**") = 1 And fCommander.ValNull(tblMovimento.Fields("IntermediadorCNPJ"), "") <> "" Then
                rowXML = ds.Tables("infIntermed").Rows.Add()
                rowXML("infNFe_Id") = lInfNFe_Id
                rowXML("CNPJ") = fCommander.SoNumeros(tblMovimento.Fields("IntermediadorCNPJ"))
                rowXML("idCadIntTran") = tblMovimento.Fields("IntermediadorIdentificador")
            End If

            lEtapa = "Informações adicionais"
            ' The two observations and the extra text are joined with spaces, and Trim drops the
            ' spaces left by empty parts. The texts from CarregarTextos are appended next.
            Dim lInfCpl As String = Trim(fCommander.ValNull(tblMovimento.Fields("Observacao1"), "") & " " & fCommander.ValNull(tblMovimento.Fields("Observacao2"), "") & " " & fCommander.ValNull(tblMovimento.Fields("TextoAdicional"), ""))
            Dim lTextos As String = ""
            Dim lInfAdFisco As String = ""
            CarregarTextos(lControle, lTextos, lInfAdFisco)
            lInfCpl = Trim(lInfCpl & " " & lTextos)
            If lInfCpl <> "" Or lInfAdFisco <> "" Then
                rowXML = ds.Tables("infAdic").Rows.Add()
                rowXML("infNFe_Id") = lInfNFe_Id
                ' infAdFisco is cut to 2000 characters and infCpl to 5000. infAdic is added only
                ' when at least one of them has text.
                If lInfAdFisco <> "" Then rowXML("infAdFisco") = Left(lInfAdFisco, 2000)
                If lInfCpl <> "" Then rowXML("infCpl") = Left(lInfCpl, 5000)
            End If

            lEtapa = "Montando XML"
            ' GetXml nests rows by their relations but writes each row's own columns before its
            ' child rows. OrdenaXML fixes that order and adds the tax-reform fragments before
            ' signing.
            XML.LoadXml(ds.GetXml)
            OrdenaXML(XML, lFragmentos, IS_IBS_CBS_Total(lControle))

            lEtapa = "Assinatura certificado"
            Try
                ' Signing runs in its own Try so the recorded message names the branch. It must
                ' come after OrdenaXML, because changing the XML afterwards would not match the
                ' signature.
                geraAssinaturaDigitalXML(bytblFilial, lChave, XML)
            Catch ex As Exception
                Imprime("Erro ao assinar xml da Filial [" & bytblFilial.Fields("codigo") & "]: " & ex.Message, lControle)
                Return Nothing
            End Try

            ' The QR code is built from the signed XML. QR version "1.00" uses MontaLinkQRCode;
            ' any other or empty version uses MontaLinkQRCode2, which also receives the branch.
            If lModelo = 65 Then
                lEtapa = "QR Code"
                Dim lQRCode As String
                If fCommander.ValNull(bytblFilial.Fields("NFCeQRCodeVersao"), "") = "1.00" Then
                    lQRCode = MontaLinkQRCode(XML.OuterXml, fCommander.ValNull(bytblFilial.Fields("NFCeTokenID"), "**"), fCommander.ValNull(bytblFilial.Fields("NFCeToken"), ""), bytblNFE.Fields("Versao"))
                Else
                    lQRCode = MontaLinkQRCode2(XML.OuterXml, fCommander.ValNull(bytblFilial.Fields("NFCeTokenID"), "**"), fCommander.ValNull(bytblFilial.Fields("NFCeToken"), ""), bytblNFE.Fields("Versao"), bytblFilial)
                End If
                Dim lSupl As XmlElement = XML.CreateElement("infNFeSupl", xmlNameSpace)
                ' The link goes in a CDATA section so that characters such as & are not escaped
                ' inside qrCode.
                lSupl.AppendChild(XML.CreateElement("qrCode", xmlNameSpace)).InnerXml = "<![CDATA[" & lQRCode & "]]>"
                lSupl.AppendChild(XML.CreateElement("urlChave", xmlNameSpace)).InnerText = getURLConsulta(bytblFilial.Fields("UF"), lAmbiente)
                ' infNFeSupl is placed right after infNFe, the root's first child, which puts it
                ' before the Signature element added by signing.
                XML.DocumentElement.InsertAfter(lSupl, XML.DocumentElement.FirstChild)

                tblAux.Clear()
                tblAux.Add("QRCodeLink", lQRCode, Recordset.TP.Texto)
                fCommander.AtribuirDataOperador(tblAux)
                ' The QR link is also saved on the MovimentoNFE row.
                dbNFE.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & tblAux.Update(False) & " WHERE Controle = " & lControle)
            End If

            lEtapa = "Gravando XML"
            ' Any XML stored earlier for this control number is deleted first, so a note generated
            ' again leaves one stored copy.
            fCommander.Exclusao("NFE", " where controle = " & lControle, dbNFE, Replace(fBaseNFE, ".DBO", ""))
            tblAux.Clear()
            tblAux.Add("Controle", lControle, Recordset.TP.Inteiro)
            tblAux.Add("XML", XML.OuterXml, Recordset.TP.Texto)
            fCommander.AtribuirDataOperador(tblAux)
            ' The XML is stored before validation, so a note that fails the schema is still kept
            ' in NFE.
            dbNFE.Execute("INSERT INTO " & fBaseNFE & ".NFE " & tblAux.Insert(False))

            ' Each schema error is recorded on the row and resets its Lote to 0 (ValidationEventHandler).
            lEtapa = "Validando schema"
            ' ferrControle tells the validation handler which row to mark. It is reset to 0
            ' afterwards so that later validations are not written to this row.
            ferrControle = lControle
            validaXML(XML, fCommander.Caminho & "\Schema\nfe_v" & bytblNFE.Fields("Versao") & ".xsd", bytblNFE.Fields("Versao"))
            ferrControle = 0
            tblAux.Open("SELECT Lote FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE WHERE Controle = " & lControle, dbNFE, True, 0, 10, 0, "")
            ' A Lote of 0 after validation means the handler recorded at least one schema error,
            ' so the note is not returned for sending.
            If fCommander.ValNull(tblAux.Fields("Lote"), "**") = 0 Then Return Nothing

            Return XML
        Catch ex As Exception
            ' Any exception ends generation with a message that starts with the stage held in
            ' lEtapa.
            Imprime("Erro gerando NF-e: " & lEtapa & " - " & ex.Message, lControle)
            Return Nothing
        End Try
    End Function

    ''' <summary>Decimal text with a dot and the given places, as the layout writes values.</summary>
    Private Function ValorXML(ByVal byValor As Object, ByVal byCasas As Integer) As String
        ' Null becomes 0 and the value is formatted with exactly byCasas decimals and no thousands
        ' separator. CPonto then converts the separator. For example, 1234.5 with 2 places becomes
        ' "1234.50", and null becomes "0.00".
        Return CPonto(Format(CDec(fCommander.ValNull(byValor, "**")), "0." & StrDup(byCasas, "0")))
    End Function

    ''' <summary>CPF (TipoDocumento 2) in digits; otherwise the CNPJ, which may also hold letters.</summary>
    Private Sub Documento(byLinha As DataRow, byTipo As Object, byDocumento As Object)
        If byTipo = 2 Then
            byLinha("CPF") = fCommander.SoNumeros(byDocumento)
        Else
            ' For a CNPJ only punctuation is removed, so letters are kept. A null document becomes
            ' an empty CNPJ.
            byLinha("CNPJ") = Regex.Replace(fCommander.ValNull(byDocumento, ""), "[^a-zA-Z0-9]", "")
        End If
    End Sub

    ''' <summary>
    ''' Fills the address columns shared by enderEmit, enderDest and entrega. Street and
    ''' neighbourhood are cut to 60 characters, an empty number becomes "S/N", and CEP is written
    ''' only when it has digits.
    ''' </summary>
    Private Sub Endereco(byLinha As DataRow, byLogradouro As Object, byNumero As Object, byComplemento As Object, byBairro As Object, byCidadeIBGE As Object, byCidade As Object, byUF As Object, byCEP As Object, byFone As Object,
                         Optional byPais As Object = Nothing, Optional byNomePais As Object = Nothing)
        byLinha("xLgr") = Left(fCommander.ValNull(byLogradouro, ""), 60)
        byLinha("nro") = If(fCommander.ValNull(byNumero, "") = "", "S/N", byNumero)
        If fCommander.ValNull(byComplemento, "") <> "" Then byLinha("xCpl") = Left(byComplemento, 60)
        byLinha("xBairro") = Left(fCommander.ValNull(byBairro, ""), 60)
        byLinha("cMun") = fCommander.ValNull(byCidadeIBGE, "")
        byLinha("xMun") = fCommander.ValNull(byCidade, "")
        byLinha("UF") = fCommander.ValNull(byUF, "")
        If fCommander.SoNumeros(fCommander.ValNull(byCEP, "")) <> "" Then byLinha("CEP") = fCommander.SoNumeros(byCEP)
        ' Only the addresses of emit and dest carry the country and phone.
        If byLinha.Table.Columns.Contains("cPais") AndAlso byLinha.Table.TableName <> "entrega" Then
            ' A missing country code (0) becomes 1058 and a missing country name becomes "BRASIL".
            ' The phone is written only when it has digits.
            byLinha("cPais") = If(fCommander.ValNull(byPais, "**") = 0, 1058, byPais)
            byLinha("xPais") = If(fCommander.ValNull(byNomePais, "") = "", "BRASIL", byNomePais)
            If fCommander.SoNumeros(fCommander.ValNull(byFone, "")) <> "" Then byLinha("fone") = fCommander.SoNumeros(byFone)
        End If
    End Sub

    ''' <summary>
    ''' The ICMS group of an item: CSOSN groups for Simples Nacional branches, CST groups otherwise,
    ''' from the item's stored bases, rates and values.
    ''' </summary>
    Private Sub ICMSItem(bytblItem As Recordset, byImposto_Id As Long, bySimples As Boolean, byTot As Dictionary(Of String, Decimal))
        Dim rowXML As DataRow = ds.Tables("ICMS").Rows.Add()
        rowXML("imposto_Id") = byImposto_Id
        Dim lICMS_Id As Long = rowXML("ICMS_Id")
        ' A missing code reads as 0. On a regular branch that selects the ICMS00 group; on a
        ' Simples branch it becomes CSOSN 102.
        Dim lCodigo As Integer = fCommander.ValNull(bytblItem.Fields("TributacaoICMS"), "**")
        Dim lGrupo As String
        If bySimples Then
            Select Case lCodigo
                Case 101 : lGrupo = "ICMSSN101"
                Case 201 : lGrupo = "ICMSSN201"
                Case 202, 203 : lGrupo = "ICMSSN202"
                Case 500 : lGrupo = "ICMSSN500"
                Case 900 : lGrupo = "ICMSSN900"
                ' On a Simples branch, any code that is not listed above uses the ICMSSN102 group.
                ' Codes below 100, such as a CST 40, are rewritten to 102; codes from 100 up keep
                ' their value.
                Case Else : lGrupo = "ICMSSN102" : If lCodigo < 100 Then lCodigo = 102
            End Select
        Else
            Select Case lCodigo
                Case 41, 50 : lGrupo = "ICMS40"
                Case 0, 10, 20, 30, 40, 51, 60, 70 : lGrupo = "ICMS" & Format(lCodigo, "00")
                ' On a regular branch, codes 41 and 50 share ICMS40 with their own CST, the listed
                ' codes use their own group, and anything else becomes ICMS90 with CST 90.
                Case Else : lGrupo = "ICMS90" : lCodigo = 90
            End Select
        End If

        rowXML = ds.Tables(lGrupo).Rows.Add()
        rowXML("ICMS_Id") = lICMS_Id
        rowXML("orig") = fCommander.ValNull(bytblItem.Fields("OrigemICMS"), "**")
        ' Format "00" pads a CST to two digits, for example 0 becomes "00", and leaves a
        ' three-digit CSOSN as it is.
        rowXML(If(bySimples, "CSOSN", "CST")) = Format(lCodigo, "00")

        Dim lBase As Decimal = fCommander.ValNull(bytblItem.Fields("baseICM"), "**")
        Dim lValor As Decimal = fCommander.ValNull(bytblItem.Fields("ValorICM"), "**")
        Dim lBaseST As Decimal = fCommander.ValNull(bytblItem.Fields("baseicmssubst"), "**")
        Dim lValorST As Decimal = fCommander.ValNull(bytblItem.Fields("ValorICMSSubst"), "**")
        Dim lColunas = rowXML.Table.Columns

        ' VB gives And precedence over Or. Every group with a vBC column other than ICMSSN900 gets
        ' base, rate and value; ICMSSN900 gets them only when the item has a positive base. modBC
        ' is always 3.
        If lColunas.Contains("vBC") And lGrupo <> "ICMSSN900" Or (lGrupo = "ICMSSN900" And lBase > 0) Then
            rowXML("modBC") = 3
            ' The base reduction is written only for groups that have pRedBC and only when the
            ' item's reduction is positive.
            If lColunas.Contains("pRedBC") And fCommander.ValNull(bytblItem.Fields("AliqICMRED"), "**") > 0 Then rowXML("pRedBC") = ValorXML(bytblItem.Fields("AliqICMRED"), 4)
            rowXML("vBC") = ValorXML(lBase, 2)
            rowXML("pICMS") = ValorXML(bytblItem.Fields("aliqicm"), 4)
            If lGrupo = "ICMS51" Then
                ' For ICMS51 the operation's ICMS is the ICMS due plus the deferred part. For
                ' example, 12.00 due and 6.00 deferred give vICMSOp 18.00.
                rowXML("vICMSOp") = ValorXML(lValor + fCommander.ValNull(bytblItem.Fields("ValorIcmDiferido"), "**"), 2)
                rowXML("pDif") = ValorXML(bytblItem.Fields("PercIcmDiferido"), 4)
                rowXML("vICMSDif") = ValorXML(bytblItem.Fields("ValorIcmDiferido"), 2)
            End If
            rowXML("vICMS") = ValorXML(lValor, 2)
            byTot("vBC") += lBase
            byTot("vICMS") += lValor
        End If
        ' The ST fields are written for any group with a vBCST column. ICMSSN900 gets them only
        ' when the item has a positive ST base. A missing modBCST becomes 4.
        If lColunas.Contains("vBCST") And (lGrupo <> "ICMSSN900" Or lBaseST > 0) Then
            rowXML("modBCST") = fCommander.ValNull(bytblItem.Fields("ModalidadeCalcST"), 4)
            If fCommander.ValNull(bytblItem.Fields("PercMVA"), "**") > 0 Then rowXML("pMVAST") = ValorXML(bytblItem.Fields("PercMVA"), 4)
            rowXML("vBCST") = ValorXML(lBaseST, 2)
            rowXML("pICMSST") = ValorXML(bytblItem.Fields("PercICMSST"), 4)
            rowXML("vICMSST") = ValorXML(lValorST, 2)
            byTot("vBCST") += lBaseST
            byTot("vST") += lValorST
        End If
        ' The Simples credit rate and value are written for every group that has a pCredSN column.
        If lColunas.Contains("pCredSN") Then
            rowXML("pCredSN") = ValorXML(bytblItem.Fields("PercCreditoSimples"), 4)
            rowXML("vCredICMSSN") = ValorXML(bytblItem.Fields("ValorCreditoSimples"), 2)
        End If
    End Sub

    Private Sub PisCofinsItem(bytblItem As Recordset, byImposto_Id As Long, byTributo As String, byCST As Object, byBase As Object, byAliquota As Object, byValor As Object, byTot As Dictionary(Of String, Decimal))
        Dim rowXML As DataRow = ds.Tables(byTributo).Rows.Add()
        rowXML("imposto_Id") = byImposto_Id
        Dim lTributo_Id As Long = rowXML(byTributo & "_Id")
        ' An item without a CST is taken as exempt (07).
        Dim lCST As Integer = If(fCommander.ValNull(byCST, "") = "", 7, CInt(byCST))
        ' CST 0 to 2 uses the Aliq group, 3 to 9 the NT group, and anything higher the Outr group.
        ' For example, 1 gives PISAliq, 7 gives PISNT and 49 gives PISOutr. Only Aliq and Outr
        ' write base, rate and value and add to the total.
        Dim lGrupo As String = If(lCST <= 2, "Aliq", If(lCST <= 9, "NT", "Outr"))
        rowXML = ds.Tables(byTributo & lGrupo).Rows.Add()
        rowXML(byTributo & "_Id") = lTributo_Id
        rowXML("CST") = Format(lCST, "00")
        If lGrupo <> "NT" Then
            rowXML("vBC") = ValorXML(byBase, 2)
            rowXML("p" & byTributo) = ValorXML(byAliquota, 4)
            rowXML("v" & byTributo) = ValorXML(byValor, 2)
            byTot("v" & byTributo) += fCommander.ValNull(byValor, "**")
        End If
    End Sub

    ''' <summary>
    ''' Carrier, vehicle and volumes of an NF-e. The carrier is a Forcli row, as the customer is.
    ''' </summary>
    Private Sub Transporte(bytblMovimento As Recordset, byTransp_Id As Long)
        Dim rowXML As DataRow
        Dim tblTransportadora As New Recordset

        ' The carrier block is read only when the movement points to a carrier code above 0. A
        ' code with no matching Forcli row adds nothing.
        If fCommander.ValNull(bytblMovimento.Fields("Transportadora"), "**") > 0 Then
            tblTransportadora.Open("SELECT Forcli.TipoDocumento, Forcli.Documento, Forcli.RazaoSocial, Forcli.Nome, Forcli.IE, Forcli.Endereco, Forcli.NumeroEndereco, Forcli.UF, Cidade.Nome AS NomeCidade FROM Forcli LEFT JOIN Cidade ON Forcli.CodigoCidade = Cidade.Codigo WHERE Forcli.Codigo = " & CLng(bytblMovimento.Fields("Transportadora")), dbNFE, True, 0, 10, 0, "")
            If Not tblTransportadora.EOF Then
                rowXML = ds.Tables("transporta").Rows.Add()
                rowXML("transp_Id") = byTransp_Id
                Documento(rowXML, tblTransportadora.Fields("TipoDocumento"), tblTransportadora.Fields("Documento"))
                rowXML("xNome") = Left(fCommander.ValNull(tblTransportadora.Fields("RazaoSocial"), tblTransportadora.Fields("Nome")), 60)
                If fCommander.SoNumeros(fCommander.ValNull(tblTransportadora.Fields("IE"), "")) <> "" Then rowXML("IE") = fCommander.SoNumeros(tblTransportadora.Fields("IE"))
                ' The carrier address is "street, number" cut to 60 characters. A missing number
                ' becomes "S/N".
                If fCommander.ValNull(tblTransportadora.Fields("Endereco"), "") <> "" Then rowXML("xEnder") = Left(tblTransportadora.Fields("Endereco") & ", " & fCommander.ValNull(tblTransportadora.Fields("NumeroEndereco"), "S/N"), 60)
                If fCommander.ValNull(tblTransportadora.Fields("NomeCidade"), "") <> "" Then rowXML("xMun") = tblTransportadora.Fields("NomeCidade")
                If fCommander.ValNull(tblTransportadora.Fields("UF"), "") <> "" Then rowXML("UF") = tblTransportadora.Fields("UF")
            End If
        End If

        If fCommander.ValNull(bytblMovimento.Fields("PlacaTransp"), "") <> "" Then
            rowXML = ds.Tables("veicTransp").Rows.Add()
            rowXML("transp_Id") = byTransp_Id
            ' Dashes are removed from the plate. The vehicle's UF is taken from the customer's UF.
            rowXML("placa") = Replace(bytblMovimento.Fields("PlacaTransp"), "-", "")
            rowXML("UF") = fCommander.ValNull(bytblMovimento.Fields("ForcliUF"), "")
        End If

        ' A volume is written when either the quantity or the gross weight is positive. Both
        ' weights get three decimals and default to "0.000".
        If fCommander.ValNull(bytblMovimento.Fields("VolumeQtd"), "**") > 0 Or fCommander.ValNull(bytblMovimento.Fields("PesoBru"), "**") > 0 Then
            rowXML = ds.Tables("vol").Rows.Add()
            rowXML("transp_Id") = byTransp_Id
            rowXML("qVol") = CLng(fCommander.ValNull(bytblMovimento.Fields("VolumeQtd"), "**"))
            If fCommander.ValNull(bytblMovimento.Fields("VolumeEspecie"), "") <> "" Then rowXML("esp") = bytblMovimento.Fields("VolumeEspecie")
            If fCommander.ValNull(bytblMovimento.Fields("VolumeMarca"), "") <> "" Then rowXML("marca") = bytblMovimento.Fields("VolumeMarca")
            If fCommander.ValNull(bytblMovimento.Fields("VolumeNumero"), "") <> "" Then rowXML("nVol") = bytblMovimento.Fields("VolumeNumero")
            rowXML("pesoL") = ValorXML(bytblMovimento.Fields("PesoLiq"), 3)
            rowXML("pesoB") = ValorXML(bytblMovimento.Fields("PesoBru"), 3)
        End If
    End Sub

    ''' <summary>
    ''' One detPag per payment of the sale (MovimentoCondicaoPgto), the card group with the acquirer
    ''' of the payment's TEF transaction, and the change; without payments, the whole value under
    ''' the movement's payment form.
    ''' </summary>
    Private Sub Pagamento(bytblMovimento As Recordset, byInfNFe_Id As Long, byValorNota As Decimal, byModelo As Integer)
        Dim rowXML As DataRow
        Dim tblPagamentos As New Recordset
        Dim tblTEF As New Recordset
        Dim lTroco As Decimal = 0
        Dim lControle As Long = CLng(bytblMovimento.Fields("Controle"))

        ' Exactly one pag row holds every detPag. This is why vTroco can be written to the first
        ' pag row below.
        rowXML = ds.Tables("pag").Rows.Add()
        rowXML("infNFe_Id") = byInfNFe_Id
        Dim lPag_Id As Long = rowXML("pag_Id")

        tblPagamentos.Open("SELECT MovimentoCondicaoPgto.Controle, MovimentoCondicaoPgto.Valor, MovimentoCondicaoPgto.Troco, CondicoesPgto.IndiceFormaPgto FROM " & fBaseCupom & ".MovimentoCondicaoPgto AS MovimentoCondicaoPgto LEFT JOIN CondicoesPgto ON CondicoesPgto.Codigo = MovimentoCondicaoPgto.CondicaoPgto WHERE MovimentoCondicaoPgto.ItemControle = " & lControle, dbNFE, True, 0, 10, 0, "")
        ' Without payment rows, a single detPag carries the movement's payment form and the whole
        ' note value. The TEF recordset passed here was never opened.
        If tblPagamentos.EOF Then
            DetalhePagamento(lPag_Id, bytblMovimento.Fields("IndiceFormaPgto"), byValorNota, tblTEF)
        End If
        Do While Not tblPagamentos.EOF
            ' Each payment opens its TEF transactions by the payment's control number, so a card
            ' payment can name its acquirer and authorization.
            tblTEF.Open("SELECT CodigoAutorizadora, NomeInstituicao, CodigoAutorizacao FROM TEFTransacao WHERE ControleOrigem = " & CLng(tblPagamentos.Fields("Controle")), dbNFE, True, 0, 10, 0, "")
            DetalhePagamento(lPag_Id, tblPagamentos.Fields("IndiceFormaPgto"), fCommander.ValNull(tblPagamentos.Fields("Valor"), "**"), tblTEF)
            lTroco += fCommander.ValNull(tblPagamentos.Fields("Troco"), "**")
            tblPagamentos.MoveNext()
        Loop
        ' Change from all payments is added together and written once. OrdenaXML then moves vTroco
        ' after the detPag elements.
        If lTroco > 0 Then ds.Tables("pag").Rows(0)("vTroco") = ValorXML(lTroco, 2)
    End Sub

    Private Sub DetalhePagamento(byPag_Id As Long, byForma As Object, byValor As Decimal, bytblTEF As Recordset)
        Dim rowXML As DataRow = ds.Tables("detPag").Rows.Add()
        rowXML("pag_Id") = byPag_Id
        Dim lDetPag_Id As Long = rowXML("detPag_Id")
        Dim lForma As Integer = fCommander.ValNull(byForma, "**")
        ' A missing form (0) becomes 99, which also writes xPag "Outros". The code is always two
        ' digits, for example 3 becomes "03".
        If lForma = 0 Then lForma = 99
        rowXML("tPag") = Format(lForma, "00")
        If lForma = 99 Then rowXML("xPag") = "Outros"
        rowXML("vPag") = ValorXML(byValor, 2)
        ' Credit and debit cards (03, 04, 17 PIX) carry the card group; a TEF transaction names the acquirer.
        If lForma = 3 Or lForma = 4 Or lForma = 17 Then
            rowXML = ds.Tables("card").Rows.Add()
            rowXML("detPag_Id") = lDetPag_Id
            If Not bytblTEF.EOF Then
                ' tpIntegra is 1 when a TEF transaction exists. The acquirer CNPJ and the
                ' authorization code are added only when found. Without a TEF transaction
                ' tpIntegra is 2.
                rowXML("tpIntegra") = 1
                Dim lCNPJ As String = RetornaCNPJAutorizadora(fCommander.ValNull(bytblTEF.Fields("CodigoAutorizadora"), ""), fCommander.ValNull(bytblTEF.Fields("NomeInstituicao"), ""))
                If lCNPJ <> "" Then rowXML("CNPJ") = lCNPJ
                If fCommander.ValNull(bytblTEF.Fields("CodigoAutorizacao"), "") <> "" Then rowXML("cAut") = bytblTEF.Fields("CodigoAutorizacao")
            Else
                rowXML("tpIntegra") = 2
            End If
        End If
    End Sub

    ''' <summary>
    ''' GetXml writes a row's own columns before its nested rows; this puts enderEmit, enderDest,
    ''' infAdProd and vTroco where the layout has them, adds the tax-reform fragments of each item
    ''' and of the totals, and drops empty optional groups the DataSet leaves.
    ''' </summary>
    Private Sub OrdenaXML(byXML As XmlDocument, byFragmentos As Dictionary(Of Integer, String), byFragmentoTotal As String)
        Dim lNS As New XmlNamespaceManager(byXML.NameTable)
        ' The note uses a default namespace, so XPath needs the "n" prefix bound to it, or no
        ' element would match.
        lNS.AddNamespace("n", xmlNameSpace)

        For Each lPar In {"emit/enderEmit", "dest/enderDest"}
            ' Each pair becomes a path such as "//n:emit/n:enderEmit". A missing dest or enderDest
            ' is skipped.
            Dim lEndereco As XmlNode = byXML.SelectSingleNode("//n:" & lPar.Replace("/", "/n:"), lNS)
            If lEndereco Is Nothing Then Continue For
            Dim lAnterior As XmlNode = lEndereco.ParentNode.SelectSingleNode("n:xFant", lNS)
            If lAnterior Is Nothing Then lAnterior = lEndereco.ParentNode.SelectSingleNode("n:xNome", lNS)
            ' The address is moved right after xFant, or after xNome when there is no trade name.
            ' If neither exists, InsertAfter with a null reference moves it to the start of its
            ' parent.
            lEndereco.ParentNode.InsertAfter(lEndereco, lAnterior)
        Next
        For Each lDet As XmlNode In byXML.SelectNodes("//n:det", lNS)
            Dim lInfAdProd As XmlNode = lDet.SelectSingleNode("n:infAdProd", lNS)
            ' infAdProd is moved to the end of its det. The imposto fragment for that item is then
            ' appended inside imposto, chosen by the det's nItem attribute.
            If lInfAdProd IsNot Nothing Then lDet.AppendChild(lInfAdProd)
            AcrescentaFragmento(lDet.SelectSingleNode("n:imposto", lNS), byFragmentos(CInt(lDet.Attributes("nItem").Value)))
        Next
        Dim lTroco As XmlNode = byXML.SelectSingleNode("//n:pag/n:vTroco", lNS)
        If lTroco IsNot Nothing Then lTroco.ParentNode.AppendChild(lTroco)
        ' The totals fragment is appended at the end of total, after ICMSTot.
        AcrescentaFragmento(byXML.SelectSingleNode("//n:total", lNS), byFragmentoTotal)
    End Sub

    Private Sub AcrescentaFragmento(byPai As XmlNode, byFragmento As String)
        ' An empty fragment adds nothing.
        If byFragmento = "" Then Return
        Dim lFragmento As New XmlDocument
        ' The fragment is wrapped in a temporary root with the note's namespace. This lets several
        ' sibling elements parse as one document, and their unprefixed names take the NFe
        ' namespace.
        lFragmento.LoadXml("<x xmlns=""" & xmlNameSpace & """>" & byFragmento & "</x>")
        For Each lNo As XmlNode In lFragmento.DocumentElement.ChildNodes
            ' Each child is deep-copied into the note's document before being appended, because
            ' nodes cannot move between XmlDocuments.
            byPai.AppendChild(byPai.OwnerDocument.ImportNode(lNo, True))
        Next
    End Sub

End Class
