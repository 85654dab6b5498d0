' Works through pending cancellations and number voids of electronic invoices for one branch, and
' copies the item lines of a sale into a table of excluded items. CancelarNFE makes two passes
' over MovimentoNFE. The first sends version 4.00 rows to CancelarWEBNFEEvento4. The second sends
' model 55 rows to CancelarNota and all other models to CancelarNFCe. InutilizarNFE sends version
' 4.00 rows to NfeInutilizacao4 in the same way. Every query is limited to servico = 0, the branch
' code, fRestricao and, when fTerminal is positive, the terminal.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports CentralDranolix.Net
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports MessagingToolkit.Barcode
Imports Newtonsoft.Json

Imports Recordset = CentralDranolix.Net.Recordset
Imports TP = CentralDranolix.Net.Recordset.TP


Partial Public Class NFE
    Public Sub CancelarNFE(bytblFilial As Recordset)
        Dim byRs As New Recordset
        Dim bySQL As String

        DebugLog("Início: CancelarNFE")

        'Cancela NFE Aprovada
        bySQL = "select movimentonfe.controle,chave,protocolo,MOTIVOCANCELAR,statuscancelar, DataHoraCancelar,Versao,Ambiente,ModeloNFE, DataNFE from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where  Movimentonfe.servico = 0 and  statuscancelar = 1 and movimentoNFE.filialNFE = " & bytblFilial.Fields("Codigo") & fRestricao
        ' A terminal number of zero or below adds no terminal filter, so every terminal's rows are
        ' processed.
        If fTerminal > 0 Then bySQL &= " and movimentonfe.terminal = " & CStr(fTerminal)
        byRs.Open(bySQL, dbNFE)
        If Not byRs.EOF Then
            While Not byRs.EOF
                ' Under Option Compare Text this comparison ignores case. Rows with any other
                ' version are skipped and keep statuscancelar = 1, so each run selects them again.
                If byRs.Fields("versao") = "4.00" Then
                    'Cancela NFE
                    Try
                        CancelarWEBNFEEvento4(bytblFilial, byRs)
                    Catch ex As Exception
                        ' The catch logs the error against this document's controle, and the loop
                        ' goes on to the next row.
                        Imprime("Erro cancelando NF-e no Sefaz. Erro: " & ex.Message, byRs.Fields("controle"), 0, True, True, True, 0)
                    End Try
                End If
                byRs.MoveNext()
            End While
        End If

        ' The second pass reuses byRs and takes rows where statuscancelar = 3, or where status = 6
        ' and statuscancelar is neither 6 nor 2.
        bySQL = "select movimentonfe.controle, chave, protocolo, MOTIVOCANCELAR, statuscancelar, status, MovimentoNFE.ModeloNFe from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where  Movimentonfe.servico = 0 and  (statuscancelar = 3 OR (STATUS = 6 and statuscancelar <> 6 and statuscancelar <> 2)) and movimentoNFE.filialNFE = " & bytblFilial.Fields("codigo") & fRestricao
        If fTerminal > 0 Then bySQL &= " and movimentonfe.terminal = " & CStr(fTerminal)
        byRs.Open(bySQL, dbNFE)

        If Not byRs.EOF Then
            While Not byRs.EOF
                ' ModeloNFe 55 goes to CancelarNota. Any other model, for example 65, goes to
                ' CancelarNFCe.
                If byRs.Fields("ModeloNFe") = 55 Then
                    Try
                        CancelarNota(byRs.Fields("Controle"), byRs.Fields("Status"))
                    Catch ex As Exception
                        Imprime("Erro processando cancelamento no sistema. Erro: " & ex.Message, byRs.Fields("controle"), 0, True, True, True, 0)
                    End Try
                Else
                    ' As in the model 55 branch, an exception from CancelarNFCe is logged
                    ' against this document and the loop moves on to the next row.
                    Try
                        CancelarNFCe(byRs.Fields("controle"), byRs.Fields("Status"))
                    Catch ex As Exception
                        Imprime("Erro processando cancelamento NFC-e no sistema. Erro: " & ex.Message, byRs.Fields("controle"), 0, True, True, True, 0)
                    End Try
                End If
                byRs.MoveNext()
            End While
        End If

        DebugLog("Fim: CancelarNFE")
    End Sub

    Public Sub InutilizarNFE(bytblFilial As Recordset)
        Dim byRs As New Recordset
        Dim bySQL As String

        DebugLog("Início: InutilizarNFE")

        'Inutiliza Nota
        bySQL = "select movimentonfe.* from " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where  Movimentonfe.servico = 0 and status = 7 and statuscancelar = 0 and movimentoNFE.filialNFE = " & bytblFilial.Fields("Codigo") & fRestricao
        If fTerminal > 0 Then bySQL &= " and movimentonfe.terminal = " & CStr(fTerminal)
        byRs.Open(bySQL, dbNFE)
        If Not byRs.EOF Then
            While Not byRs.EOF
                If byRs.Fields("Versao") = "4.00" Then
                    Try
                        NfeInutilizacao4(bytblFilial, byRs)
                    Catch ex As Exception
                        Imprime("Erro inutilizando nota. Erro: " & ex.Message, byRs.Fields("controle"), 0, True, True, True, 0)
                    End Try
                End If
                byRs.MoveNext()
            End While
        End If

        DebugLog("Fim: InutilizarNFE")
    End Sub

    ''' <summary>
    ''' Does nothing unless a Movimento row exists for byControle. When one exists, it runs the
    ''' CancelarNFCe stored procedure with the terminal ID and the status it was given, then logs
    ''' any text the procedure returns.
    ''' </summary>
    Public Sub CancelarNFCe(byControle As Double, byStatus As Long)
        Dim byRs As New Recordset
        Dim bySQL As String

        bySQL = "SELECT Movimento.Forcli"
        bySQL += " FROM " & fBaseCupom & ".Movimento"
        bySQL += " WHERE Movimento.Controle = " & byControle

        byRs.Open(bySQL, dbNFE)
        If byRs.EOF = False Then
            ' The batch declares the output variable, runs the procedure and selects the variable,
            ' so the result comes back as a one-row column named Retorno.
            bySQL = "DECLARE @mRetorno VARCHAR(4000)"
            bySQL += " EXEC CancelarNFCe " & byControle & ", " & fCommander.IDTerminal & ", " & byStatus & ", @mRetorno OUTPUT"
            bySQL += " SELECT @mRetorno Retorno"
            byRs.Open(bySQL, dbNFE)
            If byRs.EOF = False Then
                ' ValNull turns a null into "", so only a non-blank message is logged.
                If fCommander.ValNull(byRs.Fields("Retorno"), "") <> "" Then Imprime("CANCELAMENTO NFCe: " & byRs.Fields("Retorno"), byControle, 0, True, False, False, 0)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Copies every item of the matched sale into MovimentoItemExcluido, tagged with the exclusion
    ''' type and the controle that was passed in.
    ''' </summary>
    Public Sub GravaMovimentoItemExcluido(byTipoExclucao As String, byControle As Double)
        Dim byRsAux As New Recordset
        Dim bySQL As String
        Dim byRs As New Recordset

        bySQL = "Select Movimento.Filial, Movimento.Data, Movimento.Terminal, MovimentoItem.Produto, MovimentoItem.Descricao, MovimentoItem.Quantidade, MovimentoItem.UN, MovimentoItem.ValorUnitario, MovimentoItem.TotalItem"
        bySQL += " FROM " & fBaseCupom & ".Movimento As Movimento"
        bySQL += " INNER JOIN " & fBaseCupom & ".MovimentoItem As MovimentoItem On Movimento.Controle = MovimentoItem.ItemControle"

        ' The first attempt treats byControle as the item's own Controle and matches that single
        ' item. The next line retries with it as ItemControle, which matches every item of that
        ' movement.
        byRsAux.Open(bySQL & " WHERE MovimentoItem.Controle = " & byControle, dbNFE)
        If byRsAux.EOF = True Then byRsAux.Open(bySQL & " WHERE MovimentoItem.ItemControle = " & byControle, dbNFE) 'Tentativa validando caso seja uma conta a receber

        Do Until byRsAux.EOF
            byRs.Add()
            ' The exclusion type is cut to 10 characters.
            byRs.Add("TipoExclusao", Left(byTipoExclucao, 10), TP.tpString)
            byRs.Add("Filial", byRsAux.Fields("Filial"), TP.tpNumber)
            byRs.Add("Data", byRsAux.Fields("Data"), TP.tpDate)
            byRs.Add("Terminal", byRsAux.Fields("Terminal"), TP.tpNumber)
            byRs.Add("Produto", byRsAux.Fields("Produto"), TP.tpNumber)
            byRs.Add("Descricao", byRsAux.Fields("Descricao"), TP.tpString)
            byRs.Add("Quantidade", byRsAux.Fields("Quantidade"), TP.tpCurrency)
            ' The unit is cut to 6 characters, so "UNIDADE" is stored as "UNIDAD".
            byRs.Add("UN", Left(byRsAux.Fields("UN"), 6), TP.tpString)
            byRs.Add("ValorUnitario", byRsAux.Fields("ValorUnitario"), TP.tpCurrency)
            byRs.Add("TotalItem", byRsAux.Fields("TotalItem"), TP.tpCurrency)
            byRs.Add("Alterado", 1, TP.tpNumber)
            ' ControleOrigem keeps the value passed in, which is either an item controle or a
            ' movement controle, depending on which query matched.
            byRs.Add("ControleOrigem", byControle, TP.tpNumber)
            fCommander.AtribuirDataOperador(byRs)
            ' One insert is executed for each item row.
            dbNFE.Execute(fBaseCupom & ".MovimentoItemExcluido", byRs, fCommander.IDTerminal)
            byRsAux.MoveNext()
        Loop
    End Sub
End Class
