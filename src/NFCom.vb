' Builds the NFCom XML document for one fiscal note. It reads the note's Movimento row, the
' issuing branch row, the items and their tax side tables, and fills the shared DataSet ds one
' table at a time. Each child row is linked to its parent through the auto-numbered Id read from
' the parent row right after Rows.Add, so a parent must always be added before its children. After
' ds is serialized, the method reorders two total groups and appends the QR code supplement.
' Unless byEspelho is set, it then signs the document, stores it and validates it against the
' schema. Option Compare Text makes the = and Select Case string tests here ignore case.
Option Compare Text

Imports CentralDranolix.Net
Imports System.Text.RegularExpressions
Imports System.Xml

Partial Public Class NFCom

    ''' <summary>
    ''' Gera arquivo XML a partir da NOTAFISCAL
    ''' </summary>
    Public Function GerarNFCom(ByVal byTblFilial As Recordset, ByVal tblNFE As Recordset, Optional ByVal byEspelho As Boolean = False) As String

        ' Receives gFat_Id of the billing group. It is used only to link a gPIX child to that
        ' group.
        Dim ControleGrupoFat As Long
        Dim ExportacaoIndiretaNCMInternacional As Boolean
        Dim dataHoraEmissao As Date
        Dim ValorUnitarioItem As Decimal
        ' Holds the current stage label, set before each block so the final Catch can say where an
        ' exception was raised. Because it is also the return value, any GoTo fim returns the
        ' label of the stage that was being built at that moment.
        Dim EtapaXML As String
        Dim tblMovimento As New Recordset
        Dim tblItens As New Recordset
        Dim tblAux As New Recordset
        Dim tblDupli As New Recordset
        Dim tblBanco As New Recordset
        Dim tblImpostoItem As New Recordset
        Dim tblNFEAux As New Recordset
        Dim tblAux2 As New Recordset
        Dim tblTelefone As Recordset
        Dim rowXML As DataRow
        Dim nItem As Long
        Dim I1 As Long
        Dim chaveNFCom As String
        Dim I3 As Long
        Dim I2 As Long
        Dim IE As String
        Dim ControleDest As Long
        Dim ControleInfNFe As Long
        Dim ControleEmit As Long
        Dim strOrdemImpressaoItensNFE As String

        ' Filled only at the end, from ds.GetXml, after every table row has been added. The later
        ' reordering, the QR supplement, the signature and the validation all work on this one
        ' document.
        Dim XML As New System.Xml.XmlDocument
        Dim XMLEL As System.Xml.XmlElement
        Dim infNFeSup As System.Xml.XmlElement
        Dim qrCode As System.Xml.XmlElement
        Dim NomeProduto1 As String = ""
        Dim TextoAdicional As String = ""
        ' Both observation flags default to 1. Observacao1 and Observacao2 therefore stay out of
        ' infCpl unless a movimentoaux row sets them to 0.
        Dim IgnorarObservacao1NaNota As Byte = 1
        Dim IgnorarObservacao2NaNota As Byte = 1
        Dim ValorTotalCOFINS As Double = 0
        Dim ValorTotalPIS As Double = 0
        Dim TotalRetidoCofins As Double = 0
        Dim TotalRetidoPIS As Double = 0
        Dim estado As String
        Dim TextoCompl As String
        Dim addInfAdic As String
        Dim ChaveAcesso As String = ""
        Dim finNFe As Long = 0
        Dim QuantidadeProdutos As Double = 0
        Dim ValUnitDesc As Double = 0
        Dim Enquadramento As Long = 0
        Dim TotalDescontado As Double = 0
        ' Becomes 2 only when tblNFE.tpemis is 2. The value feeds the access-key calculation,
        ' tpEmis, the choice of emission timestamp and the dhCont/xJust pair.
        Dim CodTipoEmis As Long = CLng("1")
        Dim ValorProdLiq As Double = 0
        Dim ValorTotalServicos As Double = 0
        Dim DescricaoProdTbl As String
        Dim TotalvFCPUFDest As Double = 0
        Dim TotalvICMSUFDest As Double = 0
        Dim TotalvICMSUFEmi As Double = 0
        Dim PercReducao As Double = 0
        Dim ValorBaseIcms As Double = 0
        Dim ValorIcms As Double = 0
        Dim TotalvFCP As Double = 0
        Dim FusoReferencia As String
        Dim IE_SUBTRIB As String = ""
        Dim Recor As New Recordset
        Dim SQL As String
        Dim FormatacaoCodigoProduto As Integer
        Dim imprimirReferencia As Boolean = False
        Dim TotalVDeson As Decimal
        Dim TotalVDesonR As Decimal
        Dim DescontoRateio As Double
        Dim VDeson As Double
        ' Read once from the branch. Only a value of exactly six characters is used to build a
        ' custom time zone for dhEmi, while FusoHorario always receives the whole value for the
        ' offset suffix.
        Dim strFusoHorario As String = fCommander.ValNull(byTblFilial.Fields("FusoHorario"), "")
        Dim qrCodeNFCom As String = ""
        ' Recomputed for every item before it is read, so one item's value never carries over to
        ' the next.
        Dim ComCST As Boolean = True
        Dim TotalFUST As Double = 0
        Dim TotalFUNTTEL As Double = 0
        ' Starts True and is cleared only inside the bank-movement block, when a boleto,
        ' direct-debit or PIX record is found. While it stays True, the header gets indPrePago = 1
        ' and no gFat group is written.
        Dim NFComPrePaga As Boolean = True

        Dim flag As String
        Dim tpAssinante As String
        Dim CodigoProduto As String
        Dim IgnorarComplItemNaNota As Byte
        Dim TotalItem As Decimal
        Dim ValorProdAux1 As Decimal
        Dim ImprimirNLoteSerie As Boolean
        Dim ImprimirBaseSTValorSTAbaixoDescricao As Boolean
        Dim ImprimirOrdemCompraComplementoProduto As Boolean
        Dim ImprimirUtilidadeProdutoAbaixoDescricao As Boolean
        Dim InformarEmailDestinatario As String

        ' A successful build returns the note's Controle, so callers can only detect success by
        ' comparing the result with it. A missing Movimento returns "False", the payment checks
        ' return their own message, and other early exits return the stage label current at the
        ' time. For example, a non-numeric series returns "Select Movimento".
        EtapaXML = ""
        estado = ""

        Try

            ' Width used to zero-pad numeric product codes in cProd. A width of 0 keeps the code
            ' as stored.
            FormatacaoCodigoProduto = fCommander.ValNull(fCommander.BuscaEntradaPadrao("NotaSaidaFormatacaoCodigoProdutoNFE", dbNFCom), "**")
            ' Branch-specific entries are looked up by appending the branch Codigo to the key, so
            ' branch 5 reads the key ending in "5". A value of 1 prints Referencia as cProd when
            ' the product has one.
            If fCommander.ValNull(fCommander.BuscaEntradaPadrao("FilialImprimirReferenciaNoLugarDoCodigoNFe" & byTblFilial.Fields("Codigo"), dbNFCom), "**") = 1 Then
                imprimirReferencia = True
            End If
            ImprimirNLoteSerie = fCommander.ValNull(fCommander.BuscaEntradaPadrao("FilialImprimirNLoteSerie" & byTblFilial.Fields("Codigo"), dbNFCom), "**") = 1
            ImprimirBaseSTValorSTAbaixoDescricao = fCommander.ValNull(fCommander.BuscaEntradaPadrao("FilialImprimirBaseSTValorSTAbaixoDescricao" & byTblFilial.Fields("Codigo"), dbNFCom), "**") = 1
            ImprimirOrdemCompraComplementoProduto = fCommander.ValNull(fCommander.BuscaEntradaPadrao("NotaSaidaImprimirOrdemCompraComplementoProduto", dbNFCom), "**") = 1
            ImprimirUtilidadeProdutoAbaixoDescricao = fCommander.ValNull(fCommander.BuscaEntradaPadrao("FilialImprimirUtilidadeProdutoAbaixoDescricao" & byTblFilial.Fields("Codigo"), dbNFCom), "**") = 1
            InformarEmailDestinatario = fCommander.BuscaEntradaPadrao("NFEImpressaoInformarEmailDestinatarioNFe", dbNFCom)

            If tblNFE.Fields("tpemis") = 2 Then
                CodTipoEmis = 2
            End If

            EtapaXML = "Select Movimento"

            ' Loads the Movimento row together with its customer, CFOP, payment condition,
            ' carrier, delivery address (with its city and country) and activity branch. Every
            ' join is LEFT, so a missing customer or delivery address gives null fields instead of
            ' losing the row; only the Controle filter can make the result empty. The rest of the
            ' method reads the aliases such as CodigoForcli, NomeForcli and EnderecoEntrega*.
            SQL = "SELECT Movimento.Intermediador, Movimento.IntermediadorCNPJ, Movimento.IntermediadorIdentificador, Movimento.EndEntrega, Movimento.PlacaReboque, Movimento.PlacaReboque2, Movimento.Nivel,"
            SQL = SQL & " Movimento.Documentoecf, Movimento.DataHoraEmissao, Movimento.IndicadorPresenca, Movimento.HoraSaida, Movimento.PedidoCliente, Movimento.RetidoCSLL,"
            SQL = SQL & " Movimento.RetidoCOFINS, Movimento.ValorINSS, Movimento.RetidoPIS, Movimento.Finalidade, Movimento.Serie, Movimento.ValorDiferencialAliqST, Movimento.Embarque, Movimento.ValorServicos,"
            SQL = SQL & " Movimento.ValorAcrescimo, Movimento.PedidoCliente, Movimento.Representante, Movimento.EndRedespacho, Movimento.NotaFunrural, Movimento.SerieFunrural,"
            SQL = SQL & " Movimento.DataFunrural, Movimento.PercFunrural, Movimento.ValorFunrural, Movimento.ValorIPI, Movimento.Natureza, Movimento.Observacao2, Movimento.Observacao1, Movimento.Texto,"
            SQL = SQL & " Movimento.FormaPgto, Movimento.VolumeQtd, Movimento.VolumeEspecie, Movimento.VolumeMarca, Movimento.VolumeNumero, Movimento.PesoLiq, Movimento.PesoBru, Movimento.VolumeEspecie,"
            SQL = SQL & " Movimento.VolumeMarca, Movimento.VolumeNumero, Movimento.PesoLiq, Movimento.PesoBru, Movimento.VolumeQtd, Movimento.Transportadora, Movimento.PlacaTransp, Movimento.TipoFrete,"
            SQL = SQL & " Movimento.ValorOutros, Movimento.ValorNOTA, movimento.ValorDesconto, Movimento.ValorSeguro, Movimento.ValorFrete, Movimento.ValorProdutos, Movimento.ValorIcmsSubst,"
            SQL = SQL & " Movimento.ValorBaseICMSSubst, Movimento.ValorICMS, Movimento.BaseICMS, Movimento.TipoES, Movimento.NFSeSubstituida,"
            SQL = SQL & " Movimento.Filial, Movimento.Controle, Movimento.Data, Movimento.DataSaida, Movimento.Nota, OperacoesFiscais.NomeFiscal, CondicoesPgto.IndiceFormaPgto,"
            SQL = SQL & " Movimento.totalCSLL, Movimento.TotalCOFINS, Movimento.TotalPIS, Movimento.TotalvFCP, Movimento.TotalvFCPST, Movimento.TotalvFCPSTret, Movimento.CidadePrestacaoServico,"
            SQL = SQL & " Movimento.ValorProdutos, Movimento.ValorIR, Movimento.BaseINSS, Movimento.NFComNumContrato, Movimento.NFComDtInicioContrato, Movimento.NFComDtFimContrato,"
            SQL = SQL & " Forcli.Codigo AS CodigoForcli, Forcli.TipoDocumento, Forcli.Documento, Forcli.RazaoSocial, Forcli.Nome AS NomeForcli, Forcli.Fone, Forcli.IE, Forcli.SUFRAMA, Forcli.ClassificacaoICMS,"
            SQL = SQL & " Forcli.CEP, Forcli.UF, Forcli.Endereco, Forcli.NumeroEndereco, Forcli.EnderecoComplemento, Forcli.Bairro, Forcli.CodigoCidade, Forcli.CodPais, RamoAtividade.Nome RamoAtividade, "
            SQL = SQL & " Forcli.TipoServicoNFCom, ISNULL(Forcli.NFeNFCeValorUnitarioLiquido,0) AS NFeNFCeValorUnitarioLiquido,"
            SQL = SQL & " EnderecoEntrega.TipoDocumento AS EnderecoEntregaTipoDocumento, EnderecoEntrega.Documento AS EnderecoEntregaDocumento, EnderecoEntrega.Nome AS EnderecoEntregaNome,"
            SQL = SQL & " EnderecoEntrega.Endereco AS EnderecoEntregaEndereco, EnderecoEntrega.NumeroEndereco AS EnderecoEntregaNumeroEndereco,"
            SQL = SQL & " EnderecoEntrega.EnderecoComplemento AS EnderecoEntregaEnderecoComplemento, EnderecoEntrega.Bairro AS EnderecoEntregaBairro,"
            SQL = SQL & " EnderecoEntregaCidade.CodigoMunicipioFol AS EnderecoEntregaCidadeCodigoIBGE, EnderecoEntregaCidade.Nome AS EnderecoEntregaCidadeNome, EnderecoEntrega.UF AS EnderecoEntregaUF,"
            SQL = SQL & " EnderecoEntregaLivPaises.Codigo AS EnderecoEntregaPaisCodigo, EnderecoEntregaLivPaises.Nome AS EnderecoEntregaPaisNome,"
            SQL = SQL & " EnderecoEntrega.Fone AS EnderecoEntregaFone, EnderecoEntrega.Email AS EnderecoEntregaEmail, EnderecoEntrega.IE AS EnderecoEntregaIE, EnderecoEntrega.CEP AS EnderecoEntregaCEP,"
            SQL = SQL & " ISNULL(Transportadora.OcultarEnderecoEntregaNFe,0) AS OcultarEnderecoEntregaNFe, Movimento.RefAnoMes, TipoContasGeral.ImprimeBoleto"
            SQL = SQL & " FROM " & fBaseCupom & ".Movimento AS Movimento"
            SQL = SQL & " LEFT JOIN Forcli ON Movimento.Forcli = Forcli.Codigo"
            SQL = SQL & " LEFT JOIN OperacoesFiscais ON Movimento.Natureza = OperacoesFiscais.Codigo"
            SQL = SQL & " LEFT JOIN CondicoesPgto ON CondicoesPgto.Codigo = Movimento.FormaPgto"
            SQL = SQL & " LEFT JOIN Transportadora ON Transportadora.Codigo = Movimento.Transportadora"
            SQL = SQL & " LEFT JOIN Endereco AS EnderecoEntrega ON Movimento.EndEntrega = EnderecoEntrega.Codigo"
            SQL = SQL & " LEFT JOIN Cidade AS EnderecoEntregaCidade ON EnderecoEntrega.CodigoCidade = EnderecoEntregaCidade.Codigo"
            SQL = SQL & " LEFT JOIN LivPaises AS EnderecoEntregaLivPaises ON EnderecoEntrega.CodPais = EnderecoEntregaLivPaises.Codigo"
            SQL = SQL & " LEFT JOIN RamoAtividade ON RamoAtividade.Codigo = Forcli.RamoAtividade"
            SQL = SQL & " LEFT JOIN TipoContasGeral ON TipoContasGeral.Codigo = CondicoesPgto.TipoContas"
            ' CLng turns Controle into a number before it is concatenated, so the WHERE clause
            ' only ever holds a numeric literal.
            SQL = SQL & " WHERE Movimento.Controle = " & CLng(tblNFE.Fields("Controle"))
            tblMovimento.Open(SQL, dbNFCom, True, , 10)

            ' Without a Movimento nothing can be built. The message goes to Imprime and the
            ' function returns the text "False".
            If tblMovimento.EOF Then
                flag = "Erro gerando NOTA [" & tblNFE.Fields("NOTANFE") & "]. Erro: MOVIMENTO NÃO ENCONTRADO. Controle: " & tblNFE.Fields("controle")
                Call Imprime(flag, tblNFE.Fields("controle"))
                EtapaXML = CStr(False)
                GoTo fim
            End If

            ' Serie is later converted with CDbl for the serie element and passed to the key
            ' calculation, so a non-numeric series stops the build here.
            If Not IsNumeric(tblMovimento.Fields("Serie")) Then
                flag = "Série não numérica..."
                Call Imprime(flag, tblNFE.Fields("controle"))
                GoTo fim
            End If

            ' A Natureza of "0" or empty stops the build. The first character of Natureza also
            ' decides ExportacaoIndiretaNCMInternacional for every item.
            If tblMovimento.Fields("Natureza") = "0" Or tblMovimento.Fields("Natureza") = "" Then
                flag = "Natureza [" & tblMovimento.Fields("natureza") & "] não encontrada..."
                Call Imprime(flag, tblNFE.Fields("controle"))
                GoTo fim
            End If

            ' The payment document must exist before issuing only when
            ' fAguardarMovtoBancoParaGerarNFCom is 1, and only inside this block can NFComPrePaga
            ' become False. With any other value the note is always issued as pre-paid and without
            ' gFat.
            If fAguardarMovtoBancoParaGerarNFCom = 1 Then

                ' Lists the note's instalments that already have a bank movement with a stored
                ' PDF, one row per instalment. QtdBoletosTitulo counts the title's instalments
                ' whose account type prints a boleto, and Carne takes the flag of one bank
                ' movement of the same title. Both subqueries depend only on the title, so reading
                ' them from the current row is enough.
                SQL = "SELECT PDF.ControleOrigem,"
                SQL = SQL & " (SELECT COUNT(TitulosParc.Controle) FROM CRP0001..TituloParcelas AS TitulosParc INNER JOIN TipoContasGeral ON TipoContasGeral.Codigo = TitulosParc.Tipo WHERE ControleTitulo = Titulo.Controle AND TipoContasGeral.ImprimeBoleto = 1) AS QtdBoletosTitulo, "
                SQL = SQL & " (SELECT TOP 1 Carne FROM MovtoBanco WHERE Titulo = MovtoBancoTitulos.Titulo) AS Carne,"
                SQL = SQL & " MovtoBanco.Hibrido, MovtoBanco.QRCode, TituloParcelas.DataVcto, MovtoBanco.Barra"
                SQL = SQL & " FROM CRP0001..Titulo Titulo"
                SQL = SQL & " INNER JOIN CRP0001..TituloParcelas AS TituloParcelas ON TituloParcelas.ControleTitulo = Titulo.Controle"
                SQL = SQL & " INNER JOIN MovtoBancoTitulos ON MovtoBancoTitulos.ControleParcela = TituloParcelas.Controle"
                SQL = SQL & " INNER JOIN DOCE..PDF AS PDF ON PDF.ControleOrigem = MovtoBancoTitulos.Codigo"
                SQL = SQL & " LEFT JOIN MovtoBanco ON MovtoBancoTitulos.Codigo = MovtoBanco.Codigo"
                SQL = SQL & " WHERE Titulo.ControleNota = " & CLng(tblNFE.Fields("Controle"))
                tblDupli.Open(SQL, dbNFCom, True, , 10)

                ' Boleto case: every boleto instalment needs its PDF, so the row count must equal
                ' QtdBoletosTitulo. Alternatively, a single row may stand for the whole booklet
                ' when Carne is 1. With three boleto instalments and only two PDFs, 2 differs from
                ' 3 and the build stops with the message as result, without calling Imprime.
                If tblMovimento.Fields("ImprimeBoleto") = 1 Then
                    If Not tblDupli.EOF Then
                        If tblDupli.RecordCount = fCommander.ValNull(tblDupli.Fields("QtdBoletosTitulo"), "**") Or (tblDupli.RecordCount = 1 And fCommander.ValNull(tblDupli.Fields("Carne"), "**") = 1) Then
                            NFComPrePaga = False
                        Else
                            EtapaXML = "Não foi possível localizar boleto gerado para NFCom."
                            GoTo fim
                        End If
                    Else
                        EtapaXML = "Não foi possível localizar boleto gerado para NFCom."
                        GoTo fim
                    End If
                End If

                ' Direct-debit case: the instalment list is reopened without the PDF join, so
                ' instalments count even without a stored document. The customer must also have a
                ' BancoConta row flagged for direct debit.
                If tblMovimento.Fields("ImprimeBoleto") = 2 Then
                    SQL = "SELECT "
                    SQL = SQL & " (SELECT COUNT(TitulosParc.Controle) FROM CRP0001..TituloParcelas AS TitulosParc INNER JOIN TipoContasGeral ON TipoContasGeral.Codigo = TitulosParc.Tipo WHERE ControleTitulo = Titulo.Controle AND TipoContasGeral.ImprimeBoleto = 1) AS QtdBoletosTitulo, "
                    SQL = SQL & " (SELECT TOP 1 Carne FROM MovtoBanco WHERE Titulo = MovtoBancoTitulos.Titulo) AS Carne,"
                    SQL = SQL & " MovtoBanco.Hibrido, MovtoBanco.QRCode, TituloParcelas.DataVcto, MovtoBanco.Barra"
                    SQL = SQL & " FROM CRP0001..Titulo Titulo"
                    SQL = SQL & " INNER JOIN CRP0001..TituloParcelas AS TituloParcelas ON TituloParcelas.ControleTitulo = Titulo.Controle"
                    SQL = SQL & " INNER JOIN MovtoBancoTitulos ON MovtoBancoTitulos.ControleParcela = TituloParcelas.Controle"
                    SQL = SQL & " LEFT JOIN MovtoBanco ON MovtoBancoTitulos.Codigo = MovtoBanco.Codigo"
                    SQL = SQL & " WHERE Titulo.ControleNota = " & CLng(tblNFE.Fields("Controle"))
                    tblDupli.Open(SQL, dbNFCom, True, , 10)

                    ' The first BancoConta row later supplies the debit identifier, bank and
                    ' branch written into gFat. The key is the customer's Forcli code from the
                    ' Movimento query.
                    SQL = "SELECT CodigoDebitoEmConta, Banco, Agencia"
                    SQL = SQL & " FROM BancoConta"
                    SQL = SQL & " WHERE DebitoEmConta = 1 "
                    SQL = SQL & " AND Tabela = 'FORCLI'"
                    SQL = SQL & " AND Chave = " & CLng(tblMovimento.Fields("CodigoForcli"))
                    tblBanco.Open(SQL, dbNFCom, True, , 10)

                    ' Both lists must be non-empty; otherwise the message becomes the function
                    ' result.
                    If Not tblBanco.EOF And Not tblDupli.EOF Then
                        NFComPrePaga = False
                    Else
                        EtapaXML = "Não foi possível localizar dados para débito automático para NFCom."
                        GoTo fim
                    End If
                End If

                ' PIX case: uses the PDF-joined instalment list opened above and reads only the
                ' first row's QrCode, which later becomes urlQRCodePIX.
                If tblMovimento.Fields("ImprimeBoleto") = 3 Then
                    If Not tblDupli.EOF AndAlso fCommander.ValNull(tblDupli.Fields("QrCode"), "") <> "" Then
                        NFComPrePaga = False
                    Else
                        EtapaXML = "Não foi possível localizar QrCode do PIX para NFCom."
                        GoTo fim
                    End If
                End If

            End If

            ' The PIS and COFINS accumulators are zeroed here. The item loop then adds each item's
            ' value into either the retained total or the own total, depending on the item's
            ' Tributario flag.
            ValorTotalPIS = 0
            ValorTotalCOFINS = 0
            TotalRetidoPIS = 0
            TotalRetidoCofins = 0

            ' Enquadramento decides, per item, the ExportacaoIndiretaNCMInternacional flag (values
            ' 0 and 2). It also takes part in the DIFAL test (value 1).
            Enquadramento = byTblFilial.Fields("Enquadramento")

            ' FusoReferencia is the text suffix appended to dhEmi and dhCont. FusoHorario builds
            ' it from the branch's summer-time flag and offset text.
            FusoReferencia = FusoHorario(fCommander.ValNull(byTblFilial.Fields("HorarioVerao"), "**"), strFusoHorario)

            ' The branch document is stripped of everything except letters and digits. If the rest
            ' is numeric the ordinary key routine runs, otherwise the alphanumeric one; both get
            ' the note's date, number, series and emission type. This key only feeds the Id
            ' attribute, while the QR code, the CSRT hash and the signature use the stored
            ' MovimentoNFE.Chave.
            If IsNumeric(Regex.Replace(byTblFilial.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "")) Then
                chaveNFCom = CalcularChaveNFCom(tblNFE, byTblFilial, tblMovimento.Fields("Data"), tblMovimento.Fields("Nota"), tblMovimento.Fields("Serie"), CodTipoEmis)
            Else
                chaveNFCom = CalcularChaveNFComAlfaNumerica(tblNFE, byTblFilial, tblMovimento.Fields("Data"), tblMovimento.Fields("Nota"), tblMovimento.Fields("Serie"), CodTipoEmis)
            End If

            ' MovimentoNFE holds the random number and check digit that become cNF and cDV, plus
            ' the stored access key. A note without this row cannot be built.
            tblAux.Open("select numero,digito,chave,lote, finNFE, ChaveComplementar from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where controle = " & CLng(tblNFE.Fields("controle")), dbNFCom, True, , 10)
            If tblAux.EOF Then
                flag = "Número aleatório NFE não encontrado..."
                Call Imprime(flag, tblNFE.Fields("controle"))
                GoTo fim
            End If

            I1 = tblAux.Fields("Numero")
            I2 = tblAux.Fields("Digito")
            ChaveAcesso = tblAux.Fields("Chave")

            ' FinNFE is normalised: 0 becomes 1 and 9 becomes 3, and other values pass through
            ' unchanged.
            finNFe = fCommander.ValNull(tblAux.Fields("FinNFE"), "**")
            If finNFe = 0 Then
                finNFe = 1
            End If
            If finNFe = 9 Then
                finNFe = 3
            End If

            ' Translates the branch UF into its IBGE code for cUF, with any apostrophe in the UF
            ' doubled. An unknown UF stops the build.
            tblAux.Open("select * from ufregiao where estado = '" & Replace(CStr(byTblFilial.Fields("UF")), "'", "''") & "'", dbNFCom, True, , 10)
            If tblAux.EOF Then
                flag = "Codigo do IBGE para estado [" & byTblFilial.Fields("UF") & "] não encontrado!"
                Call Imprime(flag, tblNFE.Fields("Controle"))
                GoTo fim
            End If
            I3 = tblAux.Fields("CodigoIBGE") ' CUF

            ' The auxiliary row is optional. Without it TextoAdicional stays empty and both
            ' observation flags keep their default of 1.
            tblAux.Open("select TextoAdicional,IgnorarComplItemNaNota,IgnorarOBS1NaNota,IgnorarOBS2NaNota from " & fBaseCupom & ".movimentoaux AS movimentoaux where controle = " & CLng(tblMovimento.Fields("Controle")), dbNFCom, True, , 10)
            If tblAux.EOF = False Then
                TextoAdicional = tblAux.Fields("TextoAdicional")
                IgnorarComplItemNaNota = tblAux.Fields("IgnorarComplItemNaNota")
                IgnorarObservacao1NaNota = fCommander.ValNull(tblAux.Fields("IgnorarOBS1NaNota"), 1)
                IgnorarObservacao2NaNota = fCommander.ValNull(tblAux.Fields("IgnorarOBS2NaNota"), 1)
            End If

            Dim zona As TimeZoneInfo
            Dim HoraAjustada As DateTime

            ' A new timestamp is produced for normal emission and whenever no emission time was
            ' saved. Only a contingency note with a saved DataHoraEmissao reuses it, which keeps
            ' dhEmi stable when such a note is rebuilt.
            If IsDBNull(tblMovimento.Fields("DataHoraEmissao")) Or CodTipoEmis <> 2 Then
                If Len(strFusoHorario) = 6 Then
                    Dim hora As DateTime

                    hora = DateTime.UtcNow
                    ' The first three characters give a whole-hour offset, and minutes are
                    ' ignored. For "-03:00", Mid gives "-03", so a UTC time of 15:20 becomes
                    ' 12:20. That time of day is joined to Movimento.Data, so the date always
                    ' comes from the note rather than the clock.
                    zona = System.TimeZoneInfo.CreateCustomTimeZone(strFusoHorario, New TimeSpan(CInt(Mid(strFusoHorario, 1, 3)), 0, 0), strFusoHorario, strFusoHorario)
                    HoraAjustada = System.TimeZoneInfo.ConvertTimeFromUtc(hora, zona)
                    dataHoraEmissao = Format(CDate(tblMovimento.Fields("Data") & " " & HoraAjustada.TimeOfDay.ToString), "yyyy-MM-ddTHH:mm:ss")
                Else
                    ' Without a six-character offset, the server's local time of day is joined to
                    ' the note's date.
                    dataHoraEmissao = Format(CDate(tblMovimento.Fields("Data") & " " & TimeOfDay), "yyyy-MM-ddTHH:mm:ss")
                End If
            ElseIf CodTipoEmis = 2 Then
                dataHoraEmissao = tblMovimento.Fields("DataHoraEmissao")
            End If

            EtapaXML = "Montando cabeçalho"

            ' ds is shared by every call, so its rows are cleared before this note's rows are
            ' added.
            ds.Clear()
            ' The infNFCom row is the root of the DataSet tree. Its generated infNFCom_Id is
            ' copied into every table that hangs directly under it.
            rowXML = ds.Tables("infNFCom").Rows.Add()
            rowXML("versao") = tblNFE.Fields("Versao")
            rowXML("id") = "NFCom" & chaveNFCom

            EtapaXML = "Montnado identificação"

            ControleInfNFe = rowXML("infNFCom_Id")

            rowXML = ds.Tables("ide").Rows.Add()
            Dim ide_Id As Long = rowXML("ide_Id")
            rowXML("infNFCom_Id") = ControleInfNFe
            rowXML("cUF") = I3
            rowXML("tpAmb") = tblNFE.Fields("Ambiente")
            rowXML("mod") = tblNFE.Fields("ModeloNFe")
            rowXML("serie") = CDbl(tblMovimento.Fields("Serie"))
            rowXML("nNF") = tblMovimento.Fields("Nota")
            ' cNF is padded to seven digits, so a stored Numero of 4521 becomes "0004521".
            rowXML("cNF") = Format(I1, "0000000")
            rowXML("cDV") = I2

            ' dhEmi is written as date-time text followed by the branch offset suffix.
            rowXML("dhEmi") = Format(dataHoraEmissao, "yyyy-MM-ddTHH:mm:ss") & FusoReferencia
            rowXML("tpEmis") = CodTipoEmis '1 normal 2 contingencia
            rowXML("nSiteAutoriz") = "0"

            ' cMunFG is written only when the note names a service city, and it is taken from the
            ' row returned by that city lookup.
            If fCommander.ValNull(tblMovimento.Fields("CidadePrestacaoServico"), 0) > 0 Then

                tblAux2.Open("SELECT CodigoMunicipioFOL FROM Cidade WHERE Codigo = " & CLng(tblMovimento.Fields("CidadePrestacaoServico")), dbNFCom, True, , 10)
                rowXML("cMunFG") = tblAux2.Fields("CodigoMunicipioFOL")

            End If

            ' A note that replaces another (NFSeSubstituida not zero) is always finNFCom 3 and
            ' later gets a gSub group. Otherwise Finalidade 3 and 4 pass through, and 1 or any
            ' other value becomes 0.
            If tblMovimento.Fields("NFSeSubstituida") <> 0 Then
                rowXML("finNFCom") = 3
            Else
                Select Case tblMovimento.Fields("Finalidade")
                    Case 1
                        rowXML("finNFCom") = 0
                    Case 3
                        rowXML("finNFCom") = 3
                    Case 4
                        rowXML("finNFCom") = 4
                    Case Else
                        rowXML("finNFCom") = 0
                End Select
            End If

            ' tpFat comes from the branch and defaults to 0. Only tpFat 0 gets the subscriber's
            ' contract fields and the gFat group.
            rowXML("tpFat") = fCommander.ValNull(byTblFilial.Fields("TpFaturamentoNFCom"), 0)

            rowXML("verProc") = "1.0"

            ' Contingency notes carry the contingency start time, with the same offset suffix as
            ' dhEmi, and the justification from tblNFE.
            If CodTipoEmis = 2 Then

                rowXML("dhCont") = Format(tblNFE.Fields("dhcont"), "yyyy-MM-ddTHH:mm:ss") & FusoReferencia
                rowXML("xJust") = tblNFE.Fields("xjust")

            End If

            If NFComPrePaga Then
                rowXML("indPrePago") = 1
            End If

            ' The emission timestamp is written back to Movimento before the rest of the XML is
            ' built, so it is stored even if a later stage fails. A contingency rebuild reads this
            ' saved value back.
            Recor.Clear()
            Recor.Add("DataHoraEmissao", dataHoraEmissao, Recordset.TP.Data)

            fCommander.AtribuirDataOperador(Recor)

            dbNFCom.Execute("update " & fBaseCupom & ".movimento " & Recor.Update(False) & " where controle = " & CLng(tblNFE.Fields("Controle")))

            EtapaXML = "Montando emitente"

            rowXML = ds.Tables("emit").Rows.Add()
            rowXML("infNFCom_Id") = ControleInfNFe
            ' TipoDocumento 2 marks a CPF issuer, padded to 11 digits. Any other value is a CNPJ
            ' kept with its letters and digits and left-padded with zeros to 14 characters, so
            ' alphanumeric CNPJs are preserved.
            If byTblFilial.Fields("TipoDocumento") = 2 Then
                rowXML("CPF") = Format(CDbl(fCommander.ValNull(fCommander.SoNumeros(byTblFilial.Fields("documento"), ""), "**")), "00000000000")
            Else
                rowXML("CNPJ") = Regex.Replace(byTblFilial.Fields("documento").ToString(), "[^a-zA-Z0-9]", "").PadLeft(14, "0"c)
            End If

            IE = fCommander.SoNumeros(byTblFilial.Fields("IE"), "")

            If IsNumeric(IE) Or Trim(IE) <> "" Then
                IE = fCommander.SoNumeros(IE, "")
            End If

            rowXML("IE") = IE
            rowXML("CRT") = byTblFilial.Fields("CodigoRegimeTributario")

            ' Names are cut to 60 characters before trimming; the address fields below follow the
            ' same 60-character cut.
            rowXML("xNome") = Trim(Left(byTblFilial.Fields("razaosocial"), 60))
            rowXML("xFant") = Trim(Left(byTblFilial.Fields("nome"), 60))

            ControleEmit = rowXML("emit_Id")

            EtapaXML = "Montando endereço emitente"

            rowXML = ds.Tables("enderEmit").Rows.Add()
            rowXML("emit_Id") = ControleEmit

            rowXML("xLgr") = Trim(Left(byTblFilial.Fields("ENDERECO"), 60))
            ' An empty street number is replaced by "." so nro is never empty. The complement and
            ' district are written only when present.
            If Trim(Left(byTblFilial.Fields("NUMEROENDERECO"), 60)) <> "" Then
                rowXML("nro") = Trim(Left(byTblFilial.Fields("NUMEROENDERECO"), 60))
            Else
                rowXML("nro") = "."
            End If
            If fCommander.ValNull(byTblFilial.Fields("EnderecoComplemento"), "") <> "" Then
                rowXML("xCpl") = Left(byTblFilial.Fields("EnderecoComplemento"), 60)
            End If
            If Trim(Left(byTblFilial.Fields("BAIRRO"), 60)) <> "" Then
                rowXML("xBairro") = Trim(Left(byTblFilial.Fields("BAIRRO"), 60))
            End If
            rowXML("cMun") = byTblFilial.Fields("cidadeibge")
            rowXML("xMun") = Trim(Left(byTblFilial.Fields("nomecidade"), 60))
            ' The CEP goes through CDbl and is formatted to eight digits, which restores leading
            ' zeros lost in storage.
            rowXML("CEP") = Format(CDbl(fCommander.ValNull(fCommander.SoNumeros(byTblFilial.Fields("cep"), ""), "**")), "00000000")
            rowXML("UF") = Trim(Left(byTblFilial.Fields("UF"), 2))

            ' The IE variable is reused for the phone. A non-numeric or empty value becomes 0, and
            ' one leading zero is dropped, so "01234567890" becomes "1234567890" and takes the
            ' ten-digit mask. Any other length gets the eleven-digit mask, so 0 prints as
            ' "00000000000".
            IE = fCommander.SoNumeros(byTblFilial.Fields("fone"), "")
            If Not IsNumeric(IE) Or Trim(IE) = "" Then
                IE = 0
            ElseIf Left(IE, 1) = "0" Then
                IE = Right(IE, Len(IE) - 1)
            End If
            If Len(IE) = 10 Then
                rowXML("fone") = Format(CDbl(IE), "0000000000")
            Else
                rowXML("fone") = Format(CDbl(IE), "00000000000")
            End If

            EtapaXML = "Montando destinatário"

            rowXML = ds.Tables("dest").Rows.Add()
            rowXML("infNFCom_Id") = ControleInfNFe
            IE_SUBTRIB = ""
            ' RazaoSocial takes precedence over the customer's Nome whenever it is not blank.
            If Trim(tblMovimento.Fields("RazaoSocial")) <> "" Then
                rowXML("xNome") = Trim(Left(tblMovimento.Fields("RazaoSocial"), 60))
            Else
                rowXML("xNome") = Trim(Left(tblMovimento.Fields("NomeForcli"), 60))
            End If

            ' In homologation (Ambiente 2) the recipient name is replaced by the fixed test text,
            ' unless byEspelho is set.
            If tblNFE.Fields("Ambiente") = 2 And Not byEspelho Then
                rowXML("xNome") = "NF-E EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL"
            End If

            ' Legal entity (TipoDocumento 1): a document typed on the note (DocumentoECF) takes
            ' precedence over the registered one. After punctuation is removed, exactly 11
            ' characters means CPF and anything else is treated as a CNPJ.
            If tblMovimento.Fields("TipoDocumento") = 1 Then
                If Regex.Replace(tblMovimento.Fields("DocumentoECF").ToString(), "[^a-zA-Z0-9]", "") <> "" Then
                    If Len(Regex.Replace(tblMovimento.Fields("DocumentoECF").ToString(), "[^a-zA-Z0-9]", "")) = 11 Then
                        rowXML("CPF") = Format(CDbl(fCommander.ValNull(fCommander.SoNumeros(tblMovimento.Fields("DocumentoECF"), ""), "**")), "00000000000")
                    Else
                        rowXML("CNPJ") = Regex.Replace(tblMovimento.Fields("DocumentoECF").ToString(), "[^a-zA-Z0-9]", "").PadLeft(14, "0"c)
                    End If
                Else
                    Dim CNPJ_Numeros As String
                    ' PadLeft turns an empty document into fourteen zeros, so the all-zeros test
                    ' is what catches a missing CNPJ and writes it empty.
                    CNPJ_Numeros = Regex.Replace(tblMovimento.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "").PadLeft(14, "0"c)

                    If CNPJ_Numeros <> "" And CNPJ_Numeros <> "00000000000000" Then
                        rowXML("CNPJ") = CNPJ_Numeros
                    Else
                        rowXML("CNPJ") = ""
                    End If
                End If

                ' If the IE gives no digits, the raw trimmed text is kept. A word such as "Isento"
                ' therefore reaches both indIEDest and the IE element.
                IE = fCommander.SoNumeros(tblMovimento.Fields("IE"), "")

                If Not IsNumeric(IE) Or Trim(IE) = "" Then
                    IE = Trim(tblMovimento.Fields("IE"))
                End If

                IE_SUBTRIB = IE

            ElseIf tblMovimento.Fields("TipoDocumento") = 2 Then

                ' Individual (TipoDocumento 2): the same DocumentoECF rule applies. Otherwise the
                ' registered document is written as CPF only when its number is above zero.
                If Regex.Replace(tblMovimento.Fields("DocumentoECF").ToString(), "[^a-zA-Z0-9]", "") <> "" Then
                    If Len(Regex.Replace(tblMovimento.Fields("DocumentoECF").ToString(), "[^a-zA-Z0-9]", "")) = 11 Then
                        rowXML("CPF") = Format(CDbl(fCommander.ValNull(fCommander.SoNumeros(tblMovimento.Fields("DocumentoECF"), ""), "**")), "00000000000")
                    Else
                        rowXML("CNPJ") = Regex.Replace(tblMovimento.Fields("DocumentoECF").ToString(), "[^a-zA-Z0-9]", "").PadLeft(14, "0"c)
                    End If
                Else
                    If fCommander.ValNull(fCommander.SoNumeros(tblMovimento.Fields("documento"), ""), "**") > 0 Then
                        rowXML("CPF") = Format(CDbl(fCommander.ValNull(fCommander.SoNumeros(tblMovimento.Fields("Documento"), ""), "**")), "00000000000")
                    Else
                        rowXML("CPF") = ""
                    End If
                End If

                ' For individuals a non-numeric IE is dropped entirely, so "Isento" ends up as
                ' indIEDest 9 rather than 2.
                IE = fCommander.SoNumeros(tblMovimento.Fields("IE"), "")

                If Not IsNumeric(IE) Or Trim(IE) = "" Then
                    IE = ""
                End If

                IE_SUBTRIB = IE

            Else
                ' Any other document type becomes idOutros, left-padded to 11 characters; "0" and
                ' blank become empty, and no IE is reported.
                Dim idOutros As String = fCommander.ValNull(tblMovimento.Fields("Documento"), "**").ToString().Trim()
                If idOutros <> "" And idOutros <> "0" Then
                    rowXML("idOutros") = idOutros.PadLeft(11, "0"c)
                Else
                    rowXML("idOutros") = ""
                End If
                IE_SUBTRIB = ""

            End If

            ' No IE gives 9 and the word ISENTO gives 2, with UCase making "Isento" match.
            ' Anything else, digits included, gives 1.
            flag = UCase(IE_SUBTRIB)
            If flag = "" Then
                rowXML("indIEDest") = 9
            ElseIf flag = "ISENTO" Then
                rowXML("indIEDest") = 2
            Else
                rowXML("indIEDest") = 1
            End If

            If IE_SUBTRIB <> "" Then
                rowXML("IE") = IE_SUBTRIB
            End If

            EtapaXML = "Montando endereço destinatário"

            ' enderDest hangs under dest, so dest_Id must be read from the dest row before rowXML
            ' is replaced.
            ControleDest = rowXML("dest_Id")
            rowXML = ds.Tables("enderDest").Rows.Add()
            rowXML("dest_Id") = ControleDest

            ' And binds tighter than Or, so the test reads: (delivery address set, its UF filled
            ' and different from the customer's, and setting 1) Or (setting 2 and delivery address
            ' set). With setting 1, a delivery address in the customer's own state is ignored;
            ' with setting 2, any delivery address replaces the customer's. Or does not
            ' short-circuit, so the setting is read twice on every evaluation.
            If fCommander.ValNull(tblMovimento.Fields("EndEntrega"), "**") > 0 And fCommander.ValNull(tblMovimento.Fields("EnderecoEntregaUF"), "") <> "" And fCommander.ValNull(tblMovimento.Fields("EnderecoEntregaUF"), "") <> tblMovimento.Fields("UF") And
                fCommander.ValNull(fCommander.BuscaEntradaPadrao("NotaSaidaInformarEnderecoEntregaNFeUFDiferente", dbNFCom), "**") = 1 Or fCommander.ValNull(fCommander.BuscaEntradaPadrao("NotaSaidaInformarEnderecoEntregaNFeUFDiferente", dbNFCom), "**") = 2 And fCommander.ValNull(tblMovimento.Fields("EndEntrega"), "**") > 0 Then
                rowXML("xLgr") = Trim(Left(Trim(tblMovimento.Fields("EnderecoEntregaEndereco")), 60))
                If Trim(tblMovimento.Fields("EnderecoEntregaNumeroEndereco")) <> "" Then
                    rowXML("nro") = Trim(Left(Trim(tblMovimento.Fields("EnderecoEntregaNumeroEndereco")), 60))
                Else
                    rowXML("nro") = "."
                End If
                If Trim(tblMovimento.Fields("EnderecoEntregaEnderecoComplemento")) <> "" Then
                    rowXML("xCpl") = Trim(Left(Trim(tblMovimento.Fields("EnderecoEntregaEnderecoComplemento")), 60))
                End If
                rowXML("xBairro") = Trim(Left(Trim(tblMovimento.Fields("EnderecoEntregaBairro")), 60))

                rowXML("cMun") = Trim(tblMovimento.Fields("EnderecoEntregaCidadeCodigoIBGE"))
                rowXML("xMun") = Trim(Left(Trim(tblMovimento.Fields("EnderecoEntregaCidadeNome")), 60))
                rowXML("CEP") = Format(CDbl(fCommander.ValNull(fCommander.SoNumeros(tblMovimento.Fields("EnderecoEntregaCEP"), ""), "**")), "00000000")

                rowXML("UF") = Left(Trim(tblMovimento.Fields("EnderecoEntregaUF")), 2)

                ' estado keeps the UF of whichever address was written. It later fills cUFDest in
                ' ICMSUFDest and drives the assinante cUF lookup.
                estado = Left(Trim(tblMovimento.Fields("EnderecoEntregaUF")), 2)

            Else
                rowXML("xLgr") = Trim(Left(tblMovimento.Fields("ENDERECO"), 60))

                If Trim(Left(tblMovimento.Fields("NUMEROENDERECO"), 60)) <> "" Then
                    rowXML("nro") = Trim(Left(tblMovimento.Fields("NUMEROENDERECO"), 60))
                Else
                    rowXML("nro") = "."
                End If

                If Trim(tblMovimento.Fields("ENDERECOCOMPLEMENTO")) <> "" Then
                    rowXML("xCpl") = Trim(Left(Trim(tblMovimento.Fields("ENDERECOCOMPLEMENTO")), 60))
                End If

                rowXML("xBairro") = Trim(Left(tblMovimento.Fields("BAIRRO"), 60))

                ' Without a matching city the customer address cannot carry cMun, so the build
                ' stops and Imprime receives the customer code.
                tblAux.Open("SELECT CodigoMunicipioFOL, Nome FROM Cidade WHERE Codigo = " & CLng(tblMovimento.Fields("CODIGOCIDADE")), dbNFCom, True, , 10)
                If tblAux.EOF Then
                    flag = "Codigo da CIDADE não encontrado para cliente [" & tblMovimento.Fields("CodigoForcli") & "]!"
                    Call Imprime(flag, tblNFE.Fields("controle"))
                    GoTo fim
                End If

                rowXML("cMun") = tblAux.Fields("CodigoMunicipioFOL")
                rowXML("xMun") = Trim(Left(tblAux.Fields("Nome"), 60))

                rowXML("CEP") = Format(CDbl(fCommander.ValNull(fCommander.SoNumeros(tblMovimento.Fields("cep"), ""), "**")), "00000000")

                rowXML("UF") = Trim(Left(tblMovimento.Fields("UF"), 2))

                estado = rowXML("UF")

            End If

            tblTelefone = New Recordset
            ' Only the first Telefone row of the customer is used. The recordset stays open
            ' because the assinante block reads it again for NroTermPrinc.
            tblTelefone.Open("SELECT DDD, Fone FROM Telefone WHERE TabelaOrigem = 'Forcli' AND Codigo = " & CLng(tblMovimento.Fields("CODIGOFORCLI")), dbNFCom, True, , 10)
            If tblTelefone.EOF = False Then
                IE = fCommander.SoNumeros(tblTelefone.Fields("DDD") & tblTelefone.Fields("Fone"), "")
                ' DDD plus number longer than 11 characters, or empty, becomes 0. Exactly 11
                ' characters use the eleven-digit mask and anything else the ten-digit one, so 0
                ' prints as "0000000000".
                If Len(IE) > 11 Or Trim(IE) = "" Then
                    IE = 0
                End If
                If Len(IE) = 11 Then
                    rowXML("fone") = Format(CDbl(IE), "00000000000")
                Else
                    rowXML("fone") = Format(CDbl(IE), "0000000000")
                End If
            Else

                ' Fallback to the customer's Fone column. Values over 11 characters keep only
                ' their first 10, and non-numeric or empty values become 0.
                IE = fCommander.SoNumeros(tblMovimento.Fields("Fone"), "")
                If Len(IE) > 11 Then
                    IE = Left(IE, 10)
                End If
                If Not IsNumeric(IE) Or Trim(IE) = "" Then IE = 0
                If Len(IE) = 11 Then
                    rowXML("fone") = Format(CDbl(IE), "00000000000")
                Else
                    rowXML("fone") = Format(CDbl(IE), "0000000000")
                End If

            End If

            EtapaXML = "Montando dados assinante"

            ' assinante hangs directly under infNFCom, and iCodAssinante is the customer code.
            rowXML = ds.Tables("assinante").Rows.Add()
            rowXML("infNFCom_Id") = ControleInfNFe

            rowXML("iCodAssinante") = tblMovimento.Fields("CodigoForcli")

            ' The uppercased activity branch name is matched against fixed names, in accented and
            ' unaccented spellings; "Residencial" becomes "RESIDENCIAL" and gives 3. An unknown or
            ' empty name falls to 99.
            tpAssinante = tblMovimento.Fields("RamoAtividade").ToString().ToUpper()

            If tpAssinante = "COMERCIAL" OrElse tpAssinante = "COMERCIO" Then
                rowXML("tpAssinante") = "1"
            ElseIf tpAssinante = "INDUSTRIAL" OrElse tpAssinante = "INDUSTRIA" OrElse tpAssinante = "INDÚSTRIA" Then
                rowXML("tpAssinante") = "2"
            ElseIf tpAssinante = "RESIDENCIAL" OrElse tpAssinante = "PESSOA FISICA" OrElse tpAssinante = "PESSOA FÍSICA" Then
                rowXML("tpAssinante") = "3"
            ElseIf tpAssinante = "PRODUTOR RURAL" Then
                rowXML("tpAssinante") = "4"
            ElseIf tpAssinante = "ADMINISTRACAO" OrElse tpAssinante = "ADMINISTRAÇÃO" OrElse tpAssinante = "PUBLICA" OrElse tpAssinante = "PÚBLICA" Then
                rowXML("tpAssinante") = "5"
            ElseIf tpAssinante = "TELECOMUNICAÇÃO" OrElse tpAssinante = "TELECOMUNICACAO" OrElse tpAssinante = "COMUNICACAO" OrElse tpAssinante = "COMUNICAÇÃO" Then
                rowXML("tpAssinante") = "6"
            ElseIf tpAssinante = "MISSOES DIPLOMATICAS" OrElse tpAssinante = "MISSÕES DIPLOMÁTICAS" Then
                rowXML("tpAssinante") = "7"
            ElseIf tpAssinante = "IGREJA" OrElse tpAssinante = "TEMPLOS" Then
                rowXML("tpAssinante") = "8"
            ElseIf tpAssinante = "OUTROS" Then
                rowXML("tpAssinante") = "99"
            Else
                rowXML("tpAssinante") = "99"
            End If

            ' The customer's service type is used when non-zero; otherwise the branch default
            ' applies.
            If fCommander.ValNull(tblMovimento.Fields("TipoServicoNFCom"), 0) <> 0 Then
                rowXML("tpServUtil") = tblMovimento.Fields("TipoServicoNFCom")
            Else
                rowXML("tpServUtil") = byTblFilial.Fields("TpServicoNFCom")
            End If

            ' Contract number and period are sent only for tpFat 0. Each date is written only when
            ' its column holds a date.
            If fCommander.ValNull(byTblFilial.Fields("TpFaturamentoNFCom"), 0) = 0 Then
                rowXML("nContrato") = fCommander.ValNull(tblMovimento.Fields("NFComNumContrato"), "")

                If IsDate(tblMovimento.Fields("NFComDtInicioContrato")) Then
                    rowXML("dContratoIni") = Format(tblMovimento.Fields("NFComDtInicioContrato"), "yyyy-MM-dd")
                End If

                If IsDate(tblMovimento.Fields("NFComDtFimContrato")) Then
                    rowXML("dContratoFim") = Format(tblMovimento.Fields("NFComDtFimContrato"), "yyyy-MM-dd")
                End If
            End If

            ' Service type 1 adds the main terminal number from the first Telefone row and the
            ' IBGE code of the address state as cUF. Only the customer's own TipoServicoNFCom is
            ' tested here, not the branch default chosen above.
            If fCommander.ValNull(tblMovimento.Fields("TipoServicoNFCom"), 0) = 1 Then
                If Not tblTelefone.EOF Then
                    rowXML("NroTermPrinc") = fCommander.SoNumeros(tblTelefone.Fields("DDD") & tblTelefone.Fields("Fone"), "")
                End If

                tblAux.Open("SELECT CodigoIBGE FROM UFRegiao WHERE Estado = '" & Replace(Trim(estado), "'", "''") & "'", dbNFCom, True, , 10)

                If Not tblAux.EOF Then
                    rowXML("cUF") = tblAux.Fields("CodigoIBGE")
                End If
            End If

            EtapaXML = "Montando substituição"

            ' A replacing note gets gSub with the key of the original note, looked up by its
            ' Controle and branch, and the fixed motSub "02".
            If tblMovimento.Fields("NFSeSubstituida") <> 0 Then
                rowXML = ds.Tables("gSub").Rows.Add()

                rowXML("infNFCom_Id") = ControleInfNFe
                rowXML("chNFCom") = BuscaChaveSusbtituida(tblMovimento.Fields("NFSeSubstituida"), tblMovimento.Fields("Filial"))
                rowXML("motSub") = "02"
            End If

            EtapaXML = "Montando itens"

            TotalVDeson = 0
            TotalVDesonR = 0

            nItem = 0

            ' The item order comes from the branch entry as an SQL ORDER BY list, inserted
            ' verbatim into the query. A blank entry orders by item number.
            strOrdemImpressaoItensNFE = fCommander.BuscaEntradaPadrao("OrdemImpressaoItensNFE" & byTblFilial.Fields("Codigo"), dbNFCom)
            If Trim(strOrdemImpressaoItensNFE) = "" Then
                strOrdemImpressaoItensNFE = " order by item"
            Else
                strOrdemImpressaoItensNFE = " order by " & strOrdemImpressaoItensNFE
            End If

            ' Loads every item with its product, branch product data, item CFOP and auxiliary
            ' FUST/FUNTTEL row. The desoneration reason uses the CFOP's value and falls back to
            ' the product's when the CFOP's is null or empty. The ICMS origin likewise prefers the
            ' item's value over the product's.
            SQL = "select MovimentoItem.NaoSomaNF, produto.vPart, Produto.Unidade, produto.pGLP, produto.pGNn, produto.pGNi, MovimentoItem.PercICMSST, MovimentoItem.PercMVA, Produto.CodigoCest, "
            SQL = SQL & " CASE ISNULL(OperacoesFiscais.MotivoDesoneraICMSCFOP,'') WHEN '' THEN Produto.MotivoDesoneraICMS ELSE OperacoesFiscais.MotivoDesoneraICMSCFOP END AS MotivoDesoneraICMS,"
            SQL = SQL & " MovimentoItem.PercIcmDiferido, MovimentoItem.ValorIcmDiferido, MovimentoItem.CSTIPI, MovimentoItem.AjusteDeCalculo, "
            SQL = SQL & " MovimentoItem.CodigoIPIItem, Produto.Referencia, Produto.Genero, Produto.ControlarNumSerie, PRODUTOFILIAL.PISVALORUNIDADE,PRODUTOFILIAL.COFINSVALORUNIDADE,"
            SQL = SQL & " PRODUTO.QTDEPORUNIDADE, movimentoitem.ValorDiferencialAliqSTitem, movimentoitem.ValorOutrosItem,movimentoitem.BaseCofins, movimentoitem.basepis,MovimentoItem.barraitem,"
            SQL = SQL & " MovimentoItem.CSTpis,MovimentoItem.CSTCofins, movimentoitem.controle,  movimentoitem.ValorCreditoSimples,movimentoitem.PercCreditoSimples,"
            SQL = SQL & " movimentoItem.ValorAcrescimoRateio,movimentoItem.ValorSeguroItem,movimentoItem.ValorFreteItem, PRODUTO.CLASSIFICACAOPIS,PRODUTO.CLASSIFICACAOCOFINS,"
            SQL = SQL & " movimentoitem.ipiunidade, movimentoitem.item, produto.veiculo, movimentoitem.aliqipi, movimentoitem.BaseIpi,movimentoitem.ValorIpi, produto.enquadramentoipi,"
            SQL = SQL & " movimentoitem.ValorUnitarioAux, movimentoitem.QuantidadeCaixa, MovimentoItem.AliqISSQN, Movimentoitem.ValorISSQN, Movimentoitem.valordesconto,"
            SQL = SQL & " Movimentoitem.valordescontorateio, Movimentoitem.PercCOFINS,Movimentoitem.PercPIS,Movimentoitem.ValorCOFINS,Movimentoitem.ValorPIS,Movimentoitem.ValorPIS,"

            ' Tributario comes from the item's rate code within the branch state's region. ORDER
            ' BY FilialAliq DESC makes a rate bound to this branch win over the generic FilialAliq
            ' 0 row when both exist.
            SQL = SQL & " (SELECT TOP 1 Aliquota.tributario"
            SQL = SQL & "  FROM Aliquota"
            SQL = SQL & "  inner join ufregiao on aliquota.regiao = ufregiao.regiao And ufregiao.estado = '" & Replace(CStr(byTblFilial.Fields("uf")), "'", "''") & "' "
            SQL = SQL & "  WHERE Aliquota.codigo = MovimentoItem.CodAliq And Aliquota.CLASSIFICACAOALIQUOTA = 0 AND (Aliquota.FilialAliq = " & CLng(tblMovimento.Fields("Filial")) & " OR Aliquota.FilialAliq = 0) ORDER BY Aliquota.FilialAliq DESC"
            SQL = SQL & " ) AS Tributario,"
            SQL = SQL & " PRODUTO.SubstituicaoPIS,   Movimentoitem.AliqICMRED,Produto.PrecoPauta, movimentoitem.valoricmssubst,movimentoitem.baseicmssubst, ISNULL(MovimentoItem.OrigemICMSItem, Produto.OrigemICMS) AS OrigemICMS, "
            SQL = SQL & " MovimentoItem.ValorICM,MovimentoItem.aliqicm,MovimentoItem.baseICM, MovimentoItem.TributacaoICMS, movimentoitem.totalitem,movimentoitem.valorunitario,"
            SQL = SQL & " MOVIMENTOITEM.produto,movimentoitem.un, movimentoitem.quantidade, movimentoitem.ncm, NaturezaItem, movimentoitem.descricao, produto.NomeNota,"
            SQL = SQL & " produto.nome as NomeProduto, isnull(produto.codigocombustivelanp,0) as codigocombustivelanp, Produto.Utilidade, Produto.pBio, "
            SQL = SQL & " MovimentoItem.QtdTrib, ISNULL(Produto.UnidadeTrib,'') AS unTrib, Produto.Categoria,"
            SQL = SQL & " MovimentoItem.ModalidadeCalcST, OperacoesFiscais.TipoOperacao,"

            ' The fiscal benefit code must match the product, the branch UF and the item CST as
            ' two characters: CST 0 gives RIGHT('00'+'0',2) = "00", and 20 gives "20".
            SQL = SQL & " (SELECT TOP 1 CodigoBeneficioFiscal FROM ProdutoUF WHERE Produto.Codigo = ProdutoUF.Produto AND ProdutoUF.CSTBenef = RIGHT('00'+ CONVERT(VARCHAR,MovimentoItem.Tributacaoicms),2) AND ProdutoUF.UF = '" & Replace(Trim(byTblFilial.Fields("UF")), "'", "''") & "') AS CodigoBeneficioFiscal, "
            SQL = SQL & " Produto.ClassificacaoNFCom, MovimentoItemAux.vFUST, MovimentoItemAux.vFUNTTEL, Produto.PercentualFUST, Produto.PercentualFUNTTEL"
            SQL = SQL & " FROM " & fBaseCupom & ".MovimentoItem as MovimentoItem"

            SQL = SQL & " INNER JOIN Produto ON MovimentoItem.Produto = Produto.Codigo"
            SQL = SQL & " LEFT JOIN PRODUTOFILIAL ON PRODUTO.CODIGO = PRODUTOFILIAL.PRODUTO And PRODUTOFILIAL.FILIAL = " & CLng(tblMovimento.Fields("FILIAL"))

            SQL = SQL & " LEFT JOIN OperacoesFiscais ON MovimentoItem.NaturezaItem = OperacoesFiscais.Codigo"

            SQL = SQL & " LEFT JOIN MovimentoItemAux ON MovimentoItemAux.ControleDoItem = MovimentoItem.Controle"

            SQL = SQL & " where itemcontrole = " & CLng(tblMovimento.Fields("Controle"))
            ' Items flagged NaoSomaNF 2 are left out of the XML entirely. Items with other
            ' non-zero flags are written but are not summed into ValorTotalServicos in net-value
            ' mode.
            SQL = SQL & " and isnull(MovimentoItem.NaoSomaNF,0) <> 2 "
            SQL = SQL & strOrdemImpressaoItensNFE
            tblItens.Open(SQL, dbNFCom, True, , 10)

            ' A note with no remaining items stops the build.
            If tblItens.EOF Then
                flag = "Nota fiscal sem itens."
                Call Imprime(flag, tblNFE.Fields("controle"))
                GoTo fim
            End If
            ' Each pass adds det, prod and imposto rows linked by det_Id and imposto_Id, and
            ' accumulates the note-level totals used after the loop.
            Do While Not tblItens.EOF
                nItem += 1
                ' The item's FCP, desonerated ICMS and DIFAL amounts, read by the ICMS groups below.
                tblImpostoItem.Open("SELECT * FROM MovimentoItemAux WHERE ControleDoItem = " & CLng(tblItens.Fields("Controle")), dbNFCom, True, , 10)

                ' The stage label names the item number, product and description, so an exception
                ' message identifies the failing item.
                EtapaXML = "Montando item: " & nItem & " | " & tblItens.Fields("Produto") & " - " & tblItens.Fields("Descricao")

                rowXML = ds.Tables("det").Rows.Add()
                rowXML("infNFCom_Id") = ControleInfNFe
                Dim det_Id As Long = rowXML("det_Id")
                ' nItem numbers the written items from 1, in the order chosen above.
                rowXML("nItem") = nItem
                NomeProduto1 = ""

                CodigoProduto = Trim(fCommander.CFixo(tblMovimento.Fields("PedidoCliente"), 15, "T"))

                rowXML = ds.Tables("prod").Rows.Add()
                rowXML("det_Id") = det_Id
                Dim prod_Id As Long = rowXML("prod_Id")
                ' cProd is the Referencia when that branch option is on and the product has one.
                ' Otherwise it is the raw code when no width is set, or the code padded to the
                ' width; width 6 turns 123 into "000123".
                If imprimirReferencia And Trim(fCommander.ValNull(tblItens.Fields("Referencia"), "")) <> "" Then
                    rowXML("cProd") = tblItens.Fields("Referencia")
                ElseIf FormatacaoCodigoProduto = 0 Then
                    rowXML("cProd") = tblItens.Fields("PRODUTO")
                Else
                    rowXML("cProd") = Format(tblItens.Fields("PRODUTO"), StrDup(FormatacaoCodigoProduto, "0"))
                End If

                ' NomeProduto1 is emptied at the top of each item. With NotaSaidaUsarCampoNomeNota
                ' "1" and a NomeNota, every case-insensitive occurrence of the product name in the
                ' description is replaced by NomeNota, and that text is not cut to 120. Otherwise
                ' the description is cut to 120 characters.
                If NomeProduto1 <> "" Then
                    rowXML("xProd") = Trim(Left(NomeProduto1, 120))

                ElseIf fCommander.BuscaEntradaPadrao("NotaSaidaUsarCampoNomeNota", dbNFCom) = "1" And Trim(Left(tblItens.Fields("NomeNota"), 120)) <> "" Then

                    DescricaoProdTbl = Replace(tblItens.Fields("DESCRICAO"), tblItens.Fields("NomeProduto"), tblItens.Fields("NomeNota"), 1, , vbTextCompare)

                    rowXML("xProd") = Trim(DescricaoProdTbl)
                Else
                    rowXML("xProd") = Trim(Left(tblItens.Fields("Descricao"), 120))

                End If
                ' cClass is copied straight from the product's ClassificacaoNFCom.
                rowXML("cClass") = tblItens.Fields("ClassificacaoNFCom")

                ' The flag depends only on note-level values. With Enquadramento 0 or 2 it is True
                ' unless Natureza starts with "3"; with any other Enquadramento it is False. It
                ' zeroes CST 00 and 20 values for CRT 1 and routes CST 90 and above to ICMSSN. The
                ' ICMSTot block reads the value left by the last item.
                If Enquadramento = 0 Or Enquadramento = 2 Then
                    If Left(tblMovimento.Fields("Natureza"), 1) = 3 Then
                        ExportacaoIndiretaNCMInternacional = False
                    Else
                        ExportacaoIndiretaNCMInternacional = True
                    End If
                Else
                    ExportacaoIndiretaNCMInternacional = False
                End If

                ' A CST of -1, or a null CST, means the item carries no CST. It then gets no
                ' CFOP, and its imposto only holds indSemCST = 1.
                If Not IsDBNull(tblItens.Fields("TributacaoICMS")) AndAlso tblItens.Fields("TributacaoICMS") <> -1 Then
                    ComCST = True
                    rowXML("CFOP") = tblItens.Fields("NaturezaItem")
                Else
                    ComCST = False
                End If

                ' Units map as Minuto 1, MB 2, GB 3, and any other unit 4. Option Compare Text
                ' makes "mb" match as well.
                Select Case tblItens.Fields("UN")
                    Case "Minuto"
                        rowXML("uMed") = 1
                    Case "MB"
                        rowXML("uMed") = 2
                    Case "GB"
                        rowXML("uMed") = 3
                    Case Else
                        rowXML("uMed") = 4
                End Select

                QuantidadeProdutos = 0
                VDeson = 0
                ' A positive QuantidadeCaixa replaces the quantity, both for qFaturada and for the
                ' unit-price division below.
                QuantidadeProdutos = tblItens.Fields("Quantidade")
                If tblItens.Fields("QuantidadeCaixa") > 0 Then QuantidadeProdutos = tblItens.Fields("QuantidadeCaixa")

                rowXML("qFaturada") = CPonto(Format(QuantidadeProdutos, "0.0000"))
                DescontoRateio = tblItens.Fields("ValorDescontoRateio")

                ' Net-value mode is chosen by the global entry or by the customer's
                ' NFeNFCeValorUnitarioLiquido flag. vProd starts from TotalItem and vDesc shows
                ' only the apportioned discount. If DESCONTOTOTAL is also "1", that discount is
                ' subtracted from the value and vDesc becomes zero. Net values of items with
                ' NaoSomaNF 0 are summed into ValorTotalServicos.
                If fCommander.ValNull(fCommander.BuscaEntradaPadrao("NOTASAIDAImprimirValorLiquidoItem", dbNFCom), "**") = "1" Or fCommander.ValNull(tblMovimento.Fields("NFeNFCeValorUnitarioLiquido"), "**") = 1 Then
                    ValorProdLiq = tblItens.Fields("TotalItem")
                    ValUnitDesc = DescontoRateio

                    If fCommander.ValNull(fCommander.BuscaEntradaPadrao("NOTASAIDAImprimirValorLiquidoItemDESCONTOTOTAL", dbNFCom), "**") = "1" Then

                        ValorProdLiq = tblItens.Fields("TotalItem") - DescontoRateio
                        ValUnitDesc = 0

                    End If

                    If fCommander.ValNull(tblItens.Fields("NaoSomaNF"), 0) = 0 Then
                        ValorTotalServicos = ValorTotalServicos + ValorProdLiq
                    End If

                Else
                    ' Gross mode: vDesc carries the item's own discount plus its apportioned
                    ' share. The item discount alone is summed into TotalDescontado for the total
                    ' vDesc.
                    ValorProdLiq = tblItens.Fields("TotalItem")

                    ValUnitDesc = tblItens.Fields("valordesconto") + DescontoRateio
                    TotalDescontado = TotalDescontado + tblItens.Fields("valordesconto")

                End If

                ' In gross mode the item discount is added back to TotalItem to get the
                ' pre-discount value used for the unit price.
                If fCommander.ValNull(fCommander.BuscaEntradaPadrao("NOTASAIDAImprimirValorLiquidoItem", dbNFCom), "**") = "1" Or fCommander.ValNull(tblMovimento.Fields("NFeNFCeValorUnitarioLiquido"), "**") = 1 Then
                    TotalItem = ValorProdLiq
                Else
                    TotalItem = ValorProdLiq + tblItens.Fields("valordesconto")
                End If

                ' The stored unit price (ValorUnitarioAux when positive, else valorunitario) is
                ' kept when unit times quantity, rounded to cents, equals the item total.
                ' Otherwise the total is divided by the quantity. With total 100.00 and quantity
                ' 3, a unit of 33.3333 gives 99.9999, which rounds to "100.00", so it is kept. A
                ' unit of 33.33 gives 99.99, so vItem becomes 100 / 3 = 33.3333.
                If tblItens.Fields("ValorUnitarioAux") > 0 Then
                    ValorProdAux1 = Format(tblItens.Fields("valorunitarioaux") * QuantidadeProdutos, "0.00")

                    If TotalItem = ValorProdAux1 Then
                        ValorUnitarioItem = tblItens.Fields("valorunitarioaux")
                    Else
                        If QuantidadeProdutos > 0 Then
                            ValorUnitarioItem = TotalItem / QuantidadeProdutos
                        End If
                    End If
                Else
                    ValorProdAux1 = Format(tblItens.Fields("valorunitario") * QuantidadeProdutos, "0.00")

                    If TotalItem = ValorProdAux1 Then
                        ValorUnitarioItem = tblItens.Fields("valorunitario")
                    Else
                        ValorUnitarioItem = TotalItem / QuantidadeProdutos
                    End If
                End If

                rowXML("vItem") = CPonto(Format(ValorUnitarioItem, "0.0000"))

                ' vDesc is written only when the item discount is positive.
                If ValUnitDesc > 0 Then
                    rowXML("vDesc") = CPonto(Format(ValUnitDesc, "0.00"))
                End If

                ' vOutro sums the apportioned surcharge, the other expenses and the ST rate
                ' difference, and appears only when that sum is positive.
                If fCommander.ValNull(tblItens.Fields("ValorAcrescimoRateio") + tblItens.Fields("ValorOutrosItem") + tblItens.Fields("ValorDiferencialAliqSTitem"), "**") > 0 Then
                    rowXML("vOutro") = CPonto(Format(tblItens.Fields("ValorAcrescimoRateio") + tblItens.Fields("ValorOutrosItem") + tblItens.Fields("ValorDiferencialAliqSTitem"), "0.00"))
                End If

                ' The discount is subtracted for vProd only when the entry is exactly "0" and the
                ' customer flag is 0. Gross example: TotalItem 90, item discount 10 and
                ' apportioned 5 give TotalItem 100, vDesc 15 and vProd 85. An entry that is
                ' neither "1" nor "0", with the flag at 0, takes the gross branch but leaves vProd
                ' at 100.
                If fCommander.ValNull(fCommander.BuscaEntradaPadrao("NOTASAIDAImprimirValorLiquidoItem", dbNFCom), "**") = "0" And fCommander.ValNull(tblMovimento.Fields("NFeNFCeValorUnitarioLiquido"), "**") = 0 Then
                    TotalItem = TotalItem - ValUnitDesc
                End If

                rowXML("vProd") = CPonto(Format(TotalItem, "0.00"))

                ' Every item gets an imposto row. Its imposto_Id links the ICMS, ICMSUFDest, PIS,
                ' COFINS, FUST, FUNTTEL and retTrib rows below.
                rowXML = ds.Tables("imposto").Rows.Add()
                rowXML("det_Id") = det_Id
                Dim imposto_Id As Long = rowXML("imposto_Id")
                Dim PIS_Id As Long, COFINS_Id As Long

                If Not ComCST Then
                    rowXML("indSemCST") = "1"
                Else
                    ' The CST tests below are independent Ifs. A CST they do not list, such as 10
                    ' or 60, gives an imposto with no ICMS group.
                    If tblItens.Fields("TributacaoICMS") = 0 Then
                        rowXML = ds.Tables("ICMS00").Rows.Add()
                        rowXML("imposto_Id") = imposto_Id
                        rowXML("CST") = Format(tblItens.Fields("TributacaoICMS"), "00")
                        ' For CRT 1 with the flag set, CST 00 reports zero base, rate and value.
                        ' Otherwise it reports the stored item base, rate and ICMS.
                        If ExportacaoIndiretaNCMInternacional And byTblFilial.Fields("CodigoRegimeTributario") = 1 Then
                            rowXML("vBC") = "0.00"
                            rowXML("pICMS") = "0.00"
                            rowXML("vICMS") = "0.00"
                        Else
                            rowXML("vBC") = CPonto(Format(fCommander.ValNull(tblItens.Fields("BaseICM"), 0), "0.00"))
                            rowXML("pICMS") = CPonto(Format(tblItens.Fields("aliqicm"), "0.00"))
                            rowXML("vICMS") = CPonto(Format(fCommander.ValNull(tblItens.Fields("ValorICM"), 0), "0.00"))
                        End If
                        ' FCP is reported per item only when there is no DIFAL partition
                        ' (DIFALpercPartilha 0); partitioned items report their poverty-fund
                        ' amount through ICMSUFDest. Each reported vFCP is summed into TotalvFCP
                        ' for ICMSTot.
                        If Not tblImpostoItem.EOF AndAlso (fCommander.ValNull(tblImpostoItem.Fields("vFCP"), "**") > 0 And fCommander.ValNull(tblImpostoItem.Fields("DIFALpercPartilha"), "**") = 0) Then
                            TotalvFCP = TotalvFCP + tblImpostoItem.Fields("vFCP")
                            rowXML("pFCP") = CPonto(Format(tblImpostoItem.Fields("pFCP"), "0.00"))
                            rowXML("vFCP") = CPonto(Format(tblImpostoItem.Fields("vFCP"), "0.00"))
                        End If
                    End If

                    If tblItens.Fields("TributacaoICMS") = 20 Then
                        rowXML = ds.Tables("ICMS20").Rows.Add()
                        rowXML("imposto_Id") = imposto_Id
                        rowXML("CST") = Format(tblItens.Fields("TributacaoICMS"), "00")
                        If ExportacaoIndiretaNCMInternacional And byTblFilial.Fields("CodigoRegimeTributario") = 1 Then
                            rowXML("pRedBC") = "0.00"
                            rowXML("vBC") = "0.00"
                            rowXML("pICMS") = "0.00"
                            rowXML("vICMS") = "0.00"
                        Else
                            PercReducao = 0
                            ' pRedBC is derived from the full and reduced rates: full 18 and
                            ' reduced 12 give 100 - 12 / 18 * 100 = 33.3333. If either rate is
                            ' zero, the value stays 0.
                            If tblItens.Fields("aliqicm") > 0 And tblItens.Fields("AliqICMRED") > 0 Then
                                PercReducao = 100 - tblItens.Fields("AliqICMRED") / tblItens.Fields("aliqicm") * 100
                            End If
                            rowXML("pRedBC") = CPonto(Format(PercReducao, "0.0000"))
                            rowXML("vBC") = CPonto(Format(tblItens.Fields("BaseICM"), "0.00"))
                            rowXML("pICMS") = CPonto(Format(tblItens.Fields("aliqicm"), "0.00"))
                            rowXML("vICMS") = CPonto(Format(tblItens.Fields("ValorICM"), "0.00"))
                        End If
                        ' A positive desonerated ICMS from MovimentoItemAux is reported and summed
                        ' into TotalVDeson. cBenef is always written for CST 20.
                        If Not tblImpostoItem.EOF AndAlso fCommander.ValNull(tblImpostoItem.Fields("ValorICMSDesonerado"), "**") > 0 Then
                            rowXML("vICMSDeson") = CPonto(Format(tblImpostoItem.Fields("ValorICMSDesonerado"), "0.00"))
                            TotalVDeson = TotalVDeson + tblImpostoItem.Fields("ValorICMSDesonerado")
                        End If
                        rowXML("cBenef") = Trim(tblItens.Fields("CodigoBeneficioFiscal"))
                        If Not tblImpostoItem.EOF AndAlso (fCommander.ValNull(tblImpostoItem.Fields("vFCP"), "**") > 0 And fCommander.ValNull(tblImpostoItem.Fields("DIFALpercPartilha"), "**") = 0) Then
                            TotalvFCP = TotalvFCP + tblImpostoItem.Fields("vFCP")
                            rowXML("pFCP") = CPonto(Format(tblImpostoItem.Fields("pFCP"), "0.00"))
                            rowXML("vFCP") = CPonto(Format(tblImpostoItem.Fields("vFCP"), "0.00"))
                        End If
                    End If

                    ' CSTs 40, 41 and 50 share the ICMS40 group. The desonerated value comes from
                    ' MovimentoItemAux when positive; the alternative uses the local VDeson, which
                    ' the loop sets to zero for each item.
                    If tblItens.Fields("TributacaoICMS") = 40 Or tblItens.Fields("TributacaoICMS") = 41 Or tblItens.Fields("TributacaoICMS") = 50 Then
                        rowXML = ds.Tables("ICMS40").Rows.Add()
                        rowXML("imposto_Id") = imposto_Id
                        rowXML("CST") = Format(tblItens.Fields("TributacaoICMS"), "00")
                        If Not tblImpostoItem.EOF Then
                            If fCommander.ValNull(tblImpostoItem.Fields("ValorICMSDesonerado"), "**") > 0 Then
                                rowXML("vICMSDeson") = CPonto(Format(tblImpostoItem.Fields("ValorICMSDesonerado"), "0.00"))
                                TotalVDeson = TotalVDeson + tblImpostoItem.Fields("ValorICMSDesonerado")
                            ElseIf VDeson > 0 Then
                                rowXML("vICMSDeson") = CPonto(Format(VDeson, "0.00"))
                                TotalVDesonR = TotalVDesonR + VDeson
                            End If
                            rowXML("cBenef") = Trim(tblItens.Fields("CodigoBeneficioFiscal"))
                        ElseIf VDeson > 0 Then
                            rowXML("vICMSDeson") = CPonto(Format(VDeson, "0.00"))
                            TotalVDesonR = TotalVDesonR + VDeson
                            rowXML("cBenef") = Trim(tblItens.Fields("CodigoBeneficioFiscal"))
                        End If
                    End If

                    ' ICMS51 always carries vICMSDeson taken from VDeson, the per-item local reset
                    ' to zero at the start of the item.
                    If tblItens.Fields("TributacaoICMS") = 51 Then
                        rowXML = ds.Tables("ICMS51").Rows.Add()
                        rowXML("imposto_Id") = imposto_Id
                        rowXML("CST") = Format(tblItens.Fields("TributacaoICMS"), "00")
                        rowXML("vICMSDeson") = CPonto(Format(VDeson, "0.00"))
                    End If

                    ' CST 90 uses ICMS90 only when the flag is False, with the item's base, rate
                    ' and value.
                    If tblItens.Fields("TributacaoICMS") = 90 And Not ExportacaoIndiretaNCMInternacional Then
                        rowXML = ds.Tables("ICMS90").Rows.Add()
                        rowXML("imposto_Id") = imposto_Id
                        rowXML("CST") = Format(tblItens.Fields("TributacaoICMS"), "00")
                        If ExportacaoIndiretaNCMInternacional And byTblFilial.Fields("CodigoRegimeTributario") = 1 Then
                            rowXML("vBC") = "0.00"
                            rowXML("pICMS") = "0.00"
                            rowXML("vICMS") = "0.00"
                        Else
                            rowXML("vBC") = CPonto(Format(tblItens.Fields("BaseICM"), "0.00"))
                            rowXML("pICMS") = CPonto(Format(tblItens.Fields("aliqicm"), "0.00"))
                            rowXML("vICMS") = CPonto(Format(tblItens.Fields("ValorICM"), "0.00"))
                        End If
                    End If

                    ' When the flag is True, any CST of 90 or more is sent as ICMSSN, with CST
                    ' forced to 90 and indSN 1.
                    If tblItens.Fields("TributacaoICMS") >= 90 And ExportacaoIndiretaNCMInternacional Then
                        rowXML = ds.Tables("ICMSSN").Rows.Add()
                        rowXML("imposto_Id") = imposto_Id
                        rowXML("CST") = Format(90, "00")
                        rowXML("indSN") = "1"
                    End If
                End If

                ' With a positive partition percentage, the full ICMSUFDest group is filled from
                ' MovimentoItemAux, with cUFDest taken from estado.
                If Not tblImpostoItem.EOF Then
                    If fCommander.ValNull(tblImpostoItem.Fields("DIFALpercPartilha"), "**") > 0 Then
                        rowXML = ds.Tables("ICMSUFDest").Rows.Add()
                        rowXML("imposto_Id") = imposto_Id
                        rowXML("cUFDest") = estado
                        rowXML("vBCUFDest") = CPonto(Format(fCommander.ValNull(tblImpostoItem.Fields("DIFALbaseCalcUFdestino"), 0), "0.00"))
                        rowXML("pFCPUFDest") = CPonto(Format(fCommander.ValNull(tblImpostoItem.Fields("DIFALpercPobreza"), 0), "0.00"))
                        rowXML("pICMSUFDest") = CPonto(Format(fCommander.ValNull(tblImpostoItem.Fields("DIFALaliqIcmsUFdestino"), 0), "0.00"))
                        rowXML("vFCPUFDest") = CPonto(Format(fCommander.ValNull(tblImpostoItem.Fields("DIFALvalorPobreza"), 0), "0.00"))
                        rowXML("vICMSUFDest") = CPonto(Format(fCommander.ValNull(tblImpostoItem.Fields("DIFALvalorIcmsUFdestino"), 0), "0.00"))
                        rowXML("vICMSUFEmi") = CPonto(Format(fCommander.ValNull(tblImpostoItem.Fields("DIFALvalorIcmsUFOrigem"), 0), "0.00"))
                        rowXML("cBenefUFDest") = Trim(tblItens.Fields("CodigoBeneficioFiscal"))
                        ' Each DIFAL total adds the amount already rounded to two places, so the
                        ' totals equal the sum of the printed item values.
                        TotalvFCPUFDest += CDbl(Format(fCommander.ValNull(tblImpostoItem.Fields("DIFALvalorPobreza"), 0), "0.00"))
                        TotalvICMSUFDest += CDbl(Format(fCommander.ValNull(tblImpostoItem.Fields("DIFALvalorIcmsUFdestino"), 0), "0.00"))
                        TotalvICMSUFEmi += CDbl(Format(fCommander.ValNull(tblImpostoItem.Fields("DIFALvalorIcmsUFOrigem"), 0), "0.00"))
                    Else
                        ' Without a partition, a zero-valued ICMSUFDest may still be added.
                        ' NotaSaidaNaoCalcularDIFAL 0 allows it only for a recipient with no IE, 2
                        ' allows it regardless of IE, and other values never do. Both cases also
                        ' need ClassificacaoICMS 1.
                        Dim CalcularDIFAL As Integer = 0
                        Dim NaoCalcularDIFAL As Integer = fCommander.ValNull(fCommander.BuscaEntradaPadrao("NotaSaidaNaoCalcularDIFAL", dbNFCom), "**")
                        If NaoCalcularDIFAL = 0 And fCommander.ValNull(tblMovimento.Fields("ClassificacaoICMS"), "**") = 1 And IE_SUBTRIB = "" Then
                            CalcularDIFAL = 1
                        End If
                        If NaoCalcularDIFAL = 2 And fCommander.ValNull(tblMovimento.Fields("ClassificacaoICMS"), "**") = 1 Then
                            CalcularDIFAL = 1
                        End If
                        ' The zero group also needs operation type 0, an interstate CFOP (starting
                        ' with "6"), Enquadramento 1, a CST other than 40 and 60, and an
                        ' interstate rate row for the branch and customer states.
                        If CalcularDIFAL = 1 AndAlso (fCommander.ValNull(tblMovimento.Fields("ClassificacaoICMS"), "**") = 1 And fCommander.ValNull(tblItens.Fields("TipoOperacao"), "**") = 0 And Mid(tblItens.Fields("NaturezaItem"), 1, 1) = "6" And Enquadramento = 1 And tblItens.Fields("TributacaoICMS") <> 40 And tblItens.Fields("TributacaoICMS") <> 60) Then
                            tblAux.Open("SELECT Aliquota FROM UFICMSInterestadual WHERE UFOrigem = '" & Replace(CStr(byTblFilial.Fields("UF")), "'", "''") & "' and UFDestino = '" & Replace(CStr(tblMovimento.Fields("UF")), "'", "''") & "'", dbNFCom, True, , 10)
                            If Not tblAux.EOF Then
                                rowXML = ds.Tables("ICMSUFDest").Rows.Add()
                                rowXML("imposto_Id") = imposto_Id
                                rowXML("cUFDest") = estado
                                rowXML("vBCUFDest") = CPonto(Format(0, "0.00"))
                                rowXML("pFCPUFDest") = CPonto(Format(0, "0.00"))
                                rowXML("pICMSUFDest") = CPonto(Format(0, "0.00"))
                                rowXML("vFCPUFDest") = CPonto(Format(0, "0.00"))
                                rowXML("vICMSUFDest") = CPonto(Format(0, "0.00"))
                                rowXML("vICMSUFEmi") = CPonto(Format(0, "0.00"))
                                rowXML("cBenefUFDest") = Trim(tblItens.Fields("CodigoBeneficioFiscal"))
                            End If
                        End If
                    End If
                Else
                    ' Items without a MovimentoItemAux row get a zero ICMSUFDest only when the
                    ' branch and customer states differ (trimmed and uppercased), the recipient
                    ' has no IE, and NFeImpressaoCriarTAGICMSQuandoSemIE is 1.
                    If Trim(UCase(byTblFilial.Fields("UF"))) <> Trim(UCase(tblMovimento.Fields("UF"))) And IE_SUBTRIB = "" And fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFeImpressaoCriarTAGICMSQuandoSemIE", dbNFCom), 0) = 1 Then
                        rowXML = ds.Tables("ICMSUFDest").Rows.Add()
                        rowXML("imposto_Id") = imposto_Id
                        rowXML("cUFDest") = estado
                        rowXML("vBCUFDest") = CPonto(Format(0, "0.00"))
                        rowXML("pFCPUFDest") = CPonto(Format(0, "0.00"))
                        rowXML("pICMSUFDest") = CPonto(Format(0, "0.00"))
                        rowXML("vFCPUFDest") = CPonto(Format(0, "0.00"))
                        rowXML("vICMSUFDest") = CPonto(Format(0, "0.00"))
                        rowXML("vICMSUFEmi") = CPonto(Format(0, "0.00"))
                        rowXML("cBenefUFDest") = Trim(tblItens.Fields("CodigoBeneficioFiscal"))
                    End If
                End If

                ' PIS and COFINS are written only when both CSTs are positive. For CSTs 1, 2, 6,
                ' 7, 8, 9 and 49, the amounts go to the retained totals when Tributario is "S" and
                ' to the own totals otherwise.
                If fCommander.ValNull(tblItens.Fields("CSTPis"), "**") > 0 And fCommander.ValNull(tblItens.Fields("CSTCofins"), "**") > 0 Then
                    ' For a customer with UF "EX", the PIS and COFINS rows are created only for
                    ' the listed CSTs; any other CST writes neither.
                    If fCommander.ValNull(tblMovimento.Fields("UF"), "") = "EX" Then
                        Select Case tblItens.Fields("CSTPis")
                            Case 1, 2, 6, 7, 8, 9
                                rowXML = ds.Tables("PIS").Rows.Add()
                                rowXML("imposto_Id") = imposto_Id
                                PIS_Id = rowXML("PIS_Id")
                                rowXML("PIS_Id") = PIS_Id
                                rowXML("CST") = Format(tblItens.Fields("cstpis"), "00")
                                rowXML("vBC") = CPonto(Format(tblItens.Fields("basepis"), "0.00"))
                                rowXML("pPIS") = CPonto(Format(tblItens.Fields("PercPIS"), "0.00"))
                                rowXML("vPIS") = CPonto(Format(tblItens.Fields("valorpis"), "0.00"))
                                If tblItens.Fields("tributario") = "S" Then
                                    TotalRetidoPIS = TotalRetidoPIS + tblItens.Fields("valorpis")
                                Else
                                    ValorTotalPIS = ValorTotalPIS + tblItens.Fields("valorpis")
                                End If
                                rowXML = ds.Tables("COFINS").Rows.Add()
                                rowXML("imposto_Id") = imposto_Id
                                COFINS_Id = rowXML("COFINS_Id")
                                rowXML("COFINS_Id") = COFINS_Id
                                rowXML("CST") = Format(tblItens.Fields("cstcofins"), "00")
                                rowXML("vBC") = CPonto(Format(tblItens.Fields("BaseCofins"), "0.00"))
                                rowXML("pCOFINS") = CPonto(Format(tblItens.Fields("perccofins"), "0.00"))
                                rowXML("vCOFINS") = CPonto(Format(tblItens.Fields("valorcofins"), "0.00"))
                                If tblItens.Fields("tributario") = "S" Then
                                    TotalRetidoCofins = TotalRetidoCofins + tblItens.Fields("valorCOFINS")
                                Else
                                    ValorTotalCOFINS = ValorTotalCOFINS + tblItens.Fields("valorCOFINS")
                                End If
                            Case 49
                                rowXML = ds.Tables("PIS").Rows.Add()
                                rowXML("imposto_Id") = imposto_Id
                                PIS_Id = rowXML("PIS_Id")
                                rowXML("PIS_Id") = PIS_Id
                                rowXML("CST") = Format(tblItens.Fields("cstpis"), "00")
                                rowXML("vBC") = CPonto(Format(fCommander.ValNull(tblItens.Fields("basepis"), "**"), "0.00"))
                                rowXML("pPIS") = CPonto(Format(tblItens.Fields("PercPIS"), "0.00"))
                                rowXML("vPIS") = CPonto(Format(tblItens.Fields("valorpis"), "0.00"))
                                If tblItens.Fields("tributario") = "S" Then
                                    TotalRetidoPIS = TotalRetidoPIS + tblItens.Fields("valorpis")
                                Else
                                    ValorTotalPIS = ValorTotalPIS + tblItens.Fields("valorpis")
                                End If
                                rowXML = ds.Tables("COFINS").Rows.Add()
                                rowXML("imposto_Id") = imposto_Id
                                COFINS_Id = rowXML("COFINS_Id")
                                rowXML("COFINS_Id") = COFINS_Id
                                rowXML("CST") = Format(tblItens.Fields("cstcofins"), "00")
                                rowXML("vBC") = CPonto(Format(fCommander.ValNull(tblItens.Fields("BaseCofins"), "**"), "0.00"))
                                rowXML("pCOFINS") = CPonto(Format(tblItens.Fields("perccofins"), "0.00"))
                                rowXML("vCOFINS") = CPonto(Format(tblItens.Fields("valorcofins"), "0.00"))
                                If tblItens.Fields("tributario") = "S" Then
                                    TotalRetidoCofins = TotalRetidoCofins + tblItens.Fields("valorCOFINS")
                                Else
                                    ValorTotalCOFINS = ValorTotalCOFINS + tblItens.Fields("valorCOFINS")
                                End If
                        End Select
                    Else
                        ' Outside "EX", the PIS and COFINS rows are always created. A CST outside
                        ' the listed cases leaves the row holding only its imposto_Id.
                        rowXML = ds.Tables("PIS").Rows.Add()
                        rowXML("imposto_Id") = imposto_Id
                        PIS_Id = rowXML("PIS_Id")
                        Select Case tblItens.Fields("CSTPis")
                            Case 1, 2, 6, 7, 8, 9
                                rowXML("PIS_Id") = PIS_Id
                                rowXML("CST") = Format(tblItens.Fields("cstpis"), "00")
                                rowXML("vBC") = CPonto(Format(tblItens.Fields("basepis"), "0.00"))
                                rowXML("pPIS") = CPonto(Format(tblItens.Fields("PercPIS"), "0.00"))
                                rowXML("vPIS") = CPonto(Format(tblItens.Fields("valorpis"), "0.00"))
                                If tblItens.Fields("tributario") = "S" Then
                                    TotalRetidoPIS = TotalRetidoPIS + tblItens.Fields("valorpis")
                                Else
                                    ValorTotalPIS = ValorTotalPIS + tblItens.Fields("valorpis")
                                End If
                            Case 49
                                rowXML("PIS_Id") = PIS_Id
                                rowXML("CST") = Format(tblItens.Fields("CSTPis"), "00")
                                rowXML("vBC") = CPonto(Format(fCommander.ValNull(tblItens.Fields("basepis"), "**"), "0.00"))
                                rowXML("pPIS") = CPonto(Format(tblItens.Fields("PercPIS"), "0.00"))
                                rowXML("vPIS") = CPonto(Format(tblItens.Fields("valorpis"), "0.00"))
                                If tblItens.Fields("tributario") = "S" Then
                                    TotalRetidoPIS = TotalRetidoPIS + tblItens.Fields("valorpis")
                                Else
                                    ValorTotalPIS = ValorTotalPIS + tblItens.Fields("valorpis")
                                End If
                        End Select
                        rowXML = ds.Tables("COFINS").Rows.Add()
                        rowXML("imposto_Id") = imposto_Id
                        COFINS_Id = rowXML("COFINS_Id")
                        Select Case tblItens.Fields("CSTCofins")
                            Case 1, 2, 6, 7, 8, 9
                                rowXML("COFINS_Id") = COFINS_Id
                                rowXML("CST") = Format(tblItens.Fields("cstcofins"), "00")
                                rowXML("vBC") = CPonto(Format(tblItens.Fields("BaseCofins"), "0.00"))
                                rowXML("pCOFINS") = CPonto(Format(tblItens.Fields("perccofins"), "0.00"))
                                rowXML("vCOFINS") = CPonto(Format(tblItens.Fields("valorcofins"), "0.00"))
                                If tblItens.Fields("tributario") = "S" Then
                                    TotalRetidoCofins = TotalRetidoCofins + tblItens.Fields("valorCOFINS")
                                Else
                                    ValorTotalCOFINS = ValorTotalCOFINS + tblItens.Fields("valorCOFINS")
                                End If
                            Case 49
                                rowXML("COFINS_Id") = COFINS_Id
                                rowXML("CST") = Format(tblItens.Fields("cstcofins"), "00")
                                rowXML("vBC") = CPonto(Format(fCommander.ValNull(tblItens.Fields("BaseCofins"), "**"), "0.00"))
                                rowXML("pCOFINS") = CPonto(Format(tblItens.Fields("perccofins"), "0.00"))
                                rowXML("vCOFINS") = CPonto(Format(tblItens.Fields("valorcofins"), "0.00"))
                                If tblItens.Fields("tributario") = "S" Then
                                    TotalRetidoCofins = TotalRetidoCofins + tblItens.Fields("valorCOFINS")
                                Else
                                    ValorTotalCOFINS = ValorTotalCOFINS + tblItens.Fields("valorCOFINS")
                                End If
                        End Select
                    End If
                End If

                ' FUST and FUNTTEL take the item's TotalItem column as base, not the vProd
                ' computed above, together with the product percentage and the stored amount. Each
                ' amount, rounded to two places, is added to its note total.
                If fCommander.ValNull(tblItens.Fields("PercentualFUST"), 0) > 0 Then
                    rowXML = ds.Tables("FUST").Rows.Add()
                    rowXML("imposto_Id") = imposto_Id
                    rowXML("vBC") = CPonto(CCasaDecimais(tblItens.Fields("TotalItem"), 2))
                    rowXML("pFUST") = CPonto(CCasaDecimais(tblItens.Fields("PercentualFUST"), 2))
                    rowXML("vFUST") = CPonto(CCasaDecimais(tblItens.Fields("vFUST"), 2))
                    TotalFUST += CDbl(CCasaDecimais(tblItens.Fields("vFUST"), 2))
                End If

                If fCommander.ValNull(tblItens.Fields("PercentualFUNTTEL"), 0) > 0 Then
                    rowXML = ds.Tables("FUNTTEL").Rows.Add()
                    rowXML("imposto_Id") = imposto_Id
                    rowXML("vBC") = CPonto(CCasaDecimais(tblItens.Fields("TotalItem"), 2))
                    rowXML("pFUNTTEL") = CPonto(CCasaDecimais(tblItens.Fields("PercentualFUNTTEL"), 2))
                    rowXML("vFUNTTEL") = CPonto(CCasaDecimais(tblItens.Fields("vFUNTTEL"), 2))
                    TotalFUNTTEL += CDbl(CCasaDecimais(tblItens.Fields("vFUNTTEL"), 2))
                End If

                ' And binds tighter than Or. A row is added when CSLL is retained with a total,
                ' COFINS is marked retained (1 or 2) even with a zero total, PIS is retained with
                ' a total, INSS is positive, or products and IR are both positive. The amounts are
                ' note-level, so every item repeats the same values, and a row triggered only by
                ' INSS holds none.
                If tblMovimento.Fields("RetidoCSLL") > 0 And tblMovimento.Fields("totalCSLL") > 0 Or (tblMovimento.Fields("RetidoCOFINS") = 1 Or tblMovimento.Fields("RetidoCOFINS") = 2) Or tblMovimento.Fields("totalPIS") > 0 And (tblMovimento.Fields("RetidoPIS") = 1 Or tblMovimento.Fields("RetidoPIS") = 2) Or tblMovimento.Fields("ValorINSS") > 0 Or tblMovimento.Fields("ValorProdutos") > 0 And fCommander.ValNull(tblMovimento.Fields("ValorIR"), 0) > 0 Then
                    rowXML = ds.Tables("retTrib").Rows.Add()
                    rowXML("imposto_Id") = imposto_Id
                    If (tblMovimento.Fields("RetidoPIS") = 1 Or tblMovimento.Fields("RetidoPIS") = 2) And tblMovimento.Fields("totalPIS") > 0 Then
                        rowXML("vRetPIS") = CPonto(Format(tblMovimento.Fields("totalPIS"), "0.00"))
                    End If
                    If (tblMovimento.Fields("RetidoCOFINS") = 1 Or tblMovimento.Fields("RetidoCOFINS") = 2) And tblMovimento.Fields("totalCOFINS") > 0 Then
                        rowXML("vRetCOFINS") = CPonto(Format(tblMovimento.Fields("totalCOFINS"), "0.00"))
                    End If
                    If tblMovimento.Fields("RetidoCSLL") > 0 And tblMovimento.Fields("totalCSLL") > 0 Then
                        rowXML("vRetCSLL") = CPonto(Format(tblMovimento.Fields("totalCSLL"), "0.00"))
                    End If
                    ' IRRF takes the note's ValorProdutos as its base.
                    If tblMovimento.Fields("ValorProdutos") > 0 And tblMovimento.Fields("ValorIR") > 0 Then
                        rowXML("vBCIRRF") = CPonto(Format(tblMovimento.Fields("ValorProdutos"), "0.00"))
                        rowXML("vIRRF") = CPonto(Format(tblMovimento.Fields("ValorIR"), "0.00"))
                    End If
                End If

                ' MoveNext must stay at the end of the loop body; tblImpostoItem is reopened for
                ' the next item at the top.
                tblItens.MoveNext()
            Loop

            EtapaXML = "Montando total"

            ' total hangs under infNFCom, and total_Id links ICMSTot and vRetTribTot, which are
            ' moved into place after serialization.
            rowXML = ds.Tables("total").Rows.Add()
            rowXML("infNFCom_Id") = ControleInfNFe
            Dim total_Id As Long = rowXML("total_Id")

            ' Net-value mode: total vProd is the sum of the item net values. vDesc repeats the
            ' note discount only when DESCONTOTOTAL is "0"; in the other mode that discount was
            ' already subtracted from each item value, so "0.00" is written.
            If fCommander.ValNull(fCommander.BuscaEntradaPadrao("NotaSaidaImprimirValorLiquidoItem", dbNFCom), "**") = "1" Or fCommander.ValNull(tblMovimento.Fields("NFeNFCeValorUnitarioLiquido"), "**") = 1 Then
                rowXML("vProd") = CPonto(Format(ValorTotalServicos, "0.00"))

                If fCommander.ValNull(fCommander.BuscaEntradaPadrao("NOTASAIDAImprimirValorLiquidoItemDESCONTOTOTAL", dbNFCom), "**") = "0" Then
                    rowXML("vDesc") = CPonto(Format(tblMovimento.Fields("ValorDesconto"), "0.00"))
                Else
                    rowXML("vDesc") = "0.00"
                End If

            Else
                ' Gross mode: vProd is products plus services from the note, and vDesc is the note
                ' discount plus the summed item discounts.
                rowXML("vProd") = CPonto(Format(tblMovimento.Fields("ValorProdutos") + tblMovimento.Fields("ValorServicos"), "0.00"))
                rowXML("vDesc") = CPonto(Format(tblMovimento.Fields("ValorDesconto") + TotalDescontado, "0.00"))
            End If

            ' These are the own PIS and COFINS sums from the loop, covering items whose Tributario
            ' is not "S".
            rowXML("vCOFINS") = CPonto(Format(ValorTotalCOFINS, "0.00"))
            rowXML("vPIS") = CPonto(Format(ValorTotalPIS, "0.00"))

            rowXML("vFUNTTEL") = CPonto(Format(TotalFUNTTEL, "0.00"))
            rowXML("vFUST") = CPonto(Format(TotalFUST, "0.00"))

            ' The vOutro total comes from note columns, not from the item vOutro values.
            rowXML("vOutro") = CPonto(Format(tblMovimento.Fields("ValorOutros") + tblMovimento.Fields("ValorAcrescimo") + tblMovimento.Fields("ValorDiferencialAliqST"), "0.00"))

            rowXML("vNF") = CPonto(Format(tblMovimento.Fields("ValorNota"), "0.00"))

            rowXML = ds.Tables("ICMSTot").Rows.Add()
            rowXML("total_Id") = total_Id

            ' For CRT 1, with the flag left by the last item set to True, vBC and vICMS use
            ' ValorBaseIcms and ValorIcms, which this method keeps at zero. Otherwise they use the
            ' note's BaseICMS and ValorICMs.
            If ExportacaoIndiretaNCMInternacional And byTblFilial.Fields("CodigoRegimeTributario") = 1 Then
                rowXML("vBC") = CPonto(Format(ValorBaseIcms, "0.00"))
                rowXML("vICMS") = CPonto(Format(ValorIcms, "0.00"))
            Else
                rowXML("vBC") = CPonto(Format(tblMovimento.Fields("BaseICMS"), "0.00"))
                rowXML("vICMS") = CPonto(Format(tblMovimento.Fields("ValorICMs"), "0.00"))
            End If

            ' The desonerated total joins the amounts taken from MovimentoItemAux with those taken
            ' from VDeson.
            rowXML("vICMSDeson") = CPonto(Format(TotalVDeson + TotalVDesonR, "0.00"))

            rowXML("vFCP") = CPonto(Format(TotalvFCP, "0.00"))

            ' vRetTribTot is always added, carrying the note-level retained PIS, COFINS, CSLL and
            ' IR even when they are zero.
            rowXML = ds.Tables("vRetTribTot").Rows.Add()
            rowXML("total_Id") = total_Id

            rowXML("vRetPIS") = CPonto(Format(tblMovimento.Fields("totalPIS"), "0.00"))
            rowXML("vRetCofins") = CPonto(Format(tblMovimento.Fields("totalCOFINS"), "0.00"))

            rowXML("vRetCSLL") = CPonto(Format(tblMovimento.Fields("totalCSLL"), "0.00"))
            rowXML("vIRRF") = CPonto(Format(tblMovimento.Fields("ValorIR"), "0.00"))

            EtapaXML = "Montando grupo de faturamento"
            ' gFat is built only for tpFat 0 and a note that is not pre-paid. That happens only
            ' after the bank-movement block found payment data, so tblDupli (and tblBanco for
            ' direct debit) is open on its first row.
            If fCommander.ValNull(byTblFilial.Fields("TpFaturamentoNFCom"), 0) = 0 And Not NFComPrePaga Then

                rowXML = ds.Tables("gFat").Rows.Add()
                rowXML("infNFCom_Id") = ControleInfNFe
                ' CompetFat is the reference month as yyyyMM, and dVencFat is the due date from
                ' the first instalment row.
                rowXML("CompetFat") = Format(fCommander.ValNull(tblMovimento.Fields("RefAnoMes"), ""), "yyyyMM")
                rowXML("dVencFat") = Format(fCommander.ValNull(tblDupli.Fields("DataVcto"), ""), "yyyy-MM-dd")

                If IsDate(tblMovimento.Fields("NFComDtInicioContrato")) Then
                    rowXML("dPerUsoIni") = Format(tblMovimento.Fields("NFComDtInicioContrato"), "yyyy-MM-dd")
                End If

                If IsDate(tblMovimento.Fields("NFComDtFimContrato")) Then
                    rowXML("dPerUsoFim") = Format(tblMovimento.Fields("NFComDtFimContrato"), "yyyy-MM-dd")
                End If

                ' A boleto uses the first row's barcode. Direct debit writes a 44-zero barcode
                ' plus the debit identifier, bank and branch, padded to 20, 5 and 10 digits.
                Select Case tblMovimento.Fields("ImprimeBoleto")
                    Case 1
                        rowXML("codBarras") = tblDupli.Fields("Barra")
                    Case 2
                        rowXML("codBarras") = "00000000000000000000000000000000000000000000"
                        rowXML("codDebAuto") = Format(CDbl(fCommander.ValNull(tblBanco.Fields("CodigoDebitoEmConta"), 0)), "00000000000000000000")
                        rowXML("codBanco") = Format(CDbl(tblBanco.Fields("Banco")), "00000")
                        rowXML("codAgencia") = Format(CDbl(tblBanco.Fields("Agencia")), "0000000000")

                End Select

                ' PIX adds a gPIX child under gFat, linked by gFat_Id and holding the stored QR
                ' code text.
                If tblMovimento.Fields("ImprimeBoleto") = 3 Then
                    ControleGrupoFat = rowXML("gFat_Id")
                    rowXML = ds.Tables("gPIX").Rows.Add()
                    rowXML("gFat_Id") = ControleGrupoFat
                    rowXML("urlQRCodePIX") = tblDupli.Fields("QrCode")
                End If

            End If

            EtapaXML = "Montando autorizados xml"

            ' Extra XML readers registered for the branch under model 'NF-e' become autXML
            ' entries.
            tblAux.Open("SELECT TipoDocumento, Documento FROM CRP0001..FilialAutorizacaoXML AS FilialAutorizacaoXML WHERE Modelo = 'NF-e' AND Filial = " & CLng(byTblFilial.Fields("Codigo")), dbNFCom, True, , 10)

            Do While Not tblAux.EOF

                ' An authorised document equal to the recipient's registered document, or to the
                ' one typed on the note, is skipped; both sides are compared with punctuation
                ' removed.
                If Regex.Replace(tblAux.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "") <> Regex.Replace(tblMovimento.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "") And
                   Regex.Replace(tblAux.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "") <> Regex.Replace(tblMovimento.Fields("DocumentoECF").ToString(), "[^a-zA-Z0-9]", "") Then

                    rowXML = ds.Tables("autXML").Rows.Add()
                    rowXML("infNFCom_Id") = ControleInfNFe

                    ' TipoDocumento 1 is a CNPJ padded to 14 characters; anything else is a CPF
                    ' padded to 11 digits.
                    If tblAux.Fields("TipoDocumento") = 1 Then
                        rowXML("CNPJ") = Regex.Replace(tblAux.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "").PadLeft(14, "0"c)
                    Else
                        rowXML("CPF") = Format(CDbl(fCommander.ValNull(fCommander.SoNumeros(tblAux.Fields("Documento"), ""), "**")), "00000000000")
                    End If
                End If

                tblAux.MoveNext()
            Loop

            EtapaXML = "Montando informações adicionais"

            TextoCompl = ""
            addInfAdic = ""

            ' CarregarTextos receives the note Controle and both strings. After the call,
            ' TextoCompl becomes infAdFisco and addInfAdic becomes the start of infCpl.
            CarregarTextos(tblMovimento.Fields("controle"), addInfAdic, TextoCompl)

            TextoCompl = Trim(TextoCompl)

            addInfAdic = Trim(addInfAdic)

            ' Observation 1, observation 2 and TextoAdicional are appended in that order,
            ' separated by "; ", and blank ones are skipped. "A" followed by "B" and "C" gives "A;
            ' B; C".
            If IgnorarObservacao1NaNota = 0 Then

                If Trim(tblMovimento.Fields("Observacao1")) <> "" Then

                    If addInfAdic = "" Then
                        addInfAdic = Trim(tblMovimento.Fields("Observacao1"))
                    Else

                        addInfAdic = addInfAdic & "; " & Trim(tblMovimento.Fields("Observacao1"))

                    End If

                End If

            End If

            If IgnorarObservacao2NaNota = 0 Then

                If Trim(tblMovimento.Fields("Observacao2")) <> "" Then

                    If addInfAdic = "" Then
                        addInfAdic = Trim(tblMovimento.Fields("Observacao2"))
                    Else

                        addInfAdic = addInfAdic & "; " & Trim(tblMovimento.Fields("Observacao2"))

                    End If

                End If

            End If

            If Trim(TextoAdicional) <> "" Then

                If addInfAdic = "" Then
                    addInfAdic = Trim(TextoAdicional)
                Else

                    addInfAdic = addInfAdic & "; " & Trim(TextoAdicional)

                End If

            End If
            ' infAdic is created only when at least one of the two texts is non-empty.
            If TextoCompl <> "" Or addInfAdic <> "" Then
                rowXML = ds.Tables("infAdic").Rows.Add()
                rowXML("infNFCom_Id") = ControleInfNFe
                Dim infAdic_Id As Long = rowXML("infAdic_Id")

                If TextoCompl <> "" Then
                    ' infAdFisco is cut to 2000 characters. infCpl loses its carriage returns and
                    ' line feeds before being cut to 3000.
                    rowXML("infAdFisco") = Left(TextoCompl, 2000)
                End If

                If addInfAdic <> "" Then
                    rowXML("infCpl") = Left(Trim(Replace(Replace(addInfAdic, Chr(13), ""), Chr(10), "")), 3000)
                End If

            End If

            EtapaXML = "Montando reponsável técnico"

            ' The technical-responsible group is the same for every note; only a branch in PR adds
            ' the CSRT identifier and hash.
            rowXML = ds.Tables("gRespTec").Rows.Add()
            rowXML("infNFCom_Id") = ControleInfNFe
            rowXML("CNPJ") = "11222333000181"
            rowXML("xContato") = "Contato Suporte"
            rowXML("email") = "suporte@empresa.example"
            rowXML("fone") = "5100000000"
            If byTblFilial.Fields("UF") = "PR" Then
                Dim sCodigoCSRT As String
                Dim indCSRT As String

                ' Homologation (Ambiente 2) uses its CSRT code with idCSRT "02"; any other
                ' environment uses the production code with "01".
                If tblNFE.Fields("Ambiente") = 2 Then
                    sCodigoCSRT = "CSRT_HOMOLOGACAO_PLACEHOLDER"
                    indCSRT = "02"
                Else
                    sCodigoCSRT = "CSRT_PRODUCAO_PLACEHOLDER"
                    indCSRT = "01"
                End If

                ' The hash covers the CSRT code followed by the stored access key, and
                ' CalculaHashToBase64String returns the Base64 text written to hashCSRT.
                Dim stringConcatenada As String = sCodigoCSRT & ChaveAcesso

                Dim hashBase64 As String = CalculaHashToBase64String(stringConcatenada)

                rowXML("idCSRT") = indCSRT
                rowXML("hashCSRT") = hashBase64

            End If

            ' From here on, ds is no longer used and all later changes are made on the
            ' XmlDocument.
            XML.LoadXml(ds.GetXml)
            XMLEL = XML.GetElementsByTagName("total").Item(0)
            ' InsertAfter moves the existing ICMSTot node so it directly follows vProd inside
            ' total. Searching from the total element finds total's own vProd, not the item vProd
            ' elements under det.
            XMLEL.InsertAfter(XMLEL.GetElementsByTagName("ICMSTot").Item(0), XMLEL.GetElementsByTagName("vProd").Item(0))

            ' vRetTribTot is moved in the same way to follow vFUST; the check only skips the move
            ' when that element is absent.
            XMLEL = XML.GetElementsByTagName("vRetTribTot").Item(0)
            If XMLEL IsNot Nothing Then
                XMLEL = XML.GetElementsByTagName("total").Item(0)
                XMLEL.InsertAfter(XMLEL.GetElementsByTagName("vRetTribTot").Item(0), XMLEL.GetElementsByTagName("vFUST").Item(0))
            End If

            EtapaXML = "Montando qrcode"

            ' The QR code text is built from the branch, the stored access key, the environment
            ' and the emission type. It is saved to MovimentoNFE.QRCodeLink before signing.
            qrCodeNFCom = MontaQRCode(byTblFilial, ChaveAcesso, tblNFE.Fields("Ambiente"), tblNFE.Fields("TpEmis"))

            Recor.Clear()

            Recor.Add("QRCodeLink", qrCodeNFCom, Recordset.TP.Texto)

            fCommander.AtribuirDataOperador(Recor)

            dbNFCom.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & Recor.Update(False) & " WHERE Controle = " & CLng(tblNFE.Fields("controle")))

            'Retorna o elemento atraves do nome da tag
            XMLEL = XML.GetElementsByTagName("NFCom").Item(0)

            ' infNFComSupl is created in the NFCom namespace and placed directly after infNFCom
            ' inside the NFCom root. The QR text is wrapped in CDATA so its characters are not
            ' escaped.
            infNFeSup = XML.CreateElement("infNFComSupl", xmlNameSpace)

            qrCode = XML.CreateElement("qrCodNFCom", xmlNameSpace)
            'Insere o texto correspondente ao elemento
            qrCode.InnerXml = "<![CDATA[" & qrCodeNFCom & "]]>"

            infNFeSup.AppendChild(qrCode)

            XMLEL.InsertAfter(infNFeSup, XML.GetElementsByTagName("infNFCom").Item(0))

            EtapaXML = "Assinatura certificado"

            ' Without byEspelho, the unsigned document is first saved to the repository folder,
            ' ignoring any save error, and then signed.
            If byEspelho = False Then
                Try
                    XML.Save(fRepositorio & "UtimoXMLNFe.XML")

                Catch ex As Exception

                End Try

                fCommander.GravarLog("Início: Assinatura - " & Now, True)
                ' If signing fails, the error is reported with the branch code and the function
                ' returns "Assinatura certificado", so nothing is inserted into NFE..NFE.
                Try
                    geraAssinaturaDigitalXML(byTblFilial, ChaveAcesso, XML)
                Catch ex As Exception

                    flag = "Erro ao assinar xml da Filial [" & byTblFilial.Fields("codigo") & "]: " & ex.Message

                    Call Imprime(flag, tblNFE.Fields("Controle"))

                    GoTo fim

                End Try
                fCommander.GravarLog("Fim: Assinatura - " & Now, True)

                ' After a successful signature, the NFE row for this Controle is deleted from the
                ' database named by fBaseNFE without ".DBO".
                fCommander.Exclusao("NFE", " where controle = " & CLng(tblNFE.Fields("controle")), dbNFCom, Replace(fBaseNFE, ".DBO", ""))
            End If

            Recor.Clear()

            ' The document, signed unless byEspelho is set, is inserted with its Controle into
            ' NFE..NFE.
            Recor.Add("Controle", tblNFE.Fields("Controle"), Recordset.TP.Lookup)
            Recor.Add("XML", XML.OuterXml, Recordset.TP.Texto)

            fCommander.AtribuirDataOperador(Recor)
            dbNFCom.Execute("INSERT INTO NFE..NFE " & Recor.Insert(False))

            If byEspelho = False Then

                fCommander.GravarLog("Início: Valida Schema - " & Now, True)
                ' ferrControle holds this note's Controle only while validaXML checks the document
                ' against nfcom_v<Versao>.xsd in the Schema folder, and is reset to 0 afterwards.
                ferrControle = tblNFE.Fields("Controle")
                'Valida schema
                validaXML(XML, fCommander.Caminho & "\Schema\nfcom_v" & tblNFE.Fields("Versao") & ".xsd", tblNFE.Fields("Versao"))
                ferrControle = 0
                fCommander.GravarLog("Fim: Valida Schema - " & Now, True)

            End If

            ' On success the result becomes the note's Controle.
            EtapaXML = tblNFE.Fields("Controle")

        Catch ex As Exception
            ' Any exception ends the build with the stage label and the exception text. Rows
            ' already added to ds and database writes made earlier are kept.
            EtapaXML = "Erro GerarNFCom: " & EtapaXML & " - " & ex.Message
        End Try

fim:
        ' Every exit, including each GoTo fim, returns EtapaXML.
        Return EtapaXML

    End Function

End Class
