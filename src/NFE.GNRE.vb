' Keeps the MovimentoNFE and GNRE tables in step with note processing, through SQL built by string
' concatenation and run on the shared dbNFE connection. One routine finds the Movimento row for a
' control number and note, then inserts or updates its MovimentoNFE record with key, number and
' series. Another adds one GNRE row per note when automatic generation is on and the note's items
' carry DIFAL or, optionally, substitution ICMS. The third sets Status 5 on service-0 MovimentoNFE
' rows chosen by batch or control number.
Option Compare Text

Imports System.Net.Security
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.Xml
Imports System.Net.Mail
Imports MailKit
Imports MimeKit
Imports CentralDranolix.Net


Partial Public Class NFE

    ''' <summary>
    ''' Nothing is written unless a Movimento row with Origem 6 matches both byControleNFE and
    ''' byNota. An existing MovimentoNFE row is rewritten only when its key differs. Without one, a
    ''' row is inserted with Status -1 and ControleOriginal equal to Controle.
    ''' </summary>
    Public Sub AtribuirChaveNotaEntrada(ByVal byControleNFE As Double, ByVal byNota As Integer, ByVal bySerie As Integer, ByVal byChave As String)
        Dim Rst As New Recordset
        Dim RstChave As New Recordset
        Dim RstNFe As New Recordset


        Rst.Open("SELECT Controle FROM Movimento WHERE Origem = 6 AND ControleOrigem = " & byControleNFE & " AND Nota = " & byNota, dbNFE, True, 0, 10, 0, "")


        If Not Rst.EOF Then
            RstChave.Open("SELECT Controle, Chave FROM MovimentoNFE WHERE Controle = " & Rst.fields("Controle"), dbNFE, True, 0, 10, 0, "")
            If Not RstChave.EOF Then
                ' Option Compare Text makes this comparison case-insensitive, so keys differing
                ' only in letter case skip the update.
                If RstChave.fields("chave") <> byChave Then
                    RstNFe.Clear()
                    RstNFe.Add("Chave", byChave, Recordset.TP.STR)
                    RstNFe.Add("NotaNFE", byNota, Recordset.TP.INT)
                    RstNFe.Add("SerieNFE", bySerie, Recordset.TP.STR)

                    ' Date and operator fields must be added before Update builds the SET clause,
                    ' or they are left out of the SQL.
                    fCommander.AtribuirDataOperador(RstNFe)
                    dbNFE.Execute("UPDATE " & fBaseCupom & ".MovimentoNFE " & RstNFe.Update(False) & " WHERE Controle = " & Rst.fields("Controle"))
                End If
            Else
                RstNFe.Clear()
                RstNFe.Add("Controle", Rst.fields("Controle"))
                RstNFe.Add("ControleOriginal", Rst.fields("Controle"))
                RstNFe.Add("Status", -1)
                RstNFe.Add("Chave", byChave, Recordset.TP.STR)
                RstNFe.Add("NotaNFE", byNota, Recordset.TP.INT)
                RstNFe.Add("SerieNFE", bySerie, Recordset.TP.STR)

                fCommander.AtribuirDataOperador(RstNFe)
                dbNFE.Execute("INSERT INTO " & fBaseCupom & ".MovimentoNFE " & RstNFe.Insert(False))

            End If
        End If


    End Sub

    ''' <summary>
    ''' Runs only when fGNREAutomatica is set and no GNRE row exists for the control number, so
    ''' repeated calls add at most one row per note.
    ''' </summary>
    Public Sub GravarGNRE(ByVal byControleNFE As Double)
        Dim strSQL As String
        Dim strNaoEstados As String

        Dim Rst As New Recordset


        If fGNREAutomatica Then

            Rst.Open("Select ControleOrigem From DOCE..GNRE Where ControleOrigem = " & byControleNFE, dbNFE, True, 0, 10, 0, "")
            If Rst.EOF Then

                strNaoEstados = fCommander.BuscaEntradaPadrao("NFEImpressaoEstadosNaoGeraGNRE", dbNFE)
                strSQL = "INSERT INTO DOCE..GNRE (Guid, ControleOrigem, Situacao, DataAlt, DataTransmissao)"
                ' TOP 1 is needed because the item joins return one row per qualifying item, which
                ' would otherwise insert duplicates.
                strSQL = strSQL & " SELECT TOP 1 NEWID(), MovimentoNFE.Controle, 0, GETDATE(), GETDATE()"
                strSQL = strSQL & " FROM MovimentoNFE"
                strSQL = strSQL & " INNER JOIN Movimento ON MovimentoNFE.Controle = Movimento.Controle"
                strSQL = strSQL & " INNER JOIN MovimentoItem ON Movimento.Controle = MovimentoItem.ItemControle"
                strSQL = strSQL & " LEFT JOIN MovimentoItemAux ON MovimentoItem.Controle = MovimentoItemAux.ControleDoItem"
                strSQL = strSQL & " INNER Join Forcli on movimento.Forcli = Forcli.Codigo"
                strSQL = strSQL & " LEFT Join Endereco as EnderecoEntrega on Movimento.EndEntrega = EnderecoEntrega.Codigo"

                strSQL = strSQL & " WHERE MovimentoNFE.Status IN (3,4) and (StatusCancelar = 0 OR StatusCancelar = 2)"
                ' Natureza is compared as text, so '5102' and '6108' pass while '1102' does not.
                strSQL = strSQL & " AND Movimento.Natureza >= '5'"
                strSQL = strSQL & " AND MovimentoNFE.Controle = " & byControleNFE
                strSQL = strSQL & " AND Movimento.Origem <> 39"

                ' The setting is pasted raw into the IN list, so it must already hold quoted,
                ' comma-separated UF values. The delivery address UF overrides the customer's UF.
                If strNaoEstados <> "" Then
                    strSQL = strSQL & " And Case When EnderecoEntrega.UF Is Not null then EnderecoEntrega.UF else Forcli.UF End Not IN (" & strNaoEstados & ")"
                End If


                ' When this setting evaluates to 0, only DIFAL items qualify. Otherwise items with
                ' substitution ICMS also make the note eligible.
                If fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoVerNotasST", dbNFE), "**") = 0 Then
                    strSQL = strSQL & " AND MovimentoItemAux.DIFALvalorIcmsUFdestino > 0"
                Else
                    strSQL = strSQL & " AND (MovimentoItemAux.DIFALvalorIcmsUFdestino > 0 OR MovimentoItem.ValorICMSSubst > 0)"
                End If

                dbNFE.Execute(strSQL)
            End If
        End If

    End Sub

    ''' <summary>
    ''' A positive byLote selects the whole batch plus the fRestricao filter. Zero or a negative
    ''' value targets the single row by byControle.
    ''' </summary>
    Public Sub RetornoPendente(ByVal byLote As Long, ByVal byControle As Double)
        Dim Rst As New Recordset
        Dim strSQL As String

        Rst.Clear()

        Rst.Add("STATUS", 5)
        fCommander.AtribuirDataOperador(Rst)

        If byLote > 0 Then
            strSQL = "update " & fBaseCupom & ".MovimentoNFE " & Rst.Update(False) & " where  servico = 0 and lote = " & byLote & fRestricao
        Else
            strSQL = "update " & fBaseCupom & ".MovimentoNFE " & Rst.Update(False) & " where  servico = 0 and Controle = " & byControle
        End If

        ' A positive fTerminal limits the update to that terminal's rows.
        If fTerminal > 0 Then
            strSQL = strSQL & " and Terminal = " & fTerminal
        End If
        dbNFE.Execute(strSQL)
    End Sub

End Class
