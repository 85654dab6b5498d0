' Looks up the customer code and NFe status of a movement by its NFe access key, returning a
' DadosMovimentoNFE with default fields when no row matches.
Imports CentralDranolix.Net

Public Module MovimentoNFE

    Public Function RetornaDadosMovimentoNFEPelaChave(byChave As String, byCommander As Commander, byConnection As Connection) As DadosMovimentoNFE
        Dim rstMovimento As New Recordset
        Dim cmd As String
        Dim objMovimentoNFE As New DadosMovimentoNFE

        cmd = "SELECT Movimento.Forcli, MovimentoNFE.Status"
        cmd = cmd & " FROM GERAL..MovimentoNFE AS MovimentoNFE"
        ' The LEFT JOIN keeps the NFe row even without a matching Movimento, leaving Forcli null.
        cmd = cmd & " LEFT JOIN GERAL..Movimento AS Movimento ON MovimentoNFE.Controle = Movimento.Controle"
        ' Single quotes in the key are doubled so the value stays inside the SQL string literal.
        cmd = cmd & " WHERE MovimentoNFE.Chave = '" & Replace(byChave, "'", "''") & "'"

        rstMovimento.Open(cmd, byConnection, True)

        If Not rstMovimento.EOF Then
            objMovimentoNFE.CodigoCliente = byCommander.ValNull(rstMovimento.Fields("Forcli"), "**")
            objMovimentoNFE.Status = byCommander.ValNull(rstMovimento.Fields("Status"), "**")
        End If

        RetornaDadosMovimentoNFEPelaChave = objMovimentoNFE
    End Function

End Module
