' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' the taxpayer registry query (consultaCadastro, ConsCad 2.00), answered from Dados/Cadastro.xml beside
' the program as the public manual describes.

Partial Public Class ServicosNFe

    ' IBGE codes of the states, for infCons/cUF.
    Private Shared ReadOnly CodigosUF As String = "RO11AC12AM13RR14PA15AP16TO17MA21PI22CE23RN24PB25PE26AL27SE28BA29MG31ES32RJ33SP35PR41SC42RS43MS50MT51GO52DF53"

    ''' <summary>
    ''' ConsCad: the infCad rows of the state's taxpayers whose IE, CNPJ or CPF (one of them, as the
    ''' schema allows) is the one asked for; 111 for one, 112 for more, else the manual's rejection.
    ''' </summary>
    Private Shared Function ConsultaCadastro(byPedido As XmlElement) As XElement
        Dim lInf = Filho(byPedido, "infCons")
        Dim lUF = Campo(lInf, "UF")
        Dim lPosUF = If(lUF.Length = 2, CodigosUF.IndexOf(lUF, StringComparison.Ordinal), -1)
        Dim lChaves = {"IE", "CNPJ", "CPF"}.Where(Function(n) Campo(lInf, n) <> "").ToList()
        Dim lAchados As New List(Of XElement)
        Dim lStat As Integer
        If lPosUF < 0 OrElse lPosUF Mod 4 <> 0 OrElse lChaves.Count <> 1 Then
            lStat = 225
        ElseIf lChaves(0) = "CNPJ" AndAlso Not DigitosConferem(Campo(lInf, "CNPJ"), 14, 9) Then
            lStat = 258
        ElseIf lChaves(0) = "CPF" AndAlso Not DigitosConferem(Campo(lInf, "CPF"), 11, 11) Then
            lStat = 263
        Else
            Dim lNome = XName.Get(lChaves(0), NsNFe), lValor = Campo(lInf, lChaves(0))
            Dim lDados = XDocument.Load(Path.Combine(Path.GetDirectoryName(GetType(ServicosNFe).Assembly.Location), "Dados", "Cadastro.xml"))
            lAchados = lDados.Root.Elements(XName.Get("infCad", NsNFe)).Where(Function(c) c.Element(XName.Get("UF", NsNFe))?.Value = lUF AndAlso c.Element(lNome)?.Value = lValor).ToList()
            lStat = If(lAchados.Count = 0, If(lChaves(0) = "IE", 261, If(lChaves(0) = "CNPJ", 259, 264)), If(lAchados.Count = 1, 111, 112))
        End If
        Return <retConsCad versao="2.00">
                   <infCons>
                       <verAplic><%= VerAplic %></verAplic>
                       <cStat><%= lStat %></cStat>
                       <xMotivo><%= MotivoCadastro(lStat) %></xMotivo>
                       <UF><%= lUF %></UF>
                       <%= From n In lChaves Select New XElement(XName.Get(n, NsNFe), Campo(lInf, n)) %>
                       <dhCons><%= Agora() %></dhCons>
                       <cUF><%= If(lStat = 225, "", CodigosUF.Substring(lPosUF + 2, 2)) %></cUF>
                       <%= lAchados %>
                   </infCons>
               </retConsCad>
    End Function

    ''' <summary>The two mod-11 check digits of a CNPJ (weights 2 to 9) or CPF (2 to 11); a letter of the alphanumeric CNPJ counts its code less 48.</summary>
    Private Shared Function DigitosConferem(byDoc As String, byTamanho As Integer, byPesoMaximo As Integer) As Boolean
        If byDoc.Length <> byTamanho OrElse Not byDoc.Substring(byTamanho - 2).All(AddressOf Char.IsDigit) Then Return False
        For lFim = byTamanho - 2 To byTamanho - 1
            Dim lSoma = 0, lPeso = 2
            For i = lFim - 1 To 0 Step -1
                lSoma += (AscW(byDoc(i)) - 48) * lPeso
                lPeso = If(lPeso = byPesoMaximo, 2, lPeso + 1)
            Next
            If AscW(byDoc(lFim)) - 48 <> If(lSoma Mod 11 < 2, 0, 11 - lSoma Mod 11) Then Return False
        Next
        Return True
    End Function

    Private Shared Function MotivoCadastro(byCStat As Integer) As String
        Select Case byCStat
            Case 111 : Return "Consulta cadastro com uma ocorrencia"
            Case 112 : Return "Consulta cadastro com mais de uma ocorrencia"
            Case 258 : Return "Rejeicao: CNPJ da consulta invalido"
            Case 259 : Return "Rejeicao: CNPJ da consulta nao cadastrado como contribuinte na UF"
            Case 261 : Return "Rejeicao: IE da consulta nao cadastrada como contribuinte na UF"
            Case 263 : Return "Rejeicao: CPF da consulta invalido"
            Case 264 : Return "Rejeicao: CPF da consulta nao cadastrado como contribuinte na UF"
        End Select
        Return Motivo(byCStat)
    End Function

End Class
