Option Compare Text

Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports CentralDranolix.Net
Imports Newtonsoft.Json
Imports RestSharp

' The NFS-e members the issue and cancellation passes call: the DPS of a movement (GerarNFSe)
' and the cancellation event (CancelarNFSe), built from the tables the NFS-e code reads and
' sent as TransmiteNFSe and NFE.TransmiteEventoNFSe send theirs.
Partial Public Class NFSeNacional

    ''' <summary>
    ''' Builds the DPS of the row's movement (provider from the branch, taker from Forcli, service
    ''' and values from the items and texts), signs infDPS with RSA-SHA256 and stores it in
    ''' NFE..NFE for LeNFS to send. Returns the DPS number, or the error text.
    ''' </summary>
    Private Function GerarNFSe(bytblFilial As Recordset, bytblMovimentoNFE As Recordset) As String
        Dim tblMovimento As New Recordset
        Dim tblItens As New Recordset
        Dim tblAux As New Recordset
        Dim lEtapa As String = "Select Movimento"
        ' lControle keys every read and write below: the Movimento lookup, the items,
        ' CarregarTextos, MontarValoresRT, the NFE delete and insert and the MovimentoNFE update,
        ' so all of them concern the same movement.
        Dim lControle As Long = CLng(bytblMovimentoNFE.Fields("Controle"))
        Dim lXML As String = ""

        Try
            Dim SQL As String = "SELECT Movimento.*, Forcli.TipoDocumento AS ForcliTipoDocumento, Forcli.Documento AS ForcliDocumento, Forcli.RazaoSocial AS ForcliRazaoSocial,"
            SQL &= " Forcli.Nome AS ForcliNome, Forcli.Endereco AS ForcliEndereco, Forcli.NumeroEndereco AS ForcliNumeroEndereco, Forcli.EnderecoComplemento AS ForcliEnderecoComplemento,"
            SQL &= " Forcli.Bairro AS ForcliBairro, Forcli.CEP AS ForcliCEP, Forcli.Fone AS ForcliFone, Forcli.EmailNFE AS ForcliEmail, Cidade.CodigoMunicipioFol AS ForcliCidadeIBGE,"
            SQL &= " Prestacao.CodigoMunicipioFol AS PrestacaoIBGE"
            SQL &= " FROM Movimento"
            SQL &= " LEFT JOIN Forcli ON Movimento.Forcli = Forcli.Codigo"
            SQL &= " LEFT JOIN Cidade ON Forcli.CodigoCidade = Cidade.Codigo"
            ' The place of service is the movement's CidadePrestacaoServico, or the branch's
            ' NFSeCidadePrestacaoServico when that column is null; the branch value is turned into
            ' a number with CLng and concatenated into the SQL, so a non-numeric value throws and
            ' is reported under "Select Movimento".
            SQL &= " LEFT JOIN Cidade AS Prestacao ON Prestacao.Codigo = ISNULL(Movimento.CidadePrestacaoServico, " & CLng(fCommander.ValNull(bytblFilial.Fields("NFSeCidadePrestacaoServico"), "**")) & ")"
            SQL &= " WHERE Movimento.Controle = " & lControle
            tblMovimento.Open(SQL, fDB, True, 0, 10, 0, "")
            ' An unknown Controle writes nothing and returns text with the same "Erro gerando
            ' NFS-e" prefix the Catch uses, so every failure result starts the same way.
            If tblMovimento.EOF Then Return "Erro gerando NFS-e: MOVIMENTO NÃO ENCONTRADO. Controle: " & lControle

            ' The DPS number and series are the row's (RPS, SerieNFe) or, for a new row, the movement's.
            lEtapa = "Identificação"
            Dim lNumero As Long = CLng(fCommander.ValNull(bytblMovimentoNFE.Fields("RPS"), "**"))
            ' The row's RPS wins when it is non-zero, so a DPS regenerated for the same row keeps
            ' its number; e.g. RPS 0 with Nota 123 gives nDPS 123.
            If lNumero = 0 Then lNumero = CLng(fCommander.ValNull(tblMovimento.Fields("Nota"), "**"))
            Dim lSerie As String = Trim(fCommander.ValNull(bytblMovimentoNFE.Fields("SerieNFe"), ""))
            If lSerie = "" Then lSerie = Trim(fCommander.ValNull(tblMovimento.Fields("Serie"), ""))
            ' The row's Ambiente is used when present, otherwise the branch's AmbienteNFSe; the
            ' result goes into tpAmb.
            Dim lAmbiente As Integer = CInt(fCommander.ValNull(bytblMovimentoNFE.Fields("Ambiente"), fCommander.ValNull(bytblFilial.Fields("AmbienteNFSe"), "**")))
            ' The row's DataNFE wins over the movement's Data and feeds both dCompet and the date
            ' part of dhEmi.
            Dim lData As Date = CDate(fCommander.ValNull(bytblMovimentoNFE.Fields("DataNFE"), tblMovimento.Fields("Data")))
            ' TipoDocumento 2 marks a CPF issuer and any other value a CNPJ; the same test picks
            ' the taker's tag and the CPFAutor or CNPJAutor tag of CancelarNFSe.
            Dim lCPF As Boolean = fCommander.ValNull(bytblFilial.Fields("TipoDocumento"), "**") = 2
            Dim lDocumento As String = fCommander.TrataMascaraDocumento(bytblFilial.Fields("Documento").ToString)
            Dim lCidadeIBGE As Long = CLng(fCommander.ValNull(bytblFilial.Fields("CidadeIBGE"), "**"))
            ' The Id: cMun + type of registration (1 CPF, 2 CNPJ) + document + series + number.
            Dim lId As String = "DPS" & CalcularChave(lControle, lCidadeIBGE, If(lCPF, 1, 2), lDocumento, lSerie, lNumero)

            ' The root carries the branch's VersaoNFSe, and infDPS carries lId, which is later
            ' handed to geraAssinaturaDigitalXML, so the Id and the signed reference come from the
            ' same value.
            lXML = "<DPS xmlns=""" & xmlNameSpace & """ versao=""" & bytblFilial.Fields("VersaoNFSe") & """><infDPS Id=""" & lId & """>"
            TagAdiciona(lXML, "tpAmb", lAmbiente, TagTipo.Texto_2)
            ' Only the calendar day comes from lData; the time and UTC offset are the current
            ' clock's, giving the form yyyy-MM-ddTHH:mm:ss followed by an offset such as -03:00.
            TagAdiciona(lXML, "dhEmi", Format(lData, "yyyy-MM-dd") & Now.ToString("THH:mm:sszzz"), TagTipo.Texto_2)
            TagAdiciona(lXML, "verAplic", "1.00", TagTipo.Texto_2)
            TagAdiciona(lXML, "serie", lSerie, TagTipo.Texto_2)
            TagAdiciona(lXML, "nDPS", lNumero, TagTipo.Texto_2)
            TagAdiciona(lXML, "dCompet", Format(lData, "yyyy-MM-dd"), TagTipo.Texto_2)
            TagAdiciona(lXML, "tpEmit", "1", TagTipo.Texto_2)
            TagAdiciona(lXML, "cLocEmi", lCidadeIBGE, TagTipo.Texto_2)

            ' The provider is the issuer: name and address come from the national registry.
            lEtapa = "Prestador"
            lXML &= "<prest>"
            TagAdiciona(lXML, If(lCPF, "CPF", "CNPJ"), lDocumento, TagTipo.Texto_2)
            ' Texto trims and escapes, so a name containing "&" or "<" cannot break the XML parsed
            ' before signing.
            TagAdiciona(lXML, "IM", Texto(bytblFilial.Fields("IM")), TagTipo.Texto_2)
            TagAdiciona(lXML, "fone", fCommander.SoNumeros(bytblFilial.Fields("Fone"), ""), TagTipo.Texto_2)
            TagAdiciona(lXML, "email", Texto(bytblFilial.Fields("Email")), TagTipo.Texto_2)
            ' Simples Nacional (regime 1 or 2) is "ME/EPP" (3); any other regime is "not opting" (1).
            Dim lSimples As Boolean = fCommander.ValNull(bytblFilial.Fields("CodigoRegimeTributario"), "**") = 1 Or fCommander.ValNull(bytblFilial.Fields("CodigoRegimeTributario"), "**") = 2
            lXML &= "<regTrib>"
            TagAdiciona(lXML, "opSimpNac", If(lSimples, "3", "1"), TagTipo.Texto_2)
            ' regApTribSN is only written for a Simples branch whose RegApurTribSN is positive;
            ' otherwise the tag is left out.
            If lSimples AndAlso fCommander.ValNull(bytblFilial.Fields("RegApurTribSN"), "**") > 0 Then TagAdiciona(lXML, "regApTribSN", bytblFilial.Fields("RegApurTribSN"), TagTipo.Texto_2)
            TagAdiciona(lXML, "regEspTrib", CLng(fCommander.ValNull(bytblFilial.Fields("NFSeRegimeEspecialTributacao"), "**")), TagTipo.Texto_2)
            lXML &= "</regTrib></prest>"

            ' A movement without a customer document goes without a taker.
            lEtapa = "Tomador"
            ' lTomador is also read for indFinal in the IBS/CBS group, where an empty document
            ' counts as a non-final consumer.
            Dim lTomador As String = fCommander.TrataMascaraDocumento(fCommander.ValNull(tblMovimento.Fields("ForcliDocumento"), ""))
            If lTomador <> "" Then
                lXML &= "<toma>"
                TagAdiciona(lXML, If(fCommander.ValNull(tblMovimento.Fields("ForcliTipoDocumento"), "**") = 2, "CPF", "CNPJ"), lTomador, TagTipo.Texto_2)
                ' RazaoSocial is used when it is not blank after trimming; otherwise the
                ' customer's Nome.
                TagAdiciona(lXML, "xNome", Texto(If(Trim(fCommander.ValNull(tblMovimento.Fields("ForcliRazaoSocial"), "")) = "", tblMovimento.Fields("ForcliNome"), tblMovimento.Fields("ForcliRazaoSocial"))), TagTipo.Texto_2)
                ' The whole address block is sent only when the joined city has a positive IBGE
                ' code; the LEFT JOIN leaves it null when the customer has no city.
                If fCommander.ValNull(tblMovimento.Fields("ForcliCidadeIBGE"), "**") > 0 Then
                    lXML &= "<end><endNac>"
                    TagAdiciona(lXML, "cMun", tblMovimento.Fields("ForcliCidadeIBGE"), TagTipo.Texto_2)
                    TagAdiciona(lXML, "CEP", fCommander.SoNumeros(tblMovimento.Fields("ForcliCEP"), ""), TagTipo.Texto_2)
                    lXML &= "</endNac>"
                    TagAdiciona(lXML, "xLgr", Texto(tblMovimento.Fields("ForcliEndereco")), TagTipo.Texto_2)
                    TagAdiciona(lXML, "nro", Texto(tblMovimento.Fields("ForcliNumeroEndereco")), TagTipo.Texto_2)
                    TagAdiciona(lXML, "xCpl", Texto(tblMovimento.Fields("ForcliEnderecoComplemento")), TagTipo.Texto_2)
                    TagAdiciona(lXML, "xBairro", Texto(tblMovimento.Fields("ForcliBairro")), TagTipo.Texto_2)
                    lXML &= "</end>"
                End If
                TagAdiciona(lXML, "fone", fCommander.SoNumeros(tblMovimento.Fields("ForcliFone"), ""), TagTipo.Texto_2)
                TagAdiciona(lXML, "email", Texto(tblMovimento.Fields("ForcliEmail")), TagTipo.Texto_2)
                lXML &= "</toma>"
            End If

            ' The service: its place, the branch's codes and the items' descriptions.
            lEtapa = "Serviço"
            ' Items are read in Item order, which fixes the order of the joined descriptions.
            tblItens.Open("SELECT Descricao, TotalItem, AliqISSQN, CSTpis, basepis, PercPIS, ValorPIS, BaseCofins, PercCOFINS, ValorCOFINS FROM MovimentoItem WHERE ItemControle = " & lControle & " ORDER BY Item", fDB, True, 0, 10, 0, "")
            Dim lDescricao As String = "", lCST As String = ""
            Dim lServico, lAliqISS, lBasePis, lAliqPis, lPis, lAliqCofins, lCofins As Decimal
            Do Until tblItens.EOF
                ' Descriptions are joined with " / "; e.g. items "Consulting" and "Training" give
                ' "Consulting / Training".
                lDescricao &= If(lDescricao = "", "", " / ") & Trim(fCommander.ValNull(tblItens.Fields("Descricao"), ""))
                lServico += CDec(fCommander.ValNull(tblItens.Fields("TotalItem"), "**"))
                ' Rates take the highest value among the items while amounts are summed; e.g.
                ' items with ISS rates 2 and 5 and totals 100 and 50 give pAliq 5 and vServ 150.
                lAliqISS = Math.Max(lAliqISS, CDec(fCommander.ValNull(tblItens.Fields("AliqISSQN"), "**")))
                ' The CST is that of the first item with a non-blank CSTpis; later items' codes
                ' are not compared with it.
                If lCST = "" Then lCST = Trim(fCommander.ValNull(tblItens.Fields("CSTpis"), ""))
                lBasePis += CDec(fCommander.ValNull(tblItens.Fields("basepis"), "**"))
                lAliqPis = Math.Max(lAliqPis, CDec(fCommander.ValNull(tblItens.Fields("PercPIS"), "**")))
                lPis += CDec(fCommander.ValNull(tblItens.Fields("ValorPIS"), "**"))
                lAliqCofins = Math.Max(lAliqCofins, CDec(fCommander.ValNull(tblItens.Fields("PercCOFINS"), "**")))
                lCofins += CDec(fCommander.ValNull(tblItens.Fields("ValorCOFINS"), "**"))
                tblItens.MoveNext()
            Loop
            lXML &= "<serv><locPrest>"
            ' With no place of service joined, PrestacaoIBGE is null and the branch's own city
            ' code is used.
            TagAdiciona(lXML, "cLocPrestacao", fCommander.ValNull(tblMovimento.Fields("PrestacaoIBGE"), lCidadeIBGE), TagTipo.Texto_2)
            lXML &= "</locPrest><cServ>"
            TagAdiciona(lXML, "cTribNac", Texto(bytblFilial.Fields("NFSECodigoTributacaoNacional")), TagTipo.Texto_2)
            TagAdiciona(lXML, "cTribMun", Texto(bytblFilial.Fields("CodigoServico")), TagTipo.Texto_2)
            ' The description is cut to 2000 characters before escaping, so the escaped text can
            ' be longer than 2000 when it contains special characters.
            TagAdiciona(lXML, "xDescServ", SecurityElement.Escape(Left(lDescricao, 2000)), TagTipo.Texto_2)
            TagAdiciona(lXML, "cNBS", Texto(bytblFilial.Fields("NBS")), TagTipo.Texto_2)
            lXML &= "</cServ>"
            Dim lTextos As String = CarregarTextos(lControle)
            ' An empty result from CarregarTextos leaves out infoCompl entirely.
            If lTextos <> "" Then
                lXML &= "<infoCompl>"
                TagAdiciona(lXML, "xInfComp", SecurityElement.Escape(Left(lTextos, 2000)), TagTipo.Texto_2)
                lXML &= "</infoCompl>"
            End If
            lXML &= "</serv>"

            ' Values: the service total, the unconditional discount, ISSQN at the items' rate,
            ' PIS/COFINS of the items with the retention code of the movement, and the branch's
            ' approximate tax percentages.
            lEtapa = "Valores"
            lXML &= "<valores><vServPrest>"
            TagAdiciona(lXML, "vServ", lServico)
            lXML &= "</vServPrest>"
            ' The discount group is written only for a positive ValorDesconto; zero or null leaves
            ' it out.
            If CDec(fCommander.ValNull(tblMovimento.Fields("ValorDesconto"), "**")) > 0 Then
                lXML &= "<vDescCondIncond>"
                TagAdiciona(lXML, "vDescIncond", tblMovimento.Fields("ValorDesconto"))
                lXML &= "</vDescCondIncond>"
            End If
            lXML &= "<trib><tribMun>"
            TagAdiciona(lXML, "tribISSQN", "1", TagTipo.Texto_2)
            ' pAliq is omitted when no item carries an ISS rate, since the running maximum then
            ' stays at 0.
            If lAliqISS > 0 Then TagAdiciona(lXML, "pAliq", lAliqISS)
            TagAdiciona(lXML, "tpRetISSQN", "1", TagTipo.Texto_2)
            lXML &= "</tribMun>"
            Dim lCodigoRetencao As Byte, lValorRetencao As Double
            ' The retention code set by RetornaRentecao decides both tpRetPisCofins and whether
            ' vRetCSLL is added.
            RetornaRentecao(tblMovimento, lCodigoRetencao, lValorRetencao)
            ' No item with a CST means no tribFed group at all, so neither PIS/COFINS nor the CSLL
            ' retention is sent.
            If lCST <> "" Then
                lXML &= "<tribFed><piscofins>"
                TagAdiciona(lXML, "CST", lCST, TagTipo.Texto_2)
                ' Base, rates and values are written only when the summed base is positive;
                ' otherwise just the CST and retention type go out.
                If lBasePis > 0 Then
                    TagAdiciona(lXML, "vBCPisCofins", lBasePis)
                    TagAdiciona(lXML, "pAliqPis", lAliqPis)
                    TagAdiciona(lXML, "pAliqCofins", lAliqCofins)
                    TagAdiciona(lXML, "vPis", lPis)
                    TagAdiciona(lXML, "vCofins", lCofins)
                End If
                TagAdiciona(lXML, "tpRetPisCofins", lCodigoRetencao, TagTipo.Texto_2)
                lXML &= "</piscofins>"
                ' Retention codes 3, 7, 8 and 9 add vRetCSLL from the movement's TotalCSLL; any
                ' other code sends no CSLL value.
                If lCodigoRetencao = 3 Or lCodigoRetencao = 7 Or lCodigoRetencao = 8 Or lCodigoRetencao = 9 Then TagAdiciona(lXML, "vRetCSLL", tblMovimento.Fields("TotalCSLL"))
                lXML &= "</tribFed>"
            End If
            lXML &= "<totTrib><pTotTrib>"
            TagAdiciona(lXML, "pTotTribFed", fCommander.ValNull(bytblFilial.Fields("NFSeTribFederal"), "**"))
            TagAdiciona(lXML, "pTotTribEst", fCommander.ValNull(bytblFilial.Fields("NFSeTribEstadual"), "**"))
            TagAdiciona(lXML, "pTotTribMun", fCommander.ValNull(bytblFilial.Fields("NFSeTribMunicipal"), "**"))
            lXML &= "</pTotTrib></totTrib></trib></valores>"

            ' Layout 1.01 carries the IBS/CBS group of the tax reform when the items have its CST.
            If bytblFilial.Fields("VersaoNFSe") = "1.01" Then
                Dim lRT As String = ""
                MontarValoresRT(lControle, lRT)
                ' The group is skipped when MontarValoresRT leaves lRT empty or writes an empty
                ' CST element, so items without an IBS/CBS CST produce no reform group.
                If lRT <> "" AndAlso InStr(lRT, "<CST></CST>") = 0 Then
                    ' indFinal is 1 only for an 11-digit taker document; a 14-digit one or no
                    ' taker (length 0) gives 0.
                    lXML &= "<IBSCBS><finNFSe>0</finNFSe><indFinal>" & If(lTomador.Length = 11, 1, 0) & "</indFinal><indDest>0</indDest>" & lRT & "</IBSCBS>"
                End If
            End If
            lXML &= "</infDPS></DPS>"

            lEtapa = "Assinatura"
            Dim lDPS As New XmlDocument
            ' LoadXml parses the concatenated text, so any unescaped character makes it throw here
            ' and the error is reported under "Assinatura".
            lDPS.LoadXml(lXML)
            geraAssinaturaDigitalXML(lDPS, lId, bytblFilial)

            lEtapa = "Gravando XML"
            ' Any NFE row already stored for this Controle is deleted first, so a regenerated DPS
            ' replaces the old one instead of adding a second row.
            fCommander.Exclusao("NFE", " where controle = " & lControle, fDB, "NFE")
            ' tblAux is reused as a column list; Clear empties it before each statement so columns
            ' from the previous statement do not carry over.
            tblAux.Clear()
            tblAux.Add("Controle", lControle, Recordset.TP.Inteiro)
            tblAux.Add("XML", lDPS.OuterXml, Recordset.TP.Texto)
            fCommander.AtribuirDataOperador(tblAux)
            ' The signed document is stored, signature included, as OuterXml.
            fDB.Execute("INSERT INTO NFE.dbo.NFE " & tblAux.Insert(False))

            tblAux.Clear()
            tblAux.Add("RPS", lNumero, Recordset.TP.Inteiro)
            tblAux.Add("SerieNFE", lSerie, Recordset.TP.Texto)
            tblAux.Add("Versao", bytblFilial.Fields("VersaoNFSe"), Recordset.TP.Texto)
            tblAux.Add("NFSeLayout", 8, Recordset.TP.Inteiro)
            fCommander.AtribuirDataOperador(tblAux)
            ' Writing RPS and SerieNFE back means a later call for this row reads them first and
            ' rebuilds the same DPS number and series.
            fDB.Execute("UPDATE MovimentoNFE " & tblAux.Update(False) & " WHERE Controle = " & lControle)
            ' On success the result is just the number as text, e.g. "123", which never begins
            ' with the error prefix.
            Return CStr(lNumero)
        Catch ex As Exception
            ' lEtapa names the last stage reached, e.g. "Erro gerando NFS-e: Valores - ..." when a
            ' value conversion throws.
            Return "Erro gerando NFS-e: " & lEtapa & " - " & ex.Message
        End Try
    End Function

    ''' <summary>Text of a field for the XML: trimmed, with XML's special characters escaped.</summary>
    Private Function Texto(byValor As Object) As String
        Return SecurityElement.Escape(Trim(fCommander.ValNull(byValor, "")))
    End Function

    ''' <summary>
    ''' Registers the cancellation event (e101101) of each authorised NFS-e of the branch with
    ''' StatusCancelar 1. A registered event sets StatusCancelar 3, keeps the request in cancNFe and
    ''' the authority's event in XMLDistribuicaoCancelamento and queues the DANFSE again (DANFE 1);
    ''' a refusal is recorded with StatusCancelar 2.
    ''' </summary>
    Private Sub CancelarNFSe(bytblFilial As Recordset)
        Dim tblNFSe As New Recordset
        Dim tblGrava As New Recordset

        ' fRestricao is appended to the SQL as it stands, after the branch filter.
        tblNFSe.Open("SELECT Controle, Chave, Ambiente, MotivoCancelar FROM MovimentoNFE WHERE Servico = 1 AND StatusCancelar = 1 AND FilialNFE = " & bytblFilial.Fields("Codigo") & fRestricao, fDB, True, 0, 10, 0, "")
        Do Until tblNFSe.EOF
            Dim lControle As Long = CLng(tblNFSe.Fields("Controle"))
            Dim lChave As String = fCommander.ValNull(tblNFSe.Fields("Chave"), "")
            Dim lEtapa As String = "Montando evento"
            Try
                ' The Id is "PRE", then the access key, then the event code 101101, which matches
                ' the e101101 element below.
                Dim lId As String = "PRE" & lChave & "101101"
                Dim lDocumento As String = fCommander.TrataMascaraDocumento(bytblFilial.Fields("Documento").ToString)
                Dim lAutor As String = If(fCommander.ValNull(bytblFilial.Fields("TipoDocumento"), "**") = 2, "CPFAutor", "CNPJAutor")
                Dim lEvento As New XmlDocument
                ' The reason is escaped through Texto; the key, document and environment are
                ' inserted as they are, and dhEvento comes from the current clock with its offset.
                lEvento.LoadXml("<pedRegEvento xmlns=""" & xmlNameSpace & """ versao=""" & bytblFilial.Fields("VersaoNFSe") & """><infPedReg Id=""" & lId & """>" &
                                "<tpAmb>" & tblNFSe.Fields("Ambiente") & "</tpAmb><verAplic>1.00</verAplic><dhEvento>" & Now.ToString("yyyy-MM-ddTHH:mm:sszzz") & "</dhEvento>" &
                                "<" & lAutor & ">" & lDocumento & "</" & lAutor & "><chNFSe>" & lChave & "</chNFSe>" &
                                "<e101101><xDesc>Cancelamento de NFS-e</xDesc><cMotivo>1</cMotivo><xMotivo>" & Texto(tblNFSe.Fields("MotivoCancelar")) & "</xMotivo></e101101>" &
                                "</infPedReg></pedRegEvento>")
                lEtapa = "Assinatura"
                geraAssinaturaDigitalXML(lEvento, lId, bytblFilial)

                lEtapa = "Obtendo certificado"
                Dim lCertificado = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))
                ' MoveNext must come before Continue Do, because Continue skips the MoveNext at
                ' the end of the loop and the same row would otherwise be read again forever.
                If lCertificado.NotAfter < Now Then
                    Imprime("CERTIFICADO VENCEU EM [" & lCertificado.NotAfter.ToString & "].", lControle, Imprime_Modo.LogMensagemStatusCancelar, 0, 2)
                    tblNFSe.MoveNext()
                    Continue Do
                End If

                lEtapa = "Envio/Retorno"
                Dim lURL As String = ""
                ' GetURL is asked for link kind 3 in the row's environment; the link's
                ' {chaveAcesso} placeholder is then replaced with the key.
                GetURL(3, lURL, tblNFSe.Fields("Ambiente"))
                ' The signed event goes out gzipped and in Base64 inside the JSON body, as
                ' Compactar produces it.
                Dim lEnvio As New EnvioEvento With {.pedidoRegistroEventoXmlGZipB64 = Compactar(lEvento.OuterXml)}
                Dim lCliente As New RestClient(lURL.Replace("{chaveAcesso}", lChave))
                Dim lPedido As New RestRequest(Method.POST)
                ' The branch certificate is attached as the TLS client certificate, authenticating
                ' the request as well as signing the event.
                lCliente.ClientCertificates = New X509Certificates.X509CertificateCollection From {lCertificado}
                lPedido.AddParameter("application/json; charset=utf-8", JsonConvert.SerializeObject(lEnvio), ParameterType.RequestBody)
                ' RestSharp's Execute does not throw on an HTTP error status, so failures are told
                ' apart by StatusCode below.
                Dim lResposta = lCliente.Execute(lPedido)

                lEtapa = "Processando retorno"
                ' Only 201 counts as registered; every other status, including other 2xx codes,
                ' goes to the error branch.
                If lResposta.StatusCode = 201 Then
                    Dim lRetorno = JsonConvert.DeserializeObject(Of RetornoEvento)(lResposta.Content)
                    tblGrava.Clear()
                    tblGrava.Add("cancNFe", lEvento.OuterXml, Recordset.TP.Texto)
                    ' The authority's event arrives gzipped in Base64 and is stored after
                    ' unzipping.
                    tblGrava.Add("XMLDistribuicaoCancelamento", NFeDistDFe.Unzip(lRetorno.eventoXmlGZipB64), Recordset.TP.Texto)
                    fCommander.AtribuirDataOperador(tblGrava)
                    fDB.Execute("UPDATE NFE.dbo.NFE " & tblGrava.Update(False) & " WHERE Controle = " & lControle)

                    tblGrava.Clear()
                    tblGrava.Add("DataReciboCancelar", lRetorno.dataHoraProcessamento, Recordset.TP.DataHora)
                    tblGrava.Add("DANFE", 1, Recordset.TP.Inteiro)
                    fCommander.AtribuirDataOperador(tblGrava)
                    fDB.Execute("UPDATE MovimentoNFe " & tblGrava.Update(False) & " WHERE Controle = " & lControle)
                    Imprime("NFSe cancelada na SEFAZ. Chave: " & lChave, lControle, Imprime_Modo.LogMensagemStatusCancelar, 3, 3)
                Else
                    ' A refusal lists its errors under "erro"; 500/503 and the like have no list.
                    Dim lMensagem As String = "Erro cancelando NFS-e: " & CInt(lResposta.StatusCode) & " - " & lResposta.StatusDescription
                    Dim lRetorno As RetornoEvento = Nothing
                    ' A body that is not JSON, such as an HTML error page, leaves lRetorno as
                    ' Nothing and the message keeps only the status code and description.
                    Try
                        lRetorno = JsonConvert.DeserializeObject(Of RetornoEvento)(lResposta.Content)
                    Catch
                    End Try
                    If lRetorno?.erro IsNot Nothing Then
                        For Each lErro In lRetorno.erro
                            lMensagem &= vbCrLf & "Codigo: " & lErro.Codigo & " - Mensagem: " & lErro.Descricao & If(Trim(lErro.Complemento) <> "", " " & lErro.Complemento, "")
                        Next
                    End If
                    Imprime(lMensagem, lControle, Imprime_Modo.LogMensagemStatusCancelar, 0, 2)
                End If
            Catch ex As Exception
                ' A failure on one row is logged for that row alone and the loop goes on to the
                ' next.
                Imprime("Erro CancelarNFSe: " & lEtapa & " - " & ex.Message, lControle, Imprime_Modo.LogMensagemStatusCancelar, 0, 2)
            End Try
            tblNFSe.MoveNext()
        Loop
    End Sub

    ''' <summary>Base64 of the UTF-8 text gzipped, as the national API takes its XML.</summary>
    Private Shared Function Compactar(byTexto As String) As String
        ' UTF-8 bytes are compressed, so the text is decoded as UTF-8 once it is unzipped on the
        ' other side.
        Dim lBytes As Byte() = Encoding.UTF8.GetBytes(byTexto)
        Using lMemoria As New IO.MemoryStream
            ' leaveOpen is True so lMemoria is still readable after the GZip stream's disposal has
            ' flushed the last compressed block; reading it before that would give truncated data.
            Using lZip As New IO.Compression.GZipStream(lMemoria, IO.Compression.CompressionMode.Compress, True)
                lZip.Write(lBytes, 0, lBytes.Length)
            End Using
            Return Convert.ToBase64String(lMemoria.ToArray())
        End Using
    End Function

End Class

''' <summary>
''' RSA PKCS#1 v1.5 over SHA-256 for SignedXml, registered under the XML-DSig rsa-sha256 URI by the
''' NFS-e signers: the RSA key, the SHA-256 digest and the PKCS#1 formatters set to SHA-256.
''' </summary>
Public Class RSAPKCS1SHA256SignatureDescription
    Inherits SignatureDescription

    Public Sub New()
        ' These properties hold type names, not instances; SignedXml creates the key and digest
        ' objects from them.
        KeyAlgorithm = GetType(RSACryptoServiceProvider).FullName
        DigestAlgorithm = GetType(SHA256Managed).FullName
        FormatterAlgorithm = GetType(RSAPKCS1SignatureFormatter).FullName
        DeformatterAlgorithm = GetType(RSAPKCS1SignatureDeformatter).FullName
    End Sub

    Public Overrides Function CreateFormatter(byChave As AsymmetricAlgorithm) As AsymmetricSignatureFormatter
        Dim lFormatador As New RSAPKCS1SignatureFormatter(byChave)
        ' Setting SHA256 makes the formatter encode the DigestInfo for a 32-byte SHA-256 hash,
        ' matching DigestAlgorithm.
        lFormatador.SetHashAlgorithm("SHA256")
        Return lFormatador
    End Function

    Public Overrides Function CreateDeformatter(byChave As AsymmetricAlgorithm) As AsymmetricSignatureDeformatter
        Dim lVerificador As New RSAPKCS1SignatureDeformatter(byChave)
        ' The verifier uses the same hash, so signatures made by CreateFormatter verify with
        ' CreateDeformatter.
        lVerificador.SetHashAlgorithm("SHA256")
        Return lVerificador
    End Function

End Class
