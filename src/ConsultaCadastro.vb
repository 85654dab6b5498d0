' Works through pending taxpayer-registry queries in ForcliConsultaCadastro (rows with Status 0),
' asks the state tax web service about each one, and writes the answer back. Control runs from
' Processa to IniciaProcesso to LerConsultaCadastro, then to ProcessarConsultaCadastro for each
' row. That method builds a ConsCad request, calls BuscarURL (which uses ProcurarURL) to create
' the proxy and choose its address, loads the branch certificate through ObterCertificado, and
' stores the reply. The shared fields o_NFeRecepcao and fServidorSefaz are filled by BuscarURL and
' read afterwards, and fControle holds the row in progress so deeper errors can still be logged
' against it. Option Compare Text makes the string =, Select Case and InStr comparisons in this
' file case-insensitive, so "pr" matches "PR".
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Services.Description
Imports MessagingToolkit.Barcode
Imports CentralDranolix.Net

Public Class ConsultaCadastro

    Private dbNFE As Connection
    Private fCommander As CentralDranolix.Net.Commander
    ''' <summary>
    ''' Server group chosen by the last BuscarURL call. It is never reset between rows, and
    ''' ProcessarConsultaCadastro reads it to pick the type code for dhCons, dIniAtiv, dUltSit and
    ''' dBaixa.
    ''' </summary>
    Private fServidorSefaz As String = ""
    ''' <summary>
    ''' Web-service proxy declared As Object and replaced on every BuscarURL call.
    ''' ClientCertificates, url and consultaCadastro are resolved on it only at run time, so a proxy
    ''' class lacking one of them fails at the call.
    ''' </summary>
    Dim o_NFeRecepcao As Object
    ''' <summary>
    ''' Database prefix used to reach the Filial table through the NF-e connection; set once in the
    ''' constructor.
    ''' </summary>
    Private fBaseCRP As String
    ''' <summary>
    ''' Re-entry flag: while it is True, IniciaProcesso returns at once, so a second trigger during
    ''' a pass does nothing.
    ''' </summary>
    Private fRodando As Boolean = False

    ''' <summary>
    ''' Controle of the row LerConsultaCadastro is working on, and 0 when idle. Processa and
    ''' BuscarURL log against it because they get no row key as an argument. It is declared Double
    ''' and narrowed to Long when passed to ImprimeConsultaCadastro.
    ''' </summary>
    Private fControle As Double

    Public Sub New(ByVal byCommander As CentralDranolix.Net.Commander,
                   ByVal byDB As CentralDranolix.Net.Connection)
        dbNFE = byDB
        fCommander = byCommander
        fBaseCRP = "CRP0001.DBO"
    End Sub

    ''' <summary>
    ''' Any exception escaping the pass is logged against the current row and the re-entry flag is
    ''' cleared. Without this catch fRodando would stay True and every later call would return
    ''' without working. With no row in progress fControle is 0, so the UPDATE targets Controle = 0.
    ''' </summary>
    Public Sub Processa()

        Try
            IniciaProcesso()
        Catch ex As Exception
            ImprimeConsultaCadastro(fControle, "Processando NF-e: " & ex.Message, 2)
            fRodando = False
        End Try
    End Sub

    ''' <summary>
    ''' If LerConsultaCadastro throws, fRodando is left True here and only the handler in Processa
    ''' resets it.
    ''' </summary>
    Public Sub IniciaProcesso()

        Dim xNFe As New Recordset

        If fRodando Then Exit Sub

        fRodando = True

        LerConsultaCadastro()

        fRodando = False
    End Sub

    ''' <summary>
    ''' Processes every row still at Status 0 in query order. Rows leave Status 0 through the
    ''' updates ProcessarConsultaCadastro writes, so the next pass does not pick them again.
    ''' fControle is set before each call and set back to 0 after the loop.
    ''' </summary>
    Public Sub LerConsultaCadastro()
        Dim xConsulta As New Recordset
        xConsulta.Open("SELECT Controle, Filial FROM ForcliConsultaCadastro WHERE Status = 0", dbNFE)
        Do Until xConsulta.EOF
            fControle = xConsulta.Fields("Controle")
            ProcessarConsultaCadastro(xConsulta.Fields("Filial"), xConsulta.Fields("Controle"))
            xConsulta.MoveNext()
        Loop
        fControle = 0
    End Sub

    ''' <summary>
    ''' Records a message in two places: it is appended, with the time of day, to a file under
    ''' Caminho\log named with today's date as yyyy-MM-dd, and it is written into the row's Status
    ''' and Mensagem columns.
    ''' </summary>
    Public Sub ImprimeConsultaCadastro(byControle As Long, byMensagem As String, byStatus As Byte)
        Dim fUpdt As New Recordset

        ' File errors are swallowed after the handle is closed, so a missing log folder or a
        ' locked file never stops the database update below. Closing the fresh FreeFile number
        ' before opening does nothing when it is not open. Access 3 is read/write and share 3 is
        ' shared.
        Dim fNum As Integer = FreeFile()
        Try
            FileClose(fNum)
            FileOpen(fNum, fCommander.Caminho & "\log\ConsultaCadastro " & Format(Today, "yyyy-MM-dd") & ".txt", OpenMode.Append, 3, 3)
            PrintLine(fNum, "(" & TimeOfDay & ") " & byMensagem)
            FileClose(fNum)
        Catch ex As Exception
            FileClose(fNum)
        End Try

        ' The column set passes through AtribuirDataOperador before Update(False) turns it into
        ' the text placed between the table name and the WHERE clause.
        fUpdt.Clear()
        fUpdt.Add("Status", byStatus, 0)
        fUpdt.Add("Mensagem", byMensagem, 2)
        fCommander.AtribuirDataOperador(fUpdt)
        dbNFE.Execute("UPDATE ForcliConsultaCadastro " & fUpdt.Update(False) & " WHERE Controle = " & byControle)
    End Sub

    ''' <summary>
    ''' Handles one query row: it finds the branch, builds the request, prepares the proxy and
    ''' certificate, calls the service and stores the reply. Each setup failure is logged with
    ''' Status 2 and the method returns.
    ''' </summary>
    Public Sub ProcessarConsultaCadastro(byFilial As Long, byControle As Long)

        Dim xEmpresa As New Recordset
        Dim xConsulta As New Recordset

        Dim fDocumento As New XmlDocument
        Dim xCertificado As New X509Certificate2

        Dim fResponse As New DataSet

        Dim xRetorno As New Recordset

        Dim fRetorno As XmlElement
        Dim fRetornoEndereco As XmlElement

        Dim fStr As String

        ' Sent as the versao attribute of ConsCad whatever service version the proxy talks to.
        Dim fVersao As String = "2.00"

        ' The branch row supplies the certificate columns for ObterCertificado. UF and AmbienteNFE
        ' are fetched, but the address is chosen from the query row's UF with environment 1.
        xEmpresa.Open("SELECT CertificadoBase64, CertificadoSenha, Certificado, CertificadoA3Senha, CertificadoA3, UF, AmbienteNFE FROM " & fBaseCRP & ".Filial AS Filial WHERE Filial.Codigo = " & byFilial, dbNFE)

        If xEmpresa.EOF Then
            ImprimeConsultaCadastro(byControle, "Filial [" & byFilial & "] não encontrada...", 2)
            Exit Sub
        Else
            ' This is a LEFT JOIN, so a UF missing from UFRegiao still returns the row, with
            ' CodigoIBGE null; the 4.00 services need no such code.
            xConsulta.Open("SELECT ForcliConsultaCadastro.*, UFRegiao.CodigoIBGE FROM ForcliConsultaCadastro LEFT JOIN UFRegiao ON ForcliConsultaCadastro.UF = UFRegiao.Estado WHERE ForcliConsultaCadastro.Controle = " & byControle, dbNFE)
            If xConsulta.EOF Then
                ImprimeConsultaCadastro(byControle, "ForcliConsultaCadastro [" & byControle & "] não encontrado...", 2)
                Exit Sub
            Else

                ' The request is built by plain concatenation. IE, CNPJ and CPF are each added
                ' only when SoNumeros of the value is not empty; IE and CPF are sent through
                ' SoNumeros and CNPJ through TrataMascaraDocumento.
                fStr = "<?xml version=""1.0"" encoding=""UTF-8""?>"

                fStr &= "<ConsCad xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & fVersao & """>"
                fStr &= "<infCons>"
                fStr &= "<xServ>CONS-CAD</xServ>"
                fStr &= "<UF>" & xConsulta.Fields("UF") & "</UF>"
                If fCommander.SoNumeros(xConsulta.Fields("IE"), "") <> "" Then
                    fStr &= "<IE>" & fCommander.SoNumeros(xConsulta.Fields("IE"), "") & "</IE>"
                End If
                If fCommander.SoNumeros(xConsulta.Fields("CNPJ"), "") <> "" Then
                    fStr &= "<CNPJ>" & fCommander.TrataMascaraDocumento(xConsulta.Fields("CNPJ")) & "</CNPJ>"
                End If
                If fCommander.SoNumeros(xConsulta.Fields("CPF"), "") <> "" Then
                    fStr &= "<CPF>" & fCommander.SoNumeros(xConsulta.Fields("CPF"), "") & "</CPF>"
                End If
                fStr &= "</infCons>"
                fStr &= "</ConsCad>"

                ' A parse failure here is not caught in this method. It ends the
                ' LerConsultaCadastro loop and is logged by Processa.
                fDocumento.LoadXml(fStr)

                Try
                    ' This must run before the certificate is attached, because it creates a
                    ' fresh proxy in o_NFeRecepcao and sets fServidorSefaz, which picks how
                    ' the dates below are stored.
                    Call BuscarURL(xConsulta.Fields("UF"), "consultaCadastro", "", "", 1, False)
                Catch ex As Exception
                    ' BuscarURL has already logged its own detailed line before rethrowing, so
                    ' this failure leaves two log entries for the row.
                    ImprimeConsultaCadastro(byControle, "Erro carregando URL: " & ex.Message, 2)
                    Exit Sub
                End Try

                Try
                    ' A3 takes precedence: when CertificadoA3 is not blank, the Windows store is
                    ' searched; otherwise the A1 bytes from the branch row are used.
                    xCertificado = ObterCertificado(xEmpresa.Fields("CertificadoBase64"), xEmpresa.Fields("Certificado"), xEmpresa.Fields("Certificadosenha"), xEmpresa.Fields("CertificadoA3"), xEmpresa.Fields("CertificadoA3Senha"))
                Catch ex As Exception
                    ImprimeConsultaCadastro(byControle, "Erro ao carregar certificado: " & ex.Message, 2)
                    Exit Sub
                End Try

                ' An expired certificate stops the row before the proxy receives it, so no request
                ' is sent. NotAfter is compared with local Now.
                If IsDate(xCertificado.NotAfter) AndAlso xCertificado.NotAfter < Now Then
                    ImprimeConsultaCadastro(byControle, "Certificado já venceu no dia " & xCertificado.NotAfter.ToString & ". Favor substituir por outro CERTIFICADO A1. Dranolix recomenda certificado A1.", 2)
                    Exit Sub
                End If

                ' The proxy is newly created by BuscarURL for this row, so certificates do not
                ' accumulate across rows.
                o_NFeRecepcao.ClientCertificates.Add(xCertificado)

                Try
                    ' Every state, AM, MG, MS and PE included, gets a client of the 4.00
                    ' consultaCadastro operation from BuscarURL; it takes the document as is.
                    fRetorno = o_NFeRecepcao.consultaCadastro(fDocumento)

                    ' The reply is read in two ways. The DataSet infers tables named after
                    ' elements (infCons, infCad, retConsCad) and supplies the values, while the
                    ' XmlDocument is used to test which elements each infCad contains.
                    fResponse.ReadXml(XmlReader.Create(New StringReader(fRetorno.OuterXml)))
                    fDocumento.LoadXml(fRetorno.OuterXml)

                    ' Only cStat 111 or 112 is stored as a result with records (Status 3). Any
                    ' other code goes to the error branch with Status 2.
                    If fResponse.Tables("infCons").Rows(0)("cStat") = 111 Or fResponse.Tables("infCons").Rows(0)("cStat") = 112 Then
                        xRetorno.Clear()
                        xRetorno.Add("Status", 3, 0)
                        Try
                            ' A missing versao value or table is ignored, so the rest of the
                            ' header is still stored.
                            xRetorno.Add("versao", fResponse.Tables("retConsCad").Rows(0)("versao"), 2)
                        Catch ex As Exception
                        End Try
                        xRetorno.Add("Mensagem", fResponse.Tables("infCons").Rows(0)("xMotivo"), 2)
                        xRetorno.Add("cStat", fResponse.Tables("infCons").Rows(0)("cStat"), 0)
                        xRetorno.Add("xMotivo", fResponse.Tables("infCons").Rows(0)("xMotivo"), 2)
                        xRetorno.Add("verAplic", fResponse.Tables("infCons").Rows(0)("verAplic"), 2)
                        xRetorno.Add("cUF", fResponse.Tables("infCons").Rows(0)("cUF"), 0)
                        ' dhCons gets type code 3 for PR, SP, SVRS, BA and RS and code 2 for the
                        ' others. The choice follows the server picked by BuscarURL, not the
                        ' content of the reply.
                        If fServidorSefaz = "PR" Or fServidorSefaz = "SP" Or fServidorSefaz = "SVRS" Or fServidorSefaz = "BA" Or fServidorSefaz = "BA" Or fServidorSefaz = "RS" Then
                            xRetorno.Add("dhCons", fResponse.Tables("infCons").Rows(0)("dhCons"), 3)
                        Else
                            xRetorno.Add("dhCons", fResponse.Tables("infCons").Rows(0)("dhCons"), 2)
                        End If

                        fCommander.AtribuirDataOperador(xRetorno)
                        dbNFE.Execute("UPDATE ForcliConsultaCadastro " & xRetorno.Update(False) & " WHERE Controle = " & byControle)

                        ' Each infCad element becomes one record linked to this query by
                        ' ControleConsulta. Presence is checked on the XML node, but most values
                        ' come from row num of the infCad table, which relies on that table's rows
                        ' being in the same order as the elements.
                        For num As Integer = 0 To fDocumento.GetElementsByTagName("infCad").Count - 1 Step +1
                            fRetornoEndereco = fDocumento.GetElementsByTagName("infCad").Item(num)

                            xRetorno.Clear()
                            xRetorno.Add("ControleConsulta", byControle, 1)

                            If Not fRetornoEndereco.GetElementsByTagName("IE").Item(0) Is Nothing Then
                                ' Example: an RS IE of "12345678" is 8 characters, so two zeros
                                ' are prepended to give "0012345678". IEs from other states, and
                                ' RS values of 10 or more characters, pass unchanged.
                                Dim IE As String = fResponse.Tables("infCad").Rows(num)("IE")
                                If Len(IE) < 10 And fResponse.Tables("infCad").Rows(num)("UF") = "RS" Then
                                    ' colocar zeros esquerda para ficar com 10 digitos
                                    IE = StrDup(10 - Len(IE), "0") & IE
                                End If
                                xRetorno.Add("IE", IE, 2)
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("CNPJ").Item(0) Is Nothing Then
                                ' The CNPJ is left-padded to 14 digits and then masked. For
                                ' example "1234567000189" becomes "01234567000189" and then
                                ' "01.234.567/0001-89".
                                xRetorno.Add("CNPJ", Regex.Replace(fResponse.Tables("infCad").Rows(num)("CNPJ").PadLeft(14, "0"), "(.{2})(.{3})(.{3})(.{4})(.{2})", "$1.$2.$3/$4-$5"), 2)
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("CPF").Item(0) Is Nothing Then
                                ' Going through a number drops leading zeros and the format puts
                                ' them back: "01234567890" becomes 1234567890 and then
                                ' "012.345.678-90". A non-numeric value makes CDbl throw, which
                                ' sends the row to the outer catch.
                                xRetorno.Add("CPF", Format(CDbl(fResponse.Tables("infCad").Rows(num)("CPF")), "000\.000\.000\-00"), 2)
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("UF").Item(0) Is Nothing Then
                                xRetorno.Add("UF", fResponse.Tables("infCad").Rows(num)("UF"), 2)
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("cSit").Item(0) Is Nothing Then
                                xRetorno.Add("cSit", fResponse.Tables("infCad").Rows(num)("cSit"), 1)
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("indCredNFe").Item(0) Is Nothing Then
                                xRetorno.Add("indCredNFe", fResponse.Tables("infCad").Rows(num)("indCredNFe"), 1)
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("indCredCTe").Item(0) Is Nothing Then
                                xRetorno.Add("indCredCTe", fResponse.Tables("infCad").Rows(num)("indCredCTe"), 1)
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("xNome").Item(0) Is Nothing Then
                                xRetorno.Add("xNome", fResponse.Tables("infCad").Rows(num)("xNome"), 2)
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("xFant").Item(0) Is Nothing Then
                                xRetorno.Add("xFant", fResponse.Tables("infCad").Rows(num)("xFant"), 2)
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("xRegApur").Item(0) Is Nothing Then
                                xRetorno.Add("xRegApur", fResponse.Tables("infCad").Rows(num)("xRegApur"), 2)
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("CNAE").Item(0) Is Nothing Then
                                xRetorno.Add("CNAE", fResponse.Tables("infCad").Rows(num)("CNAE"), 2)
                            End If
                            ' dIniAtiv and dUltSit get type code 3 only for PR and BA, and dBaixa
                            ' gets it only for PR. All other servers store these fields with code
                            ' 2.
                            If Not fRetornoEndereco.GetElementsByTagName("dIniAtiv").Item(0) Is Nothing Then
                                If fServidorSefaz = "PR" Or fServidorSefaz = "BA" Then
                                    xRetorno.Add("dIniAtiv", fResponse.Tables("infCad").Rows(num)("dIniAtiv"), 3)
                                Else
                                    xRetorno.Add("dIniAtiv", fResponse.Tables("infCad").Rows(num)("dIniAtiv"), 2)
                                End If
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("dUltSit").Item(0) Is Nothing Then
                                If fServidorSefaz = "PR" Or fServidorSefaz = "BA" Then
                                    xRetorno.Add("dUltSit", fResponse.Tables("infCad").Rows(num)("dUltSit"), 3) 'AAAA-MM-DD
                                Else
                                    xRetorno.Add("dUltSit", fResponse.Tables("infCad").Rows(num)("dUltSit"), 2)
                                End If
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("dBaixa").Item(0) Is Nothing Then
                                If fServidorSefaz = "PR" Then
                                    xRetorno.Add("dBaixa", fResponse.Tables("infCad").Rows(num)("dBaixa"), 3)
                                Else
                                    xRetorno.Add("dBaixa", fResponse.Tables("infCad").Rows(num)("dBaixa"), 2)
                                End If
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("IEUnica").Item(0) Is Nothing Then
                                xRetorno.Add("IEUnica", fResponse.Tables("infCad").Rows(num)("IEUnica"), 2)
                            End If
                            If Not fRetornoEndereco.GetElementsByTagName("IEAtual").Item(0) Is Nothing Then
                                xRetorno.Add("IEAtual", fResponse.Tables("infCad").Rows(num)("IEAtual"), 2)
                            End If
                            ' From here fRetornoEndereco points at the ender element, so the
                            ' lookups below search only inside it. Their text is read straight
                            ' from the XML, not from the DataSet.
                            If Not fRetornoEndereco.GetElementsByTagName("ender").Item(0) Is Nothing Then
                                fRetornoEndereco = fRetornoEndereco.GetElementsByTagName("ender").Item(0)
                                If Not fRetornoEndereco.GetElementsByTagName("xLgr").Item(0) Is Nothing Then
                                    xRetorno.Add("xLgr", fRetornoEndereco.GetElementsByTagName("xLgr").Item(0).InnerText, 2)
                                End If
                                If Not fRetornoEndereco.GetElementsByTagName("nro").Item(0) Is Nothing Then
                                    xRetorno.Add("nro", fRetornoEndereco.GetElementsByTagName("nro").Item(0).InnerText, 2)
                                End If
                                If Not fRetornoEndereco.GetElementsByTagName("xCpl").Item(0) Is Nothing Then
                                    xRetorno.Add("xCpl", fRetornoEndereco.GetElementsByTagName("xCpl").Item(0).InnerText, 2)
                                End If
                                If Not fRetornoEndereco.GetElementsByTagName("xBairro").Item(0) Is Nothing Then
                                    xRetorno.Add("xBairro", fRetornoEndereco.GetElementsByTagName("xBairro").Item(0).InnerText, 2)
                                End If
                                If Not fRetornoEndereco.GetElementsByTagName("cMun").Item(0) Is Nothing Then
                                    xRetorno.Add("cMun", fRetornoEndereco.GetElementsByTagName("cMun").Item(0).InnerText, 1)
                                End If
                                If Not fRetornoEndereco.GetElementsByTagName("xMun").Item(0) Is Nothing Then
                                    xRetorno.Add("xMun", fRetornoEndereco.GetElementsByTagName("xMun").Item(0).InnerText, 2)
                                End If
                                If Not fRetornoEndereco.GetElementsByTagName("CEP").Item(0) Is Nothing Then
                                    ' Example: "01310100" becomes 1310100 and is formatted as
                                    ' "01310-100". A non-numeric CEP makes CDbl throw.
                                    xRetorno.Add("CEP", Format(CDbl(fRetornoEndereco.GetElementsByTagName("CEP").Item(0).InnerText), "00000-000"), 2)
                                End If
                            End If

                            fCommander.AtribuirDataOperador(xRetorno)
                            'aqui já se grava na tabela ForcliConsultaCadastroRetorno
                            dbNFE.Execute("ForcliConsultaCadastroRetorno", xRetorno, fCommander.IDTerminal, "", True)
                        Next
                    Else
                        ' In the error branch the header gets Status 2 and cStat, plus xMotivo
                        ' only when the reply has that element. ImprimeConsultaCadastro then
                        ' writes Mensagem and logs "cStat - xMotivo", or "Erro: cStat" when
                        ' xMotivo is absent.
                        xRetorno.Clear()
                        xRetorno.Add("Status", 2, 0)
                        xRetorno.Add("cStat", fResponse.Tables("infCons").Rows(0)("cStat"), 0)
                        If Not fDocumento.GetElementsByTagName("xMotivo").Item(0) Is Nothing Then
                            xRetorno.Add("xMotivo", fResponse.Tables("infCons").Rows(0)("xMotivo"), 2)
                        End If
                        fCommander.AtribuirDataOperador(xRetorno)
                        dbNFE.Execute("UPDATE ForcliConsultaCadastro " & xRetorno.Update(False) & " WHERE Controle = " & byControle)
                        If Not fDocumento.GetElementsByTagName("xMotivo").Item(0) Is Nothing Then
                            ImprimeConsultaCadastro(byControle, fResponse.Tables("infCons").Rows(0)("cStat") & " - " & fResponse.Tables("infCons").Rows(0)("xMotivo"), 2)
                        Else
                            ImprimeConsultaCadastro(byControle, "Erro: " & fResponse.Tables("infCons").Rows(0)("cStat"), 2)
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception during the call or the storing ends here, including a reply
                    ' without infCons. If it happens after the Status 3 update, this resets the
                    ' row to Status 2, but detail records already written stay.
                    ImprimeConsultaCadastro(byControle, "Erro no envio do comando da consulta status serviço: " & ex.Message, 2)
                    Exit Sub
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' With a blank A3 subject, the Base64 column is used when it is neither DBNull nor empty;
    ''' otherwise the Certificado text becomes bytes through Encoding.Default, and empty bytes
    ''' throw. Each successful load records NotAfter through GravaEntradaPadrao, so the date is
    ''' stored even when the caller then rejects an expired certificate.
    ''' </summary>
    Public Function ObterCertificado(ByVal byCertificadoBase64 As Object, ByVal byCertificado As String, ByVal bySenha As String, ByVal byCertificadoA3 As String, ByVal byCertificadoA3Senha As String) As X509Certificate2
        Dim xReturn As New X509Certificate2
        If Trim(byCertificadoA3) = "" Then
            Dim byTextoCertificado() As Byte
            If Not IsDBNull(byCertificadoBase64) AndAlso byCertificadoBase64 <> "" Then
                byTextoCertificado = Convert.FromBase64String(byCertificadoBase64)
            Else
                byTextoCertificado = Encoding.Default.GetBytes(byCertificado)
            End If
            If IsNothing(byTextoCertificado) Then
                Throw New Exception("Certificado Digital A1 não encontrado ou inválido")
            ElseIf byTextoCertificado.Length = 0 Then
                Throw New Exception("Certificado Digital A1 não encontrado ou inválido")
            Else
                ' The bytes are loaded as a password-protected certificate file using bySenha. Bad
                ' data or a wrong password throws, and the caller logs it.
                xReturn = New X509Certificate2(byTextoCertificado, bySenha)
                fCommander.GravaEntradaPadrao("DATA VALIDADE CERTIFICADO", xReturn.NotAfter.ToString, dbNFE, 0)
                Return xReturn
            End If
        Else
            ' If no certificate matches, this throws. The caller catches that and logs it.
            xReturn = obterCertificadoRepositorio(byCertificadoA3)
            If xReturn Is Nothing Then Throw New Exception("Certificado Digital A3 não encontrado ou inválido")
            fCommander.GravaEntradaPadrao("DATA VALIDADE CERTIFICADO", xReturn.NotAfter.ToString, dbNFE, 0)
            Return xReturn
        End If
    End Function

    ''' <summary>
    ''' Scans the current user's personal store for the first certificate whose whole Subject equals
    ''' the argument, ignoring case under Option Compare Text. It returns Nothing when none matches.
    ''' OpenExistingOnly makes Open throw if the store does not exist, and Finally closes the store
    ''' on every path.
    ''' </summary>
    Public Function obterCertificadoRepositorio(ByVal sCertificadoSubject As String) As X509Certificate2
        Dim certificado As X509Certificate2 = Nothing

        Dim store As New X509Store("My", StoreLocation.CurrentUser)
        Try
            store.Open(OpenFlags.ReadOnly Or OpenFlags.OpenExistingOnly)
            For Each c As X509Certificate2 In store.Certificates
                If c.Subject = sCertificadoSubject Then
                    certificado = c
                    Exit For
                End If
            Next
        Finally
            store.Close()
        End Try

        obterCertificadoRepositorio = certificado
    End Function

    ''' <summary>
    ''' Each per-state list holds newline-ended lines of the form
    ''' class,version,model,environment,address, with one row for environment 2 and one for 1. The
    ''' key is built the same way from the arguments, so the call from ProcessarConsultaCadastro
    ''' searches for "consultaCadastro,,,1,".
    ''' </summary>
    Public Sub BuscarURL(byUF As String, byClasse As String, byVersao As String, byModelo As String, byAmbiente As String, Optional ByVal byNacional As Boolean = False)
        Dim fURLsAM As String = ""
        Dim fURLsBA As String = ""
        Dim fURLsCE As String = ""
        Dim fURLsGO As String = ""
        Dim fURLsMG As String = ""
        Dim fURLsMS As String = ""
        Dim fURLsMT As String = ""
        Dim fURLsPE As String = ""
        Dim fURLsPR As String = ""
        Dim fURLsRS As String = ""
        Dim fURLsSP As String = ""
        Dim fURLsSVRS As String = ""

        Dim fPesquisa As String
        Dim fURL As String
        Dim fUF As String

        ' byAmbiente is a String, so the 1 passed by the caller arrives here as "1".
        fPesquisa = byClasse & "," & byVersao & "," & byModelo & "," & byAmbiente & ","

        fURLsAM &= "consultaCadastro,,,2,https://homnfe.sefaz.am.gov.br/services2/services/cadconsultacadastro2?wsdl" & vbNewLine
        fURLsAM &= "consultaCadastro,,,1,https://nfe.sefaz.am.gov.br/services2/services/cadconsultacadastro2?wsdl" & vbNewLine
        '
        fURLsBA &= "consultaCadastro,,,2,https://hnfe.sefaz.ba.gov.br/webservices/nfenw/CadConsultaCadastro2.asmx" & vbNewLine
        fURLsBA &= "consultaCadastro,,,1,https://nfe.sefaz.ba.gov.br/webservices/CadConsultaCadastro4/CadConsultaCadastro4.asmx" & vbNewLine
        '
        fURLsCE &= "consultaCadastro,,,2,https://nfeh.sefaz.ce.gov.br/nfe2/services/CadConsultaCadastro2?wsdl" & vbNewLine
        fURLsCE &= "consultaCadastro,,,1,https://nfe.sefaz.ce.gov.br/nfe4/services/CadConsultaCadastro4?wsdl" & vbNewLine
        '
        fURLsGO &= "consultaCadastro,,,2,https://homolog.sefaz.go.gov.br/nfe/services/v2/CadConsultaCadastro2?wsdl" & vbNewLine
        fURLsGO &= "consultaCadastro,,,1,https://nfe.sefaz.go.gov.br/nfe/services/CadConsultaCadastro4?wsdl" & vbNewLine
        '
        fURLsMG &= "consultaCadastro,,,2,https://hnfe.fazenda.mg.gov.br/nfe2/services/CadConsultaCadastro4?wsdl" & vbNewLine
        fURLsMG &= "consultaCadastro,,,1,https://nfe.fazenda.mg.gov.br/nfe2/services/CadConsultaCadastro4?wsdl" & vbNewLine
        '
        fURLsMS &= "consultaCadastro,,,2,https://homologacao.nfe.ms.gov.br/homologacao/services2/CadConsultaCadastro2" & vbNewLine
        fURLsMS &= "consultaCadastro,,,1,https://nfe.sefaz.ms.gov.br/ws/CadConsultaCadastro4" & vbNewLine
        '
        fURLsMT &= "consultaCadastro,,,2,https://homologacao.sefaz.mt.gov.br/nfews/v2/services/CadConsultaCadastro2" & vbNewLine
        fURLsMT &= "consultaCadastro,,,1,https://nfe.sefaz.mt.gov.br/nfews/v2/services/CadConsultaCadastro4?wsdl" & vbNewLine
        '
        fURLsPE &= "consultaCadastro,,,2,https://nfe.sefaz.pe.gov.br/nfe-service/services/CadConsultaCadastro4?wsdl" & vbNewLine
        fURLsPE &= "consultaCadastro,,,1,https://nfe.sefaz.pe.gov.br/nfe-service/services/CadConsultaCadastro4?wsdl" & vbNewLine
        '
        fURLsPR &= "consultaCadastro,,,2,https://homologacao.nfe.fazenda.pr.gov.br/nfe/CadConsultaCadastro2?wsdl" & vbNewLine
        fURLsPR &= "consultaCadastro,,,1,https://nfe.sefa.pr.gov.br/nfe/CadConsultaCadastro4?wsdl" & vbNewLine
        '
        fURLsRS &= "consultaCadastro,,,2,https://cad.sefazrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro2.asmx" & vbNewLine
        fURLsRS &= "consultaCadastro,,,1,https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx" & vbNewLine
        '
        fURLsSP &= "consultaCadastro,,,2,https://homologacao.nfe.fazenda.sp.gov.br/ws/cadconsultacadastro2.asmx" & vbNewLine
        fURLsSP &= "consultaCadastro,,,1,https://nfe.fazenda.sp.gov.br/ws/cadconsultacadastro4.asmx" & vbNewLine
        '
        fURLsSVRS &= "consultaCadastro,,,2,https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx" & vbNewLine
        fURLsSVRS &= "consultaCadastro,,,1,https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx" & vbNewLine

        ' With byNacional the key becomes "AN". No case lists it, so it falls to Case Else.
        If byNacional Then
            fUF = "AN"
        Else
            fUF = byUF
        End If

        Select Case fUF
            Case "AM"
                fURL = ProcurarURL(fURLsAM, fPesquisa)
                fServidorSefaz = "AM"
            Case "BA"
                fURL = ProcurarURL(fURLsBA, fPesquisa)
                fServidorSefaz = "BA"
            Case "GO"
                fURL = ProcurarURL(fURLsGO, fPesquisa)
                fServidorSefaz = "GO"
            Case "MG"
                fURL = ProcurarURL(fURLsMG, fPesquisa)
                fServidorSefaz = "MG"
            Case "MS"
                fURL = ProcurarURL(fURLsMS, fPesquisa)
                fServidorSefaz = "MS"
            Case "MT"
                fURL = ProcurarURL(fURLsMT, fPesquisa)
                fServidorSefaz = "MT"
            Case "PE"
                fURL = ProcurarURL(fURLsPE, fPesquisa)
                fServidorSefaz = "PE"
            Case "PR"
                fURL = ProcurarURL(fURLsPR, fPesquisa)
                fServidorSefaz = "PR"
            Case "RS"
                fURL = ProcurarURL(fURLsRS, fPesquisa)
                fServidorSefaz = "RS"
            Case "SP"
                fURL = ProcurarURL(fURLsSP, fPesquisa)
                fServidorSefaz = "SP"
            Case "AC", "AL", "AP", "DF", "ES", "PB", "PI", "RJ", "RN", "RO", "RR", "SC", "SE", "TO", "CE"
                fURL = ProcurarURL(fURLsSVRS, fPesquisa)
                fServidorSefaz = "SVRS"
            Case Else
                fURL = "http://"
        End Select

        Try
            If fServidorSefaz = "AM" Or fServidorSefaz = "MG" Or fServidorSefaz = "MS" Or fServidorSefaz = "PE" Then
                ' None of these states has a working proxy of its own in the build; SP's 4.00
                ' client, whose SOAP 1.2 binding the states share, calls the address listed above.
                o_NFeRecepcao = New consultaCadastroSP.CadConsultaCadastro4
            Else
                ' The proxy is found by name in this assembly. For example SP builds
                ' "CentralNFe.Net.consultaCadastroSP.CadConsultaCadastro4". A generated
                ' proxy's namespace must follow this pattern, or creation fails, is logged,
                ' and the error is passed on to the caller.
                o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byClasse & fServidorSefaz & ".CadConsultaCadastro4"))
            End If
        Catch ex As Exception
            ImprimeConsultaCadastro(fControle, "Erro carregando CLASSE: " & byClasse & " UF: " & byUF & " URL: " & fURL & " Erro: " & ex.Message, 2)
            Throw
        End Try

        o_NFeRecepcao.url = fURL

    End Sub

    Public Function ProcurarURL(ByVal byURLs As String, ByVal byPesquisa As String) As String
        Dim fInicio As Integer
        Dim fFinal As Integer
        Dim fPosicao As Integer
        Dim fResultado As String

        fResultado = "http://"

        fPosicao = InStr(byURLs, byPesquisa)

        If fPosicao > 0 Then
            fInicio = fPosicao
            fFinal = InStr(fInicio, byURLs, vbNewLine)
            If fFinal > 0 Then
                fResultado = Mid(byURLs, fInicio + Len(byPesquisa), fFinal - fInicio - Len(byPesquisa))
            End If
        End If

        Return fResultado
    End Function

End Class
