' Builds the XML fragment with the selective-tax (IS) and IBS/CBS groups for one invoice item,
' identified by its Controle value. A single wide query loads the item's tax rows into rsGetData,
' using one OUTER APPLY per tax. Branches driven by that row's flags then run small follow-up
' queries through rsGetTrib, which is reopened each time, to fetch monophasic and deferral values.
' All output goes into one string buffer in a fixed order: the optional IS group, then an optional
' IBSCBS block holding either gIBSCBSMono or gIBSCBS, followed by gTransfCred and gEstornoCred.
' Option Compare Text makes the string comparisons against "" and "-1" case-insensitive.
Option Compare Text

Imports CentralDranolix.Net

Partial Public Class NFE

    ''' <summary>
    ''' byUTrib and byQtrib feed only the IS group. byNFePerdaEstoque forces gEstornoCred. Any
    ''' nonzero byCompraGovernamental forces every gRed group, and a positive one also adds
    ''' gTribCompraGov. The result is an empty string when the item has neither an IS CST nor an
    ''' IBS/CBS row.
    ''' </summary>
    Public Function IS_IBS_CBS_Item(ByVal byControle As Double, ByVal byUTrib As String, ByVal byQtrib As String, Optional ByVal byNFePerdaEstoque As Boolean = False, Optional ByVal byCompraGovernamental As Integer = 0) As String
        ' Every group is appended to this buffer, either by direct concatenation or through
        ' TagAdiciona, which receives it. The order of the appends is the element order in the
        ' result.
        Dim l_xmlTexto As String = ""

        ' Holds the single row of the wide query and is read from start to end of the method.
        Dim rsGetData As New Recordset 'CentralDranolix.Net.Recordset
        ' Reopened for each follow-up query, so its fields are valid only until the next Open
        ' call.
        Dim rsGetTrib As New Recordset

        Dim l_Sql As String

        ' These sum the IBS and CBS amounts of every monophasic subgroup written. They are emitted
        ' once, after the last subgroup, as vTotIBSMonoItem and vTotCBSMonoItem.
        Dim lTotIBSMonoItem As Decimal = 0
        Dim lTotCBSMonoItem As Decimal = 0

        '/***************************************** DADOS de IS *******************************************/
        l_Sql = "SELECT"
        ' Each alias carries a tax prefix because all four applies read the same
        ' MovimentoItemTributo columns. The code below reads values only through these aliases.
        l_Sql = l_Sql & " TribIS.CST AS ISCST, TribIS.cClassTrib AS IScClassTrib, TribIS.vBC AS ISvBC, TribIS.pAliq AS ISpAliq, TribIS.pAliqUnidade AS ISpAliqUnidade, TribIS.vTributo AS ISvTributo,"
        l_Sql = l_Sql & " CBS.CST AS CBSCST, CBS.cClassTrib AS CBScClassTrib, CBS.vBC AS CBSvBC, CBS.pAliq AS CBSpAliq, CBS.pRed AS CBSpRed, CBS.pAliqEfet AS CBSpAliqEfet, CBS.vTributo AS CBSvTributo,"
        ' ind_gIBSCBS comes from the CST of the CBS row, so the CBS row decides whether the IBSCBS
        ' block opens, unless a CSTDevol row exists.
        l_Sql = l_Sql & " CBS.ind_gDif AS ICBSind_gDif, CBS.ind_gIBSCBS AS ind_gIBSCBS,"
        l_Sql = l_Sql & " IBSUF.pAliq AS IBSUFpAliq, IBSUF.vTributo AS IBSUFvTributo, IBSUF.pRed AS IBSUFpRed, IBSUF.pAliqEfet AS IBSUFpAliqEfet, IBSUF.ind_gDif AS IBSUFind_gDif,"
        l_Sql = l_Sql & " IBSMun.pAliq AS IBSMunpAliq, IBSMun.vTributo AS IBSMunvTributo, IBSMun.pRed AS IBSMunpRed, IBSMun.pAliqEfet AS IBSMunpAliqEfet, IBSMun.ind_gDif AS IBSMunind_gDif,"
        ' These flags come from the classification table joined through the CBS row's cClassTrib.
        ' They are NULL when the item has no CBS row or its cClassTrib has no match.
        l_Sql = l_Sql & " CBS.indMono, CBS.indMonoDif, CBS.indMonoRet, CBS.indMonoReten, CBS.ind_gTribRegular, CBS.indEstornoCred, "
        l_Sql = l_Sql & " CSTDevol.CST CSTDevol_CST, CSTDevol.cClassTrib CSTDevol_cClassTrib, CSTDevol.ind_gIBSCBS CSTDevolind_gIBSCBS, TransfCred.vTrib_CBS_TransfCred, TransfCred.vTrib_IBS_TransfCred, TransfCred.ind_gTransfCred"
        l_Sql = l_Sql & " FROM MovimentoItem"
        ' With the INNER JOIN, an item whose product code has no Produto row yields no row at all.
        l_Sql = l_Sql & " INNER JOIN Produto ON MovimentoItem.Produto = Produto.Codigo"
        ' OUTER APPLY keeps the item row even when the item has no row for that tax; all of that
        ' tax's columns are then NULL. That is why every read below goes through ValNull with a
        ' default. Only the first result row is read, so each tax is expected to have at most one
        ' row per item, since extra rows would multiply the result.
        l_Sql = l_Sql & " OUTER APPLY ("
        l_Sql = l_Sql & "  SELECT MovimentoItemTributo.*, TabelaCST_IBS_CBS.ind_gDif"
        l_Sql = l_Sql & "  FROM MovimentoItemTributo"
        l_Sql = l_Sql & "  INNER JOIN TabelaCST_IBS_CBS ON MovimentoItemTributo.CST = TabelaCST_IBS_CBS.Codigo"
        l_Sql = l_Sql & "  WHERE MovimentoItemTributo.ControleDoItem = MovimentoItem.Controle"
        l_Sql = l_Sql & "  AND MovimentoItemTributo.Tributo = 'IS'"
        l_Sql = l_Sql & ") AS TribIS"
        l_Sql = l_Sql & " OUTER APPLY ("
        l_Sql = l_Sql & "  SELECT MovimentoItemTributo.*, TabelaCST_IBS_CBS.ind_gIBSCBS, TabelaCST_IBS_CBS.ind_gDif, TabelaClassTribImposto.indMono, TabelaClassTribImposto.indMonoDif, TabelaClassTribImposto.indMonoRet, TabelaClassTribImposto.indMonoReten, TabelaClassTribImposto.ind_gTribRegular, TabelaClassTribImposto.indEstornoCred"
        l_Sql = l_Sql & "  FROM MovimentoItemTributo"
        l_Sql = l_Sql & "  INNER JOIN TabelaCST_IBS_CBS ON MovimentoItemTributo.CST = TabelaCST_IBS_CBS.Codigo"
        l_Sql = l_Sql & "  INNER JOIN TabelaClassTribImposto ON MovimentoItemTributo.cClassTrib = TabelaClassTribImposto.Codigo"
        l_Sql = l_Sql & "  WHERE MovimentoItemTributo.ControleDoItem = MovimentoItem.Controle"
        l_Sql = l_Sql & "  AND MovimentoItemTributo.Tributo = 'CBS'"
        l_Sql = l_Sql & ") AS CBS"
        l_Sql = l_Sql & " OUTER APPLY ("
        l_Sql = l_Sql & "  SELECT MovimentoItemTributo.*, TabelaCST_IBS_CBS.ind_gDif"
        l_Sql = l_Sql & "  FROM MovimentoItemTributo"
        l_Sql = l_Sql & "  INNER JOIN TabelaCST_IBS_CBS ON MovimentoItemTributo.CST = TabelaCST_IBS_CBS.Codigo"
        l_Sql = l_Sql & "  WHERE MovimentoItemTributo.ControleDoItem = MovimentoItem.Controle"
        l_Sql = l_Sql & "  AND MovimentoItemTributo.Tributo = 'IBSUF'"
        l_Sql = l_Sql & ") AS IBSUF"
        l_Sql = l_Sql & " OUTER APPLY ("
        l_Sql = l_Sql & "  SELECT MovimentoItemTributo.*, TabelaCST_IBS_CBS.ind_gDif"
        l_Sql = l_Sql & "  FROM MovimentoItemTributo"
        l_Sql = l_Sql & "  INNER JOIN TabelaCST_IBS_CBS ON MovimentoItemTributo.CST = TabelaCST_IBS_CBS.Codigo"
        l_Sql = l_Sql & "  WHERE MovimentoItemTributo.ControleDoItem = MovimentoItem.Controle"
        l_Sql = l_Sql & "  AND MovimentoItemTributo.Tributo = 'IBSMun'"
        l_Sql = l_Sql & ") AS IBSMun"
        l_Sql = l_Sql & " OUTER APPLY ("   'Verifica o CST e cClassTrib que está no ItemTributo para os campos gRed da NFe, gIBSCBS
        ' When a row with a blank Tributo exists, its CST and cClassTrib replace the CBS ones in
        ' the CST and cClassTrib tags. Its ind_gIBSCBS can open the IBSCBS block on its own.
        l_Sql = l_Sql & "  SELECT MovimentoItemTributo.CST, MovimentoItemTributo.cClassTrib, TabelaCST_IBS_CBS.ind_gIBSCBS"
        l_Sql = l_Sql & "  FROM MovimentoItemTributo"
        l_Sql = l_Sql & "  INNER JOIN TabelaCST_IBS_CBS ON MovimentoItemTributo.CST = TabelaCST_IBS_CBS.Codigo"
        l_Sql = l_Sql & "  WHERE MovimentoItemTributo.ControleDoItem = MovimentoItem.Controle"
        l_Sql = l_Sql & "  AND MovimentoItemTributo.Tributo = ''"
        l_Sql = l_Sql & ") AS CSTDevol"
        l_Sql = l_Sql & " OUTER APPLY ("  ' Verifica no ItemTributo, pela TabelaItemTributoDireito, conceito de Nota de importação fiscal ou Conceito de saidas isentas, nao tributadas ou com suspensão de IPI
        ' Adds up vTributo over the item's rows whose CST allows credit transfer: CBS rows go into
        ' one sum, and every tax whose name starts with IBS (IBSUF and IBSMun) into the other.
        ' Example: CBS 10.00, IBSUF 3.00, IBSMun 2.00 give vTrib_CBS_TransfCred 10.00 and
        ' vTrib_IBS_TransfCred 5.00.
        l_Sql = l_Sql & "  SELECT SUM(CASE WHEN MovimentoItemTributo.Tributo = 'CBS' THEN vTributo ELSE 0 END) vTrib_CBS_TransfCred, SUM(CASE WHEN LEFT(MovimentoItemTributo.Tributo, 3) = 'IBS' THEN vTributo ELSE 0 END) vTrib_IBS_TransfCred,"
        l_Sql = l_Sql & "  ind_gTransfCred"
        l_Sql = l_Sql & "  FROM MovimentoItemTributo"
        l_Sql = l_Sql & "  INNER JOIN TabelaCST_IBS_CBS ON MovimentoItemTributo.CST = TabelaCST_IBS_CBS.Codigo "
        l_Sql = l_Sql & "  WHERE MovimentoItemTributo.ControleDoItem = MovimentoItem.Controle"
        l_Sql = l_Sql & "  AND TabelaCST_IBS_CBS.ind_gTransfCred = 1"
        ' The WHERE fixes ind_gTransfCred to 1, so grouping by it yields one row when any
        ' qualifying row exists. Otherwise it yields none, leaving all three TransfCred columns
        ' NULL.
        l_Sql = l_Sql & "  GROUP BY ind_gTransfCred"
        l_Sql = l_Sql & ") AS TransfCred"
        ' byControle is placed into the text in its Double string form. The same value filters
        ' every follow-up query, so all of them address the same item.
        l_Sql = l_Sql & " WHERE MovimentoItem.Controle = " & byControle

        rsGetData.Open(l_Sql, dbNFE, True, 0, 10, 0, "")

        ' The selective tax is added to IBS/CBS: an item with an IS CST gets the <IS> group, and
        ' then the <IBSCBS> block as any other item.
        If fCommander.ValNull(rsGetData.Fields("ISCST"), "") <> "" Then 'CST de IS preenchido, monta o TAG <IS>
            l_xmlTexto = l_xmlTexto & "<IS>"
            ' Throughout the method, the last TagAdiciona argument is 2 for amounts and 4 for most
            ' rates and quantities. uTrib and qTrib come from the caller rather than the database,
            ' and the qTrib string is written as a decimal.
            TagAdiciona(l_xmlTexto, "CSTIS", rsGetData.Fields("ISCST"), TagTipo.Texto_2, "", 2)
            TagAdiciona(l_xmlTexto, "cClassTribIS", rsGetData.Fields("IScClassTrib"), TagTipo.Texto_2, "", 2)
            TagAdiciona(l_xmlTexto, "vBCIS", rsGetData.Fields("ISvBC"), TagTipo.Decimal_0, "", 2)
            TagAdiciona(l_xmlTexto, "pIS", rsGetData.Fields("ISpAliq"), TagTipo.Decimal_0, "", 4)
            TagAdiciona(l_xmlTexto, "pISEspec", rsGetData.Fields("ISpAliqUnidade"), TagTipo.Decimal_0, "", 4)
            TagAdiciona(l_xmlTexto, "uTrib", byUTrib, TagTipo.Texto_2, "", 2)
            TagAdiciona(l_xmlTexto, "qTrib", byQtrib, TagTipo.Decimal_0, "", 4)
            TagAdiciona(l_xmlTexto, "vIS", rsGetData.Fields("ISvTributo"), TagTipo.Decimal_0, "", 2)
            l_xmlTexto = l_xmlTexto & "</IS>"
        End If
        ' A NULL flag becomes "-1", so the block opens when the CBS row or the CSTDevol row exists
        ' with a value other than -1; a stored 0 still opens it. When neither qualifies, only the
        ' IS group, if any, is returned.
        If (DranolixHelpers.ValNull(rsGetData.Fields("ind_gIBSCBS"), "-1") <> "-1") Or (DranolixHelpers.ValNull(rsGetData.Fields("CSTDevolind_gIBSCBS"), "-1") <> "-1") Then 'CSTs de IBS e CSTDevol diferentes de -1, montam TAG <IBSCBS>
            l_xmlTexto = l_xmlTexto & "<IBSCBS>"

            'as tags CST e CP
            'Se na seleção VDBL: cst_NaoPreencha - Se cst_NaoPreencha = 1, os campos CST e clsfTrib referem-se a devoluções. Os tributos são recolhidos e devem ser apresentados os seus valores no XML.
            If DranolixHelpers.ValNull(rsGetData.Fields("CSTDevol_CST"), "") <> "" Then 'Se CST de Devolução foi informado
                TagAdiciona(l_xmlTexto, "CST", fCommander.ValNull(rsGetData.Fields("CSTDevol_CST"), ""), TagTipo.Texto_2, "", 2)
                TagAdiciona(l_xmlTexto, "cClassTrib", fCommander.ValNull(rsGetData.Fields("CSTDevol_cClassTrib"), ""), TagTipo.Texto_2, "", 2)
            Else 'Se CST de Devolução não foi informado, usa o CST e ClassificacaoTributaria de CBS
                TagAdiciona(l_xmlTexto, "CST", fCommander.ValNull(rsGetData.Fields("CBSCST"), ""), TagTipo.Texto_2, "", 2)
                TagAdiciona(l_xmlTexto, "cClassTrib", fCommander.ValNull(rsGetData.Fields("CBScClassTrib"), ""), TagTipo.Texto_2, "", 2)
            End If

            'BLOCO HEADER do gIBSCBSMono se indMono, indMonoDif, indMonoRet, indMonoReten for = 1
            If fCommander.ValNull(rsGetData.Fields("indMono"), "**") = 1 Or fCommander.ValNull(rsGetData.Fields("indMonoReten"), "**") = 1 Or fCommander.ValNull(rsGetData.Fields("indMonoRet"), "**") = 1 Or fCommander.ValNull(rsGetData.Fields("indMonoDif"), "**") = 1 Then
                l_xmlTexto = l_xmlTexto & "<gIBSCBSMono>"

                'BLOCO QUE DEVE APARECER 1 VEZ
                'O GRUPO gMonoPadrao SÓ APARECE SE indMono = 1
                'O GRUPO gMonoReten SÓ APARECE SE indMonoReten = 1
                'O GRUPO gMonoRet SÓ APARECE SE indMonoRet = 1
                'O GRUPO gMonoDif SÓ APARECE SE indMonoDif = 1
                '- cada grupo aparece 1 vez, mas depende de ter cst de monofásica no item de imposto
                '- cada cst de monofásica pode aparecer com valor ou pode não aparecer. Mesmo se apareceu valor ou não, calcula o valor um vTotIBSMono e um vTotCBSMono

                'Se indMono
                If fCommander.ValNull(rsGetData.Fields("indMono"), "**") = 1 Then
                    ' Each monophasic subquery reads rows whose CampoNome names the subgroup and
                    ' whose Tributo is 'CBS' or 'IBS'. It does not read IBSUF or IBSMun here. The
                    ' base quantity qBCMono is taken from the CBS row's vBC.
                    l_Sql = "SELECT CBS.vBC AS CBSvBC, CBS.pAliq AS CBSpAliq, CBS.vTributo AS CBSvTributo, IBS.vBC AS IBSvBC, IBS.pAliq AS IBSpAliq, IBS.vTributo AS IBSvTributo"
                    l_Sql = l_Sql & " FROM MovimentoItem"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT vBC, pAliq, vTributo FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'gIBSCBSMono.gMonoPadrao' AND Tributo = 'CBS') AS CBS"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT vBC, pAliq, vTributo FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'gIBSCBSMono.gMonoPadrao' AND Tributo = 'IBS') AS IBS"
                    l_Sql = l_Sql & " WHERE MovimentoItem.Controle = " & byControle

                    ' Reopening rsGetTrib replaces any earlier result, so each subgroup reads only
                    ' its own values.
                    rsGetTrib.Open(l_Sql, dbNFE, True, 0, 10, 0, "")

                    l_xmlTexto = l_xmlTexto & "<gMonoPadrao>"
                    TagAdiciona(l_xmlTexto, "qBCMono", fCommander.ValNull(rsGetTrib.Fields("CBSvBC"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "adRemIBS", fCommander.ValNull(rsGetTrib.Fields("IBSpAliq"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "adRemCBS", fCommander.ValNull(rsGetTrib.Fields("CBSpAliq"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "vIBSMono", fCommander.ValNull(rsGetTrib.Fields("IBSvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "vCBSMono", fCommander.ValNull(rsGetTrib.Fields("CBSvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    l_xmlTexto = l_xmlTexto & "</gMonoPadrao>"
                    ' The running totals add the same values just written. Example: gMonoPadrao
                    ' with IBS 1.50 and gMonoReten with IBS 0.50 give vTotIBSMonoItem 2.00.
                    lTotIBSMonoItem = lTotIBSMonoItem + fCommander.ValNull(rsGetTrib.Fields("IBSvTributo"), "**")
                    lTotCBSMonoItem = lTotCBSMonoItem + fCommander.ValNull(rsGetTrib.Fields("CBSvTributo"), "**")
                End If
                'Se indMonoReten
                If fCommander.ValNull(rsGetData.Fields("indMonoReten"), "**") = 1 Then
                    l_Sql = "SELECT CBS.vBC AS CBSvBC, CBS.pAliq AS CBSpAliq, CBS.vTributo AS CBSvTributo, IBS.vBC AS IBSvBC, IBS.pAliq AS IBSpAliq, IBS.vTributo AS IBSvTributo"
                    l_Sql = l_Sql & " FROM MovimentoItem"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT vBC, pAliq, vTributo FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'gIBSCBSMono.gMonoReten' AND Tributo = 'CBS') AS CBS"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT vBC, pAliq, vTributo FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'gIBSCBSMono.gMonoReten' AND Tributo = 'IBS') AS IBS"
                    l_Sql = l_Sql & " WHERE MovimentoItem.Controle = " & byControle

                    rsGetTrib.Open(l_Sql, dbNFE, True, 0, 10, 0, "")

                    ' Here the IBS rate and amount come before the CBS pair. This differs from
                    ' gMonoPadrao, so the order of these calls fixes the element order.
                    l_xmlTexto = l_xmlTexto & "<gMonoReten>"
                    TagAdiciona(l_xmlTexto, "qBCMonoReten", fCommander.ValNull(rsGetTrib.Fields("CBSvBC"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "adRemIBSReten", fCommander.ValNull(rsGetTrib.Fields("IBSpAliq"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "vIBSMonoReten", fCommander.ValNull(rsGetTrib.Fields("IBSvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "adRemCBSReten", fCommander.ValNull(rsGetTrib.Fields("CBSpAliq"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "vCBSMonoReten", fCommander.ValNull(rsGetTrib.Fields("CBSvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    l_xmlTexto = l_xmlTexto & "</gMonoReten>"

                    lTotIBSMonoItem = lTotIBSMonoItem + fCommander.ValNull(rsGetTrib.Fields("IBSvTributo"), "**")
                    lTotCBSMonoItem = lTotCBSMonoItem + fCommander.ValNull(rsGetTrib.Fields("CBSvTributo"), "**")
                End If
                'SE indMonoRet
                If fCommander.ValNull(rsGetData.Fields("indMonoRet"), "**") = 1 Then
                    l_Sql = "SELECT CBS.vBC AS CBSvBC, CBS.pAliq AS CBSpAliq, CBS.vTributo AS CBSvTributo, IBS.vBC AS IBSvBC, IBS.pAliq AS IBSpAliq, IBS.vTributo AS IBSvTributo"
                    l_Sql = l_Sql & " FROM MovimentoItem"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT vBC, pAliq, vTributo FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'gIBSCBSMono.gMonoRet' AND Tributo = 'CBS') AS CBS"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT vBC, pAliq, vTributo FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'gIBSCBSMono.gMonoRet' AND Tributo = 'IBS') AS IBS"
                    l_Sql = l_Sql & " WHERE MovimentoItem.Controle = " & byControle

                    rsGetTrib.Open(l_Sql, dbNFE, True, 0, 10, 0, "")

                    ' Same pattern as gMonoReten, reading the rows named gIBSCBSMono.gMonoRet.
                    l_xmlTexto = l_xmlTexto & "<gMonoRet>"
                    TagAdiciona(l_xmlTexto, "qBCMonoRet", fCommander.ValNull(rsGetTrib.Fields("CBSvBC"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "adRemIBSRet", fCommander.ValNull(rsGetTrib.Fields("IBSpAliq"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "vIBSMonoRet", fCommander.ValNull(rsGetTrib.Fields("IBSvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "adRemCBSRet", fCommander.ValNull(rsGetTrib.Fields("CBSpAliq"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "vCBSMonoRet", fCommander.ValNull(rsGetTrib.Fields("CBSvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    l_xmlTexto = l_xmlTexto & "</gMonoRet>"

                    lTotIBSMonoItem = lTotIBSMonoItem + fCommander.ValNull(rsGetTrib.Fields("IBSvTributo"), "**")
                    lTotCBSMonoItem = lTotCBSMonoItem + fCommander.ValNull(rsGetTrib.Fields("CBSvTributo"), "**")
                End If
                'SE indMonoDif
                If fCommander.ValNull(rsGetData.Fields("indMonoDif"), "**") = 1 Then
                    l_Sql = "SELECT CBS.vBC AS CBSvBC, CBS.pAliq AS CBSpAliq, CBS.vTributo AS CBSvTributo, IBS.vBC AS IBSvBC, IBS.pAliq AS IBSpAliq, IBS.vTributo AS IBSvTributo"
                    l_Sql = l_Sql & " FROM MovimentoItem"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT vBC, pAliq, vTributo FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'gIBSCBSMono.gMonoDif' AND Tributo = 'CBS') AS CBS"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT vBC, pAliq, vTributo FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'gIBSCBSMono.gMonoDif' AND Tributo = 'IBS') AS IBS"
                    l_Sql = l_Sql & " WHERE MovimentoItem.Controle = " & byControle

                    rsGetTrib.Open(l_Sql, dbNFE, True, 0, 10, 0, "")

                    l_xmlTexto = l_xmlTexto & "<gMonoDif>"
                    ' In gMonoDif the stored pAliq of each tax is written as its deferral
                    ' percentage with 2 decimals, and no base quantity is written.
                    TagAdiciona(l_xmlTexto, "pDifIBS", fCommander.ValNull(rsGetTrib.Fields("IBSpAliq"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "vIBSMonoDif", fCommander.ValNull(rsGetTrib.Fields("IBSvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "pDifCBS", fCommander.ValNull(rsGetTrib.Fields("CBSpAliq"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "vCBSMonoDif", fCommander.ValNull(rsGetTrib.Fields("CBSvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    l_xmlTexto = l_xmlTexto & "</gMonoDif>"

                    lTotIBSMonoItem = lTotIBSMonoItem + fCommander.ValNull(rsGetTrib.Fields("IBSvTributo"), "**")
                    lTotCBSMonoItem = lTotCBSMonoItem + fCommander.ValNull(rsGetTrib.Fields("CBSvTributo"), "**")
                End If

                'final do bloco de chamada uma unica vez
                TagAdiciona(l_xmlTexto, "vTotIBSMonoItem", lTotIBSMonoItem, TagTipo.Decimal_0, "", 2)
                TagAdiciona(l_xmlTexto, "vTotCBSMonoItem", lTotCBSMonoItem, TagTipo.Decimal_0, "", 2)
                l_xmlTexto = l_xmlTexto & "</gIBSCBSMono>"

            ElseIf DranolixHelpers.ValNull(rsGetData.Fields("ind_gIBSCBS"), 0) = 1 Then
                'Grupo gIBSCBS aparece quando h_ind_gIBSCBS = 1  Tributação do IBS e CBS
                l_xmlTexto = l_xmlTexto & "<gIBSCBS>"

                ' A single base, taken from the CBS row, serves the whole gIBSCBS group.
                TagAdiciona(l_xmlTexto, "vBC", DranolixHelpers.ValNull(rsGetData.Fields("CBSvBC"), "**"), TagTipo.Decimal_0, "", 2)

                'Grupo gIBSUF '*** TRIBUTAÇÃO DO IBS PARA UNIÃO, ESTADOS E MUNICÍPIOS'
                l_xmlTexto = l_xmlTexto & "<gIBSUF>"
                ' Inside gIBSUF the elements follow the call order: rate, optional gDif, optional
                ' gRed, then the amount.
                TagAdiciona(l_xmlTexto, "pIBSUF", fCommander.ValNull(rsGetData.Fields("IBSUFpAliq"), "**"), TagTipo.Decimal_0, "", 4)

                'Grupo gDif (Diferimento)
                If fCommander.ValNull(rsGetData.Fields("IBSUFind_gDif"), "**") = 1 Then   'SE IBSUF_Ind_gDif = 1
                    ' Deferral values are stored as CampoValor rows named pDif and vDif under the
                    ' IBSUF tax, not as columns of the tax row.
                    l_Sql = "SELECT IBSUF_pDif.CampoValor IBSpDif, IBSUF_vDif.CampoValor IBS_vDif"
                    l_Sql = l_Sql & " FROM MovimentoItem"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT CampoValor FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'pDif' AND Tributo = 'IBSUF') AS IBSUF_pDif"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT CampoValor FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'vDif' AND Tributo = 'IBSUF') AS IBSUF_vDif"
                    l_Sql = l_Sql & " WHERE MovimentoItem.Controle = " & byControle

                    rsGetTrib.Open(l_Sql, dbNFE, True, 0, 10, 0, "")

                    ' EOF occurs only when no MovimentoItem has this Controle. Missing pDif or
                    ' vDif rows come back as NULL and are written as 0.
                    If Not rsGetTrib.EOF Then
                        l_xmlTexto = l_xmlTexto & "<gDif>"
                        TagAdiciona(l_xmlTexto, "pDif", fCommander.ValNull(rsGetTrib.Fields("IBSpDif"), 0), TagTipo.Decimal_0, "", 4)
                        TagAdiciona(l_xmlTexto, "vDif", fCommander.ValNull(rsGetTrib.Fields("IBS_vDif"), 0), TagTipo.Decimal_0, "", 2)
                        l_xmlTexto = l_xmlTexto & "</gDif>"
                    End If
                End If

                ' gRed appears when the stored reduction is above 0 or byCompraGovernamental is
                ' nonzero. A negative byCompraGovernamental therefore still produces gRed, but not
                ' gTribCompraGov, which needs a value above 0.
                If (fCommander.ValNull(rsGetData.Fields("IBSUFpRed"), "**") > 0) Or (byCompraGovernamental <> 0) Then
                    l_xmlTexto = l_xmlTexto & "<gRed>"
                    TagAdiciona(l_xmlTexto, "pRedAliq", fCommander.ValNull(rsGetData.Fields("IBSUFpRed"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "pAliqEfet", fCommander.ValNull(rsGetData.Fields("IBSUFpAliqEfet"), "**"), TagTipo.Decimal_0, "", 4)
                    l_xmlTexto = l_xmlTexto & "</gRed>"
                End If

                TagAdiciona(l_xmlTexto, "vIBSUF", fCommander.ValNull(rsGetData.Fields("IBSUFvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                l_xmlTexto = l_xmlTexto & "</gIBSUF>"

                'Grupo gIBSMun                    '*** TRIBUTAÇÃO DO IBS PARA MUNICÍPIO'
                l_xmlTexto = l_xmlTexto & "<gIBSMun>"
                ' The municipal group repeats the state layout, reading the IBSMun aliases.
                TagAdiciona(l_xmlTexto, "pIBSMun", fCommander.ValNull(rsGetData.Fields("IBSMunpAliq"), "**"), TagTipo.Decimal_0, "", 4)

                'Grupo gDif (Diferimento)
                If fCommander.ValNull(rsGetData.Fields("IBSMunind_gDif"), "**") = 1 Then   'SE IBSMun_Ind_gDif = 1
                    ' Same deferral lookup as the state group, reading the pDif and vDif rows
                    ' tagged IBSMun.
                    l_Sql = "SELECT IBSMun_pDif.CampoValor IBSMunpDif, IBSMun_vDif.CampoValor IBSMun_vDif"
                    l_Sql = l_Sql & " FROM MovimentoItem"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT CampoValor FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'pDif' AND Tributo = 'IBSMun') AS IBSMun_pDif"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT CampoValor FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'vDif' AND Tributo = 'IBSMun') AS IBSMun_vDif"
                    l_Sql = l_Sql & " WHERE MovimentoItem.Controle = " & byControle

                    rsGetTrib.Open(l_Sql, dbNFE, True, 0, 10, 0, "")

                    l_xmlTexto = l_xmlTexto & "<gDif>"
                    TagAdiciona(l_xmlTexto, "pDif", fCommander.ValNull(rsGetTrib.Fields("IBSMunpDif"), 0), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "vDif", fCommander.ValNull(rsGetTrib.Fields("IBSMun_vDif"), 0), TagTipo.Decimal_0, "", 2)
                    l_xmlTexto = l_xmlTexto & "</gDif>"
                End If

                If (fCommander.ValNull(rsGetData.Fields("IBSMunpRed"), "**") > 0) Or (byCompraGovernamental <> 0) Then
                    l_xmlTexto = l_xmlTexto & "<gRed>"
                    TagAdiciona(l_xmlTexto, "pRedAliq", fCommander.ValNull(rsGetData.Fields("IBSMunpRed"), "**"), TagTipo.Decimal_0, "", 4)
                    ' When the municipal rate is 0, pAliqEfet is written as 0 whatever is stored.
                    ' Example: pAliq 0 and pRed 100 give pRedAliq 100.0000 and pAliqEfet 0.0000.
                    If fCommander.ValNull(rsGetData.Fields("IBSMunpAliq"), "**") <> 0 Then
                        TagAdiciona(l_xmlTexto, "pAliqEfet", fCommander.ValNull(rsGetData.Fields("IBSMunpAliqEfet"), "**"), TagTipo.Decimal_0, "", 4)
                    Else
                        TagAdiciona(l_xmlTexto, "pAliqEfet", 0, TagTipo.Decimal_0, "", 4)
                    End If
                    l_xmlTexto = l_xmlTexto & "</gRed>"
                End If

                TagAdiciona(l_xmlTexto, "vIBSMun", fCommander.ValNull(rsGetData.Fields("IBSMunvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                l_xmlTexto = l_xmlTexto & "</gIBSMun>"

                ' vIBS is the state amount plus the municipal amount, for example 3.00 + 2.00 =
                ' 5.00. It sits between gIBSMun and gCBS.
                TagAdiciona(l_xmlTexto, "vIBS", DranolixHelpers.ValNull(rsGetData.Fields("IBSUFvTributo"), "**") + DranolixHelpers.ValNull(rsGetData.Fields("IBSMunvTributo"), "**"), TagTipo.Decimal_0, "", 2)

                '*** TRIBUTAÇÃO DA CBS PARA A UNIÃO'

                l_xmlTexto = l_xmlTexto & "<gCBS>"
                TagAdiciona(l_xmlTexto, "pCBS", fCommander.ValNull(rsGetData.Fields("CBSpAliq"), "**"), TagTipo.Decimal_0, "", 4)

                'Grupo gDif (Diferimento)
                If fCommander.ValNull(rsGetData.Fields("ICBSind_gDif"), "**") = 1 Then   'SE CBS_Ind_gDif = 1
                    ' The CBS deferral reads the pDif and vDif rows tagged CBS. Its flag arrives
                    ' under the alias ICBSind_gDif.
                    l_Sql = "SELECT CBS_pDif.CampoValor CBSpDif, CBS_vDif.CampoValor CBS_vDif"
                    l_Sql = l_Sql & " FROM MovimentoItem"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT CampoValor FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'pDif' AND Tributo = 'CBS') AS CBS_pDif"
                    l_Sql = l_Sql & " OUTER APPLY (SELECT CampoValor FROM MovimentoItemTributo WHERE ControleDoItem = MovimentoItem.Controle AND CampoNome = 'vDif' AND Tributo = 'CBS') AS CBS_vDif"
                    l_Sql = l_Sql & " WHERE MovimentoItem.Controle = " & byControle

                    rsGetTrib.Open(l_Sql, dbNFE, True, 0, 10, 0, "")

                    If Not rsGetTrib.EOF Then
                        l_xmlTexto = l_xmlTexto & "<gDif>"
                        TagAdiciona(l_xmlTexto, "pDif", fCommander.ValNull(rsGetTrib.Fields("CBSpDif"), 0), TagTipo.Decimal_0, "", 4)
                        TagAdiciona(l_xmlTexto, "vDif", fCommander.ValNull(rsGetTrib.Fields("CBS_vDif"), 0), TagTipo.Decimal_0, "", 2)
                        l_xmlTexto = l_xmlTexto & "</gDif>"
                    End If
                End If

                ' Same gRed rule as the two IBS groups, with the CBS reduction and effective rate.
                If (fCommander.ValNull(rsGetData.Fields("CBSpRed"), "**") > 0) Or (byCompraGovernamental <> 0) Then
                    l_xmlTexto = l_xmlTexto & "<gRed>"
                    TagAdiciona(l_xmlTexto, "pRedAliq", fCommander.ValNull(rsGetData.Fields("CBSpRed"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "pAliqEfet", fCommander.ValNull(rsGetData.Fields("CBSpAliqEfet"), "**"), TagTipo.Decimal_0, "", 4)
                    l_xmlTexto = l_xmlTexto & "</gRed>"
                End If

                TagAdiciona(l_xmlTexto, "vCBS", fCommander.ValNull(rsGetData.Fields("CBSvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                l_xmlTexto = l_xmlTexto & "</gCBS>"

                'BLOCO gTribRegular
                If rsGetData.Fields("ind_gTribRegular") = 1 Then 'SE h_ind_gTribRegular = 1
                    l_xmlTexto = l_xmlTexto & "<gTribRegular>"
                    ' gTribRegular always uses the CBS row's CST and cClassTrib, never the
                    ' CSTDevol pair. It repeats the effective rate and amount of each of the three
                    ' taxes.
                    TagAdiciona(l_xmlTexto, "CSTReg", fCommander.ValNull(rsGetData.Fields("CBSCST"), ""), TagTipo.Texto_2, "", 2)
                    TagAdiciona(l_xmlTexto, "cClassTribReg", fCommander.ValNull(rsGetData.Fields("CBScClassTrib"), ""), TagTipo.Texto_2, "", 2)
                    TagAdiciona(l_xmlTexto, "pAliqEfetRegIBSUF", fCommander.ValNull(rsGetData.Fields("IBSUFpAliqEfet"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "vTribRegIBSUF", fCommander.ValNull(rsGetData.Fields("IBSUFvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "pAliqEfetRegIBSMun", fCommander.ValNull(rsGetData.Fields("IBSMunpAliqEfet"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "vTribRegIBSMun", fCommander.ValNull(rsGetData.Fields("IBSMunvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "pAliqEfetRegCBS", fCommander.ValNull(rsGetData.Fields("CBSpAliqEfet"), "**"), TagTipo.Decimal_0, "", 4)
                    TagAdiciona(l_xmlTexto, "vTribRegCBS", fCommander.ValNull(rsGetData.Fields("CBSvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    l_xmlTexto = l_xmlTexto & "</gTribRegular>"
                End If

                'BLOCO  gTribCompraGov
                If byCompraGovernamental > 0 Then
                    l_xmlTexto = l_xmlTexto & "<gTribCompraGov>"
                    ' Present only for a positive byCompraGovernamental. It repeats the nominal
                    ' rates and amounts of all three taxes, with rates written to 2 decimals here.
                    TagAdiciona(l_xmlTexto, "pAliqIBSUF", fCommander.ValNull(rsGetData.Fields("IBSUFpAliq"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "vTribIBSUF", fCommander.ValNull(rsGetData.Fields("IBSUFvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "pAliqIBSMun", fCommander.ValNull(rsGetData.Fields("IBSMunpAliq"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "vTribIBSMun", fCommander.ValNull(rsGetData.Fields("IBSMunvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "pAliqCBS", fCommander.ValNull(rsGetData.Fields("CBSpAliq"), "**"), TagTipo.Decimal_0, "", 2)
                    TagAdiciona(l_xmlTexto, "vTribCBS", fCommander.ValNull(rsGetData.Fields("CBSvTributo"), "**"), TagTipo.Decimal_0, "", 2)
                    l_xmlTexto = l_xmlTexto & "</gTribCompraGov>"
                End If

                l_xmlTexto = l_xmlTexto & "</gIBSCBS>"
            End If

            ' This check sits outside the monophasic/gIBSCBS branch, so gTransfCred can follow
            ' either group. Its values are the TransfCred sums, for example vIBS 5.00 and vCBS
            ' 10.00 from the earlier example.
            If fCommander.ValNull(rsGetData.Fields("ind_gTransfCred"), 0) = 1 Then
                l_xmlTexto = l_xmlTexto & "<gTransfCred>"
                TagAdiciona(l_xmlTexto, "vIBS", rsGetData.Fields("vTrib_IBS_TransfCred"), TagTipo.Decimal_0, "", 2)
                TagAdiciona(l_xmlTexto, "vCBS", rsGetData.Fields("vTrib_CBS_TransfCred"), TagTipo.Decimal_0, "", 2)
                l_xmlTexto = l_xmlTexto & "</gTransfCred>"
            End If

            ' The reversal group appears when the classification sets indEstornoCred or the caller
            ' flags a stock-loss invoice. vIBSEstCred adds the state and municipal amounts, with 0
            ' for a missing row: 3.00 + 2.00 = 5.00, next to vCBSEstCred 10.00.
            If (fCommander.ValNull(rsGetData.Fields("indEstornoCred"), 0) = 1) Or byNFePerdaEstoque Then
                l_xmlTexto = l_xmlTexto & "<gEstornoCred>"
                TagAdiciona(l_xmlTexto, "vIBSEstCred", fCommander.ValNull(rsGetData.Fields("IBSUFvTributo"), 0) + fCommander.ValNull(rsGetData.Fields("IBSMunvTributo"), 0), TagTipo.Decimal_0, "", 2)
                TagAdiciona(l_xmlTexto, "vCBSEstCred", fCommander.ValNull(rsGetData.Fields("CBSvTributo"), 0), TagTipo.Decimal_0, "", 2)
                l_xmlTexto = l_xmlTexto & "</gEstornoCred>"
            End If

            ' The block closes after the credit groups, whichever inner group was chosen.
            l_xmlTexto = l_xmlTexto & "</IBSCBS>"
        End If

        ' The IS group, when present, always precedes the IBSCBS block. When neither was built,
        ' the empty buffer is returned.
        IS_IBS_CBS_Item = l_xmlTexto
    End Function

End Class
