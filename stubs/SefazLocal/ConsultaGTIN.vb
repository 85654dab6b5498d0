' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' the central GTIN register (ccgConsGTIN, consGTIN 1.00), answered from the data file Dados/gtin.txt
' ("GTIN;description;NCM;CEST,CEST", one product a line, # for comments).

Partial Public Class ServicosNFe

    Private Shared fProdutos As Dictionary(Of String, String())

    ''' <summary>consGTIN: 9490 with the product of a registered GTIN, 9494 for one the register does not hold.</summary>
    Private Shared Function ConsultaGTIN(byPedido As XmlElement) As XElement
        If fProdutos Is Nothing Then
            fProdutos = New Dictionary(Of String, String())
            Dim lArquivo = Path.Combine(Path.GetDirectoryName(GetType(ServicosNFe).Assembly.Location), "Dados", "gtin.txt")
            If File.Exists(lArquivo) Then
                For Each lLinha In File.ReadAllLines(lArquivo).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#"))
                    Dim lCampos = lLinha.Split(";"c)
                    fProdutos(lCampos(0).Trim()) = lCampos
                Next
            End If
        End If
        Dim lGTIN = Campo(byPedido, "GTIN")
        Dim lProduto As String() = Nothing
        Dim lAchou = fProdutos.TryGetValue(lGTIN, lProduto)
        Return <retConsGTIN versao="1.00">
                   <verAplic><%= VerAplic %></verAplic>
                   <cStat><%= If(lAchou, 9490, 9494) %></cStat>
                   <xMotivo><%= If(lAchou, "Consulta realizada com sucesso", "Rejeicao: GTIN nao encontrado no Cadastro Centralizado de GTIN") %></xMotivo>
                   <dhResp><%= Agora() %></dhResp>
                   <GTIN><%= lGTIN %></GTIN>
                   <%= If(Not lAchou, Nothing, New Object() {
                       <tpGTIN><%= lGTIN.Length %></tpGTIN>,
                       <xProd><%= lProduto(1) %></xProd>,
                       <NCM><%= lProduto(2) %></NCM>,
                       lProduto(3).Split(","c).Where(Function(c) c.Trim() <> "").Select(Function(c) <CEST><%= c.Trim() %></CEST>)}) %>
               </retConsGTIN>
    End Function

End Class
