' Helper routines for the NFE class: they hash text to a Base64 SHA-1 digest, pick a state's
' consumer-invoice lookup URL, write debug logs when enabled, find a card authorizer's CNPJ from
' fixed values or the TEFAutorizadoraCNPJ table, and append formatted XML elements to a string
' passed by reference. Option Compare Text makes every string = and <> here case-insensitive, so
' "sp" matches "SP" and the authorizer-name checks ignore case.
Option Compare Text

Imports System.Data
Imports CentralDranolix.Net

Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Mail
Imports MailKit.Net.Smtp
Imports MailKit
Imports MimeKit
Imports System.Web
Imports MimeKit.Utils
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Partial Public Class NFE

    Private Function CalculaHashToBase64String(byTexto As String) As String
        ' Encoding.Default is the machine's default code page, so the digest of non-ASCII text can
        ' differ between environments.
        Dim bytes As Byte() = System.Text.Encoding.Default.GetBytes(byTexto)
        Return Convert.ToBase64String(New System.Security.Cryptography.SHA1CryptoServiceProvider().ComputeHash(bytes))
    End Function

    ''' <summary>
    ''' The checks run in order with no early exit. A state that is not listed returns "", and SE is
    ''' set to "" explicitly.
    ''' </summary>
    Private Function getURLConsulta(byUFEmit As String, byTpAmb As Integer) As String
        Dim byURLConsulta As String = ""

        If byUFEmit = "AC" Then byURLConsulta = "http://sefaznet.ac.gov.br/nfce/consulta.xhtml"
        If byUFEmit = "AM" Then byURLConsulta = "http://sistemas.sefaz.am.gov.br/nfceweb/formConsulta.do"
        If byUFEmit = "MA" Then byURLConsulta = "www.sefaz.ma.gov.br/nfce/consulta"
        If byUFEmit = "MT" Then byURLConsulta = "http://www.sefaz.mt.gov.br/nfce/consultanfce"

        ' Only BA, SP and MG depend on the environment: byTpAmb = 1 picks the first set of URLs,
        ' and any other value picks the second.
        If byTpAmb = 1 Then
            If byUFEmit = "BA" Then byURLConsulta = "www.sefaz.ba.gov.br/nfce/consulta"
            If byUFEmit = "SP" Then byURLConsulta = "https://www.nfce.fazenda.sp.gov.br/NFCeConsultaPublica"
            If byUFEmit = "MG" Then byURLConsulta = "https://portalsped.fazenda.mg.gov.br/portalnfce"
        Else
            If byUFEmit = "BA" Then byURLConsulta = "http://hinternet.sefaz.ba.gov.br/nfce/consulta"
            If byUFEmit = "SP" Then byURLConsulta = "https://www.homologacao.nfce.fazenda.sp.gov.br/consulta"
            If byUFEmit = "MG" Then byURLConsulta = "https://hportalsped.fazenda.mg.gov.br/portalnfce"
        End If

        If byUFEmit = "RN" Then byURLConsulta = "http://nfce.set.rn.gov.br/consultarNFCe.aspx"
        If byUFEmit = "RS" Then byURLConsulta = "www.sefaz.rs.gov.br/nfce/consulta"
        If byUFEmit = "SE" Then byURLConsulta = ""
        If byUFEmit = "RJ" Then byURLConsulta = "www.fazenda.rj.gov.br/nfce/consulta"
        If byUFEmit = "ES" Then byURLConsulta = "http://www.sefaz.es.gov.br/nfce/consulta"
        If byUFEmit = "PR" Then byURLConsulta = "http://www.fazenda.pr.gov.br/nfce/consulta"

        Return byURLConsulta
    End Function

    Sub DebugLog(byTexto As String)
        ' The text gets " - " and the current date and time appended before it is written.
        If fGravarLogDebug = True Then fCommander.GravarLog(byTexto & " - " & Now, True, "", "")
    End Sub

    Function RetornaCNPJAutorizadora(byCodigoAutorizadora As String,
                                     byNomeInstituicao As String) As String
        Dim bsTEFAutorizadoraCNPJ As New CentralDranolix.Net.Recordset
        Dim byAuxiliar As String

        ' The result stays "" when neither fixed name matches and the query returns no row.
        RetornaCNPJAutorizadora = ""
        If byNomeInstituicao = "SMART POS SITEF" Then
            ' Only letters and digits are kept, so "01.181.521/0001-55" becomes "01181521000155".
            RetornaCNPJAutorizadora = Regex.Replace("01.181.521/0001-55", "[^a-zA-Z0-9]", "")
            Return RetornaCNPJAutorizadora
        End If
        If byNomeInstituicao = "SMART POS GETNET" Then
            RetornaCNPJAutorizadora = Regex.Replace("10.440.482/0001-54", "[^a-zA-Z0-9]", "")
            Return RetornaCNPJAutorizadora
        End If

        ' Single quotes in the code are doubled so it can sit inside the SQL literal. Only the
        ' first returned row is read.
        bsTEFAutorizadoraCNPJ.Open("SELECT CNPJ FROM TEFAutorizadoraCNPJ WHERE CodigoAutorizadora = '" & Replace(byCodigoAutorizadora, "'", "''") & "'", dbNFE, True, 0, 10, 0, "")
        If bsTEFAutorizadoraCNPJ.EOF = False Then
            byAuxiliar = bsTEFAutorizadoraCNPJ.Fields("CNPJ").ToString
            RetornaCNPJAutorizadora = Regex.Replace(byAuxiliar, "[^a-zA-Z0-9]", "")
        End If

    End Function

    Sub TagAdiciona(ByRef byXML As String, byTag As String, byValor As String,
                    Optional byTipo As TagTipo = TagTipo.Decimal_0,
                    Optional byFormat As String = "",
                    Optional byCasasDecimal As Integer = 2)

        ' An empty byValor adds nothing, so optional tags are left out entirely.
        If byValor <> "" Then
            byXML = byXML & "<" & byTag & ">"
            Select Case byTipo
                ' A value of 3.5 with byCasasDecimal 2 is formatted with the pattern "0.00" and
                ' then passed through CPonto. CDbl throws on non-numeric text.
                Case TagTipo.Decimal_0 : byXML = byXML & CPonto(Format(CDbl(byValor), "0." & StrDup(byCasasDecimal, "0")))
                ' The time is written without a UTC offset.
                Case TagTipo.Data_Hora_3 : byXML = byXML & Format(CDate(byValor), "yyyy-MM-ddTHH:mm:ss")
                Case Else : byXML = byXML & Trim(byValor)
            End Select
            byXML = byXML & "</" & byTag & ">"
        End If

    End Sub

End Class
