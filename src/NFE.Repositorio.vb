' Copies the stored XML of one movement's electronic invoice into folders on disk and records in
' MovimentoNFE when nothing could be saved. GravaNFERepositorioChave finds the movement by its
' access key and passes that row to GravaNFERepositorioControle. GravaNFERepositorioControle
' builds the default per-filial, per-month folder and then, for model 55 only, the filial's extra
' repositories and the customer's own folder, calling SalvarNFE for each. SalvarNFE reads the
' joined NFE and MovimentoNFE rows and writes the authorized and cancellation XML.
' GravaRepositorioAntigos moves two legacy default entries into FilialRepositorioXML rows and then
' clears them.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports CentralDranolix.Net

Partial Public Class NFE

    Public Sub GravaNFERepositorioChave(ByVal byChave As String, ByVal byTblFilial As Recordset)

        Dim RT As New Recordset

        ' Single quotes in the key are doubled so it stays inside the SQL literal; only the
        ' current row is used even if several match.
        RT.Open("SELECT Controle, DataNFE, ModeloNFe FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE WHERE Chave = '" & Replace(byChave, "'", "''") & "'", dbNFE, True)

        If Not RT.EOF Then
            ' The open recordset is passed on so the callee reads DataNFE and ModeloNFe from it
            ' without another query.
            GravaNFERepositorioControle(RT.Fields("Controle"), byTblFilial, RT)
        End If

    End Sub
    
    Public Sub GravaNFERepositorioControle(ByVal byControle As Double, ByVal byTblFilial As Recordset, ByVal byTblNFE As Recordset)

        Dim RT As New Recordset
        Dim RT1 As New Recordset
        Dim fCaminho As String

        Try

            ' Every character outside letters and digits is stripped from the filial document, so
            ' "AB-12/3" becomes the folder "AB123", followed by a yyyy-MM month folder and NF-e or
            ' NFC-e.
            If byTblNFE.Fields("ModeloNFe") = 55 Then
                fCaminho = fRepositorio & Regex.Replace(byTblFilial.Fields("Documento").ToString, "[^a-zA-Z0-9]", "") & "\" & Format(byTblNFE.Fields("DataNFE"), "yyyy-MM")
                fCaminho &= "\NF-e\"
            Else
                fCaminho = fRepositorio & Regex.Replace(byTblFilial.Fields("Documento").ToString, "[^a-zA-Z0-9]", "") & "\" & Format(byTblNFE.Fields("DataNFE"), "yyyy-MM")
                fCaminho &= "\NFC-e\"
            End If

            SalvarNFE(fCaminho, byControle, False)

            ' Models other than 55 stop here, so extra repositories and customer folders apply
            ' only to NF-e.
            If byTblNFE.Fields("ModeloNFe") <> 55 Then Exit Sub

            RT.Open("SELECT Caminho, GrupoProduto FROM " & fBaseCRP & ".FilialRepositorioXML AS FilialRepositorioXML WHERE Modelo = 'NF-e' AND Filial = " & byTblFilial.Fields("Codigo"), dbNFE, True)

            While Not RT.EOF
                ' A blank group list copies to this path unconditionally; otherwise the list is
                ' pasted into an IN clause, so it must be valid SQL values, and the copy happens
                ' only if some item of the movement belongs to one of those groups.
                If Trim(RT.Fields("GrupoProduto")) <> "" Then
                    RT1.Open("SELECT Movimento.Controle FROM " & fBaseCupom & ".Movimento AS Movimento INNER JOIN " & fBaseCupom & ".MovimentoItem AS MovimentoItem ON Movimento.Controle = MovimentoItem.ItemControle INNER JOIN Produto ON Produto.Codigo = MovimentoItem.produto WHERE Movimento.Controle = " & byControle & " AND Produto.Grupo IN (" & RT.Fields("GrupoProduto") & ")", dbNFE, True)
                    If Not RT1.EOF Then
                        SalvarNFE(RT.Fields("Caminho"), byControle, False)
                    End If
                Else
                    SalvarNFE(RT.Fields("Caminho"), byControle, False)
                End If
                RT.MoveNext()
            End While

            ' The customer linked to the movement can have its own folder, which gets one more
            ' copy when non-blank.
            RT1.Open("SELECT RepositorioXML FROM Forcli INNER JOIN " & fBaseCupom & ".Movimento AS Movimento ON Forcli.Codigo = Movimento.Forcli WHERE Movimento.Controle = " & byControle, dbNFE, True)

            If Not RT1.EOF Then
                If Trim(RT1.Fields("RepositorioXML")) <> "" Then
                    SalvarNFE(Trim(RT1.Fields("RepositorioXML")), byControle, False)
                End If
            End If

        Catch ex As Exception
            Imprime("Erro ao salvar NF-e no repositorio - " & ex.Message, byControle, 0, False, True, False, 0)
        End Try

    End Sub
    
    Private Sub GravaRepositorioAntigos()

        Dim RT As New Recordset
        Dim RT1 As New Recordset

        ' Each filial gets one NF-e row per non-blank legacy entry; entry 2 carries its group
        ' filter, entry 3 has none.
        If Trim(fCommander.BuscaEntradaPadrao("XMLRepositorio2", dbNFE)) <> "" Or Trim(fCommander.BuscaEntradaPadrao("XMLRepositorio3", dbNFE)) <> "" Then

            RT.Open("SELECT Codigo FROM " & fBaseCRP & ".Filial", dbNFE, True)

            While Not RT.EOF

                If Trim(fCommander.BuscaEntradaPadrao("XMLRepositorio2", dbNFE)) <> "" Then
                    RT1.Add()
                    RT1.Add("Filial", RT.Fields("Codigo"), Recordset.TP.Numero)
                    RT1.Add("Modelo", "NF-e", Recordset.TP.Texto)
                    RT1.Add("Caminho", Trim(fCommander.BuscaEntradaPadrao("XMLRepositorio2", dbNFE)), Recordset.TP.Texto)
                    RT1.Add("GrupoProduto", Trim(fCommander.BuscaEntradaPadrao("XMLRepositorio2Grupo", dbNFE)), Recordset.TP.Texto)
                    fCommander.AtribuirDataOperador(RT1)
                    dbNFE.Execute(fBaseCRP & ".FilialRepositorioXML", RT1, fCommander.IDTerminal)
                End If

                If Trim(fCommander.BuscaEntradaPadrao("XMLRepositorio3", dbNFE)) <> "" Then
                    RT1.Add()
                    RT1.Add("Filial", RT.Fields("Codigo"), Recordset.TP.Numero)
                    RT1.Add("Modelo", "NF-e", Recordset.TP.Texto)
                    RT1.Add("Caminho", Trim(fCommander.BuscaEntradaPadrao("XMLRepositorio3", dbNFE)), Recordset.TP.Texto)
                    fCommander.AtribuirDataOperador(RT1)
                    dbNFE.Execute(fBaseCRP & ".FilialRepositorioXML", RT1, fCommander.IDTerminal)
                End If

                RT.MoveNext()
            End While

            ' Both entries are blanked afterwards, even with no filials, so a later call finds
            ' them empty and inserts nothing.
            fCommander.GravaEntradaPadrao("XMLRepositorio2", "", dbNFE)
            fCommander.GravaEntradaPadrao("XMLRepositorio3", "", dbNFE)

        End If

    End Sub
    
    Public Sub SalvarNFE(ByVal byCaminho As String, ByVal byControle As Double, ByVal bySomentePDF As Boolean)

        Dim RT As New Recordset
        Dim RT1 As New Recordset

        ' The folder is created when missing, and a trailing backslash is added so file names can
        ' be appended directly.
        If Not Directory.Exists(byCaminho) Then
            Directory.CreateDirectory(byCaminho)
        End If

        If Right(byCaminho, 1) <> "\" Then byCaminho &= "\"

        RT.Open("SELECT MovimentoNFE.Controle, MovimentoNFE.QRCodeLink, MovimentoNFE.ModeloNFe, MovimentoNFE.FilialNFE, NFE.XMLDistribuicaoCancelamento, Protocolo, Versao, Chave, xml, MensagemErro, RetConsReciNFe, RetConsSitNFe, RetCancNFe, CancNFe, StatusCancelar, Status, NotaNFe, ProtocoloCancelar, DataNFE, DANFE FROM " & fBaseNFE & ".NFE AS NFE INNER JOIN " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE ON MovimentoNFE.Controle = NFE.Controle WHERE MovimentoNFE.Controle = " & byControle, dbNFE, True)

        If Not RT.EOF Then

            While Not RT.EOF
                ' Statuses 3, 4 and 6 write the distribution XML; otherwise a DANFE flag of 1 is
                ' reset to 0.
                If RT.Fields("Status") = 3 Or RT.Fields("Status") = 4 Or RT.Fields("Status") = 6 Then
                    SalvarXMLDistribuicao(RT, byCaminho, bySomentePDF)
                ElseIf RT.Fields("DANFE") = 1 Then
                    RT1.Add()
                    RT1.Add("DANFE", 0, Recordset.TP.Numero)
                    fCommander.AtribuirDataOperador(RT1)
                    dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & RT1.Update & " where controle = " & byControle)
                End If

                ' When only the PDF is requested, the cancellation XML is skipped.
                If Not bySomentePDF Then
                    If RT.Fields("Statuscancelar") = 3 Or RT.Fields("Statuscancelar") = 4 Then

                        ' With no stored cancellation document, it is assembled from cancNFe and
                        ' retCancNFe; otherwise the stored text is written as UTF-8 without BOM,
                        ' replacing any existing <Chave>-Canc.xml.
                        If Trim(RT.Fields("xmldistribuicaocancelamento")) = "" Then
                            SalvarXMLDistribuicaoCancelamento(RT.Fields("cancnfe"), RT.Fields("retCancNFe"), RT.Fields("Chave"), byCaminho & RT.Fields("Chave") & "-Canc.xml", RT.Fields("Versao"))
                        Else
                            Dim tw As StreamWriter = New StreamWriter(byCaminho & RT.Fields("Chave") & "-Canc.xml", False, New Text.UTF8Encoding(False), 512)
                            tw.Write(RT.Fields("xmldistribuicaocancelamento"))
                            tw.Close()
                        End If

                    End If
                End If

                RT.MoveNext()

            End While

        Else
            ' With no joined NFE row, DANFE is set to 2 for this movement and the missing XML
            ' error is printed.
            RT1.Add()
            RT1.Add("DANFE", 2, Recordset.TP.Numero)
            fCommander.AtribuirDataOperador(RT1)
            dbNFE.Execute("update " & fBaseCupom & ".MovimentoNFE " & RT1.Update & " where controle = " & byControle)
            Dim Erro As String = "Não foi possível salvar XML/DANFE. Erro: XML não encontrado"
            Imprime(Erro, byControle, 0, False, True, True, 0)
        End If

    End Sub
    
End Class
