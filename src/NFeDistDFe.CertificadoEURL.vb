' Groups helper routines of this partial class: a summary of stored events for a note, a state
' abbreviation to numeric code map, base64 plus gzip decoding, certificate loading, endpoint
' selection and two hourly background queuers. Certificates come either from supplied bytes or,
' for A3, from the current user's store, and each load records the expiry date. BuscarURL fills
' the shared o_NFeRecepcao and o_NFeCabecMsg by reflection and gets the address from ProcurarURL,
' which reads an in-code table. ConsultaAutomatica and ConsultaAutomaticaNFSe queue one
' ConsultaNFE row per active branch and may then call ManifestoAutomatico. Option Compare Text
' makes every string =, <>, Select Case and InStr here ignore case.
Option Compare Text

Imports CentralDranolix.Net
Imports System.IO
Imports Newtonsoft.Json
Imports System.Web.Services.Protocols
Imports RestSharp
Imports System.Net.Mail
Imports MimeKit
Imports System.Web.Services

Partial Public Class NFeDistDFe

    ''' <summary>
    ''' Pega os eventos da nota na tabela LIV0000..ConsultaNFELivXML
    ''' e joga no campo Eventos da LIV0000..ConsultaNFELiv
    ''' </summary>
    ''' <param name="byControleConsultaNFE"></param>
    ''' <param name="byEmpresaLiv"></param>
    ''' <remarks></remarks>
    Private Sub ContabilidadeConsultaNFeGravaEventos(byControleConsultaNFE As Double, byEmpresaLiv As Integer)
        Dim rsEventos = New Recordset
        Dim fEventos As String = ""

        Dim rsConsultaNFeLiv = New Recordset
        fEventos = ""

        ' The company number is padded to four digits to pick the per-company database, so
        ' byEmpresaLiv = 7 reads LIV0007..ConsultaNFELivXML. Every event row for the control
        ' number is read, in whatever order the query returns them.
        rsEventos.Open("SELECT * FROM LIV" & Format(byEmpresaLiv, "0000") & "..ConsultaNFELivXML WHERE ControleConsultaNFE = " & byControleConsultaNFE, dbNFE)
        Do While Not rsEventos.EOF
            ' Entries are joined with vbNewLine only between them, so two events give "d1 - e1", a
            ' line break, then "d2 - e2", with no trailing break. With no rows, the field is
            ' written as an empty string.
            If fEventos <> "" Then
                fEventos = fEventos & vbNewLine
            End If
            fEventos = fEventos & rsEventos.Fields("DataProtocolo") & " - " & rsEventos.Fields("Evento")
            rsEventos.MoveNext()
        Loop

        rsConsultaNFeLiv.Clear()
        ' Before the text goes into the memo field, the placeholder wording in stored event
        ' descriptions is replaced with the CT-e text.
        rsConsultaNFeLiv.Add("Eventos", Replace(fEventos, "Autorizado o uso do $APP_NAME_FORMATED$", "Autorizado o uso do CT-e"), Recordset.TP.Memo) 'gambiarra para CT-e
        fCommander.AtribuirDataOperador(rsConsultaNFeLiv)

        ' rsConsultaNFeLiv.Update supplies the text between the table name and the WHERE clause.
        ' Only the Eventos field, plus anything AtribuirDataOperador put in the recordset, is
        ' written to the row whose Controle equals the control number.
        dbNFE.Execute("UPDATE LIV" & Format(byEmpresaLiv, "0000") & "..ConsultaNFELiv " & rsConsultaNFeLiv.Update & " WHERE Controle = " & byControleConsultaNFE)
    End Sub

    ''' <summary>
    ''' Maps a state abbreviation to its numeric code. Under Option Compare Text, "sp" matches like
    ''' "SP" and returns 35.
    ''' </summary>
    Private Function BuscarcUF(ByVal byUF As String) As Long
        Select Case byUF
            Case "RO"
                Return 11
            Case "AC"
                Return 12
            Case "AM"
                Return 13
            Case "RR"
                Return 14
            Case "PA"
                Return 15
            Case "AP"
                Return 16
            Case "TO"
                Return 17
            Case "MA"
                Return 21
            Case "PI"
                Return 22
            Case "CE"
                Return 23
            Case "RN"
                Return 24
            Case "PB"
                Return 25
            Case "PE"
                Return 26
            Case "AL"
                Return 27
            Case "SE"
                Return 28
            Case "BA"
                Return 29
            Case "MG"
                Return 31
            Case "ES"
                Return 32
            Case "RJ"
                Return 33
            Case "SP"
                Return 35
            Case "PR"
                Return 41
            Case "SC"
                Return 42
            Case "RS"
                Return 43
            Case "MS"
                Return 50
            Case "MT"
                Return 51
            Case "GO"
                Return 52
            Case "DF"
                Return 53
            Case "NACIONAL" 'usado para contab sempre para o aplicativo contabilidade
                Return 91
            ' Unknown or empty input gives 0 rather than an error, so callers must treat 0 as not
            ' found.
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' value must be base64 text of a gzip stream. Otherwise Convert.FromBase64String throws
    ''' FormatException or the decompression throws. The bytes are decoded as UTF-8.
    ''' </summary>
    Public Shared Function Unzip(value As String) As String
        'Read the bytes
        Dim bytes As Byte() = Convert.FromBase64String(value)

        Dim fBytesUnziped() As Byte
        Using o_StringBuilder As New System.IO.MemoryStream(bytes)
            Using gzip = New System.IO.Compression.GZipStream(o_StringBuilder, System.IO.Compression.CompressionMode.Decompress)
                ' The whole decompressed stream is copied into memory, however many reads it takes.
                Using fSaida As New System.IO.MemoryStream()
                    gzip.CopyTo(fSaida)
                    fBytesUnziped = fSaida.ToArray()
                End Using
            End Using

            ' Any trailing NUL characters are removed by TrimEnd.
            Return System.Text.Encoding.UTF8.GetString(fBytesUnziped).TrimEnd(vbNullChar)
        End Using
    End Function

    ''' <summary>
    ''' Obter certificado do base64
    ''' </summary>
    ''' <param name="byCertificadoBase64"></param>
    ''' <param name="byCertificado"></param>
    ''' <param name="byCertificadoA3"></param>
    ''' <param name="byCertificadoA3Senha"></param>
    ''' <param name="bySenha"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ObterCertificado(byCertificadoBase64 As Object, byCertificado As String, bySenha As String, byCertificadoA3 As String, byCertificadoA3Senha As String) As System.Security.Cryptography.X509Certificates.X509Certificate2
        ' Placeholder only; both branches replace it before returning.
        Dim fCertificado As New System.Security.Cryptography.X509Certificates.X509Certificate2

        ' A blank A3 identifier (after trimming spaces) selects the byte path. Any non-blank value
        ' is treated as a store subject.
        If Trim(byCertificadoA3) = "" Then
            Dim fCertificadoByte() As Byte
            ' byCertificadoBase64 is an Object so it can carry a database DBNull. IsDBNull is
            ' tested first, and AndAlso keeps the string comparison from running on DBNull.
            If Not IsDBNull(byCertificadoBase64) AndAlso byCertificadoBase64 <> "" Then
                fCertificadoByte = Convert.FromBase64String(byCertificadoBase64)
            Else
                ' Without base64 data, the certificate text becomes bytes through the system
                ' default encoding, so byCertificado must hold characters that survive that
                ' encoding.
                fCertificadoByte = System.Text.Encoding.Default.GetBytes(byCertificado)
            End If
            ' The constructor throws CryptographicException when the bytes are not a readable
            ' certificate or the password is wrong, so callers get that error instead of Nothing.
            fCertificado = New System.Security.Cryptography.X509Certificates.X509Certificate2(fCertificadoByte, bySenha)

            ' The expiry date is saved as NotAfter.ToString on each successful load, in both
            ' branches.
            fCommander.GravaEntradaPadrao("DATA VALIDADE CERTIFICADO", fCertificado.NotAfter.ToString, dbNFE)

            Return fCertificado
        Else
            fCertificado = obterCertificadoRepositorio(byCertificadoA3)
            ' The store lookup returns Nothing when no subject matches; that case becomes an
            ' exception here.
            If fCertificado Is Nothing Then Throw New Exception("Certificado Digital A3 não encontrado ou inválido")
            fCommander.GravaEntradaPadrao("DATA VALIDADE CERTIFICADO", fCertificado.NotAfter.ToString, dbNFE)
            Return fCertificado
        End If
    End Function

    ''' <summary>
    ''' Acessando o certificado pelo Subject que é CNPJ
    ''' </summary>
    ''' <param name="sCertificadoSubject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function obterCertificadoRepositorio(ByVal sCertificadoSubject As String) As System.Security.Cryptography.X509Certificates.X509Certificate2

        Dim getCertificado As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing

        ' Searches the CurrentUser "My" store; the first certificate whose whole Subject equals
        ' the argument is returned.
        Dim store As New System.Security.Cryptography.X509Certificates.X509Store("My", System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)

        Try
            ' With OpenExistingOnly, the store is not created if it is absent. The open then fails
            ' with an exception that propagates after Finally runs.
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)

            Dim certCollection As System.Security.Cryptography.X509Certificates.X509Certificate2Enumerator = store.Certificates.GetEnumerator()

            While (certCollection.MoveNext())

                Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = certCollection.Current

                ' The comparison is against the full distinguished name, so a bare document number
                ' matches only if the subject is exactly that text. Option Compare Text makes it
                ' ignore case.
                If cert.Subject = sCertificadoSubject Then
                    getCertificado = cert
                    Exit While
                End If
            End While

        Finally
            ' Closes the store even when Open or the enumeration throws.
            store.Close()
        End Try
        ' Nothing when no certificate matched.
        Return getCertificado
    End Function

    ''' <summary>
    ''' Pesquisa na informação no ServicoNatrure, e retorna a url
    ''' </summary>
    ''' <param name="byUF"></param>
    ''' <param name="byClasse"></param>
    ''' <param name="byVersao"></param>
    ''' <param name="byModelo"></param>
    ''' <param name="byAmbiente"></param>
    ''' <param name="byNacional"></param>
    ''' <remarks></remarks>
    Public Sub BuscarURL(byUF As String, byClasse As String, byVersao As String, byModelo As String, byAmbiente As String, Optional byNacional As Boolean = False)
        ' Each table line has the form class,version,model,environment,url and ends in vbNewLine.
        ' fPesquisa holds the first four fields plus a trailing comma, so asking for "3.1," cannot
        ' match a "3.10," line.
        Dim fServicos As String = ""

        Dim fServicosNacionais As String = ""
        Dim fPesquisa As String = byClasse & "," & byVersao & "," & byModelo & "," & byAmbiente & ","

        'Contabilidade usando links do RS
        fServicos = fServicos & "nfeIntegracaoContab,3.10,55,2,https://dfe-servico-homologacao.svrs.rs.gov.br/WS/NFeIntegracao/NFeIntegracao.asmx" & vbNewLine
        fServicos = fServicos & "cteIntegracaoContab,3.10,57,2,https://dfe-servico-homologacao.svrs.rs.gov.br/ws/CTeIntegracao/CTeIntegracao.asmx" & vbNewLine
        fServicos = fServicos & "nfeIntegracaoContab,3.10,55,1,https://dfe-servico.svrs.rs.gov.br/WS/NFeIntegracao/NFeIntegracao.asmx" & vbNewLine
        fServicos = fServicos & "cteIntegracaoContab,3.10,57,1,https://dfe-servico.svrs.rs.gov.br/ws/CTeIntegracao/CTeIntegracao.asmx" & vbNewLine

        'Serviços Nacionais
        fServicosNacionais = fServicosNacionais & "RecepcaoEvento,1.00,55,2,https://hom1.nfe.fazenda.gov.br/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx" & vbNewLine
        fServicosNacionais = fServicosNacionais & "NFeDistribuicaoDFe,1.00,55,2,https://hom1.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx" & vbNewLine
        fServicosNacionais = fServicosNacionais & "NfeConsultaDest,3.10,55,2,https://hom.nfe.fazenda.gov.br/NFeConsultaDest/NFeConsultaDest.asmx" & vbNewLine 'nfeConsultaNFeDest
        fServicosNacionais = fServicosNacionais & "ccgConsGTIN,1.01,55,2,https://dfe-servico.svrs.rs.gov.br/ws/ccgConsGTIN/ccgConsGTIN.asmx" & vbNewLine 'ccgConsGTIN
        fServicosNacionais = fServicosNacionais & "RecepcaoEvento,1.00,55,1,https://www.nfe.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx" & vbNewLine
        fServicosNacionais = fServicosNacionais & "NFeDistribuicaoDFe,1.00,55,1,https://www1.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx" & vbNewLine
        fServicosNacionais = fServicosNacionais & "NfeConsultaDest,3.10,55,1,https://www.nfe.fazenda.gov.br/NFeConsultaDest/NFeConsultaDest.asmx" & vbNewLine 'nfeConsultaNFeDest
        fServicosNacionais = fServicosNacionais & "ccgConsGTIN,1.01,55,1,https://dfe-servico.svrs.rs.gov.br/ws/ccgConsGTIN/ccgConsGTIN.asmx" & vbNewLine 'ccgConsGTIN

        Dim fURL As String
        Dim fUF As String = byUF

        ' byNacional overrides byUF for the table choice only; the original byUF still drives
        ' class selection below.
        If byNacional = True Then
            fUF = "AN"
        End If

        Select Case fUF
            Case "RS"
                fURL = ProcurarURL(fServicos, fPesquisa)
            Case "AN"
                fURL = ProcurarURL(fServicosNacionais, fPesquisa)
            Case Else
                fURL = "http://"
        End Select

        ' Type.GetType returns Nothing for an unknown name, and Activator.CreateInstance then
        ' throws. That error is caught and logged, and the method goes on to the header and URL
        ' steps.
        Try
            Select Case byClasse
                Case "nfeDistDFeInteresse"
                    ' byNacional is checked here along with byUF. A national call from PR
                    ' takes the national class, while other PR calls take the "PR"-prefixed one.
                    If byUF = "PR" AndAlso byNacional = False Then
                        o_NFeRecepcao = Activator.CreateInstance(System.Type.GetType("CentralNFe.Net." & byUF & byClasse & ".nfeDistDFeInteresse"))
                    Else
                        o_NFeRecepcao = Activator.CreateInstance(System.Type.GetType("CentralNFe.Net.nfeDistDFeInteresse.NFeDistribuicaoDFe"))
                    End If
                ' When byUF is "PR", neither integration class is created, so o_NFeRecepcao keeps
                ' whatever instance it already held, and that instance gets the new URL.
                Case "nfeIntegracaoContab"
                    If byUF <> "PR" Then
                        'Lib própria
                        o_NFeRecepcao = Activator.CreateInstance(System.Type.GetType("CentralNFe.Net.nfeIntegracaoContab.NFeIntegracao"))
                    End If
                Case "cteIntegracaoContab"
                    If byUF <> "PR" Then
                        'Lib própria
                        o_NFeRecepcao = Activator.CreateInstance(System.Type.GetType("CentralNFe.Net.cteIntegracaoContab.CTeIntegracao"))
                    End If
                ' For non-national PR calls the namespace is "PR" plus the class name: byClasse
                ' "RecepcaoEvento" gives namespace PRRecepcaoEvento with type RecepcaoEvento. All
                ' other calls drop the prefix.
                Case Else
                    If byUF = "PR" Then
                        If byNacional = False Then
                            o_NFeRecepcao = Activator.CreateInstance(System.Type.GetType("CentralNFe.Net." & byUF & byClasse & "." & byClasse))
                        Else
                            o_NFeRecepcao = Activator.CreateInstance(System.Type.GetType("CentralNFe.Net." & byClasse & "." & byClasse))
                        End If
                    Else
                        o_NFeRecepcao = Activator.CreateInstance(System.Type.GetType("CentralNFe.Net." & byClasse & "." & byClasse))
                    End If

            End Select
        Catch ex As Exception
            ' The log line carries the class, the state and the chosen URL; the exception is not
            ' rethrown.
            ImprimeNFEConsulta("Erro carregando CLASSE: " & byClasse & " UF: " & byUF & " URL: " & fURL & " Erro: " & ex.Message, 0, True, True, 0, False)
        End Try

        'força que todas tenha cabeçalho
        If byClasse <> "NFeDistribuicaoDFe" And byClasse <> "nfeIntegracaoContab" And byClasse <> "cteIntegracaoContab" And byClasse <> "ccgConsGTIN" Then
            If byUF = "PR" Then
                If byNacional = False Then
                    o_NFeCabecMsg = Activator.CreateInstance(System.Type.GetType("CentralNFe.Net." & byUF & byClasse & ".nfeCabecMsg"))
                Else
                    o_NFeCabecMsg = Activator.CreateInstance(System.Type.GetType("CentralNFe.Net." & byClasse & ".nfeCabecMsg"))
                End If
            Else
                o_NFeCabecMsg = Activator.CreateInstance(System.Type.GetType("CentralNFe.Net." & byClasse & ".nfeCabecMsg"))
            End If
        End If

        o_NFeRecepcao.url = fURL
    End Sub

    ''' <summary>
    ''' Procurando por uma URL especifica
    ''' </summary>
    ''' <param name="byURLs"></param>
    ''' <param name="byPesquisa"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ProcurarURL(byURLs As String, byPesquisa As String) As String
        ' Returned when the key is absent or no line break follows it.
        Dim byURL As String = "http://"
        ' InStr compares as text here, so case differences between byClasse and the table are
        ' ignored, and the first matching line wins.
        Dim byPos As Integer = InStr(byURLs, byPesquisa)

        If byPos > 0 Then
            Dim byPosF As Integer = InStr(byPos, byURLs, vbNewLine)
            If byPosF > 0 Then
                ' The URL is the text between the end of the key and the next vbNewLine. Example:
                ' for "A,1,55,2,X" plus vbNewLine and the 9-character key "A,1,55,2,", byPos = 1
                ' and byPosF = 11. Mid starts at 10 and takes 11 - 1 - 9 = 1 character, returning
                ' "X".
                byURL = Mid(byURLs, byPos + Len(byPesquisa), byPosF - byPos - Len(byPesquisa))
            End If

        End If

        Return byURL
    End Function

    ''' <summary>
    ''' Consulta Automatica em Segundo Plano
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ConsultaAutomatica()
        Dim rsFiliaisContab As New Recordset
        Dim rsFiliaisUltimaConsulta As Recordset
        ' Nothing runs when automatic querying is switched off with the value 1.
        If fNaoConsultarNFeAutomaticamente <> 1 Then

            ' fDataUlimaConsultaNFe is stored as text and read back with CDate, so it must hold a
            ' date string CDate can parse. Empty means no run has happened yet.
            If (fDataUlimaConsultaNFe = "") OrElse (DateDiff(DateInterval.Minute, CDate(fDataUlimaConsultaNFe), Now) >= 60) Then 'espera 1 hora para nova consulta
                ' The timestamp is set before any work, so even a run that fails later waits
                ' another hour.
                fDataUlimaConsultaNFe = Now
                ' Rows queued below start with Status 0. This query therefore finds the newest row
                ' of this service whose Status has changed, that has no key, and that is not dated
                ' in the future.
                rsFiliaisContab.Open("SELECT TOP 1 (DataAlt) FROM ConsultaNFE WHERE Status <> 0 AND (chNFe = '' OR chNFE IS NULL) AND xServ = 'CONSULTAR NFE DEST' AND DataAlt <= GETDATE() ORDER BY dataalt DESC", dbNFE)
                ' If that row is under 60 minutes old, the window restarts from its DataAlt. A row
                ' at 10:20 checked at 10:50 is 30 minutes old, so the method exits and the next
                ' run is allowed from 11:20.
                If (Not rsFiliaisContab.EOF) AndAlso (DateDiff(DateInterval.Minute, CDate(rsFiliaisContab.Fields("DataAlt")), Now) < 60) Then
                    'prepara a data da próxima consulta
                    fDataUlimaConsultaNFe = rsFiliaisContab.Fields("DataAlt")
                    Exit Sub
                End If

                'Verifica as filiais a serem consultadas pela contab
                rsFiliaisContab = New Recordset
                rsFiliaisUltimaConsulta = New Recordset
                ' fFilialConsultaAutomatica is inserted as-is into IN (...), so it must be a
                ' comma-separated list of branch codes such as "1,4". When it is empty, all active
                ' branches are used.
                If fFilialConsultaAutomatica <> "" Then
                    rsFiliaisContab.Open("SELECT Codigo, AmbienteNFE, Documento FROM CRP0001..Filial WHERE Inativo = 0 AND Codigo IN (" & fFilialConsultaAutomatica & ")", dbNFE)
                Else
                    rsFiliaisContab.Open("SELECT Codigo, AmbienteNFE, Documento FROM CRP0001..Filial WHERE Inativo = 0", dbNFE)
                End If

                While Not rsFiliaisContab.EOF
                    'Busca qual o último NSU que foi solicitado para esta filial
                    rsFiliaisUltimaConsulta.Clear()
                    rsFiliaisUltimaConsulta.Add("Filial", rsFiliaisContab.Fields("Codigo"), Recordset.TP.Inteiro)
                    rsFiliaisUltimaConsulta.Add("Status", 0, Recordset.TP.Inteiro)
                    rsFiliaisUltimaConsulta.Add("Versao", "1.01", Recordset.TP.Texto) '1.00/1.01 - ambiente de produção não atualizado
                    rsFiliaisUltimaConsulta.Add("tpAmb", rsFiliaisContab.Fields("AmbienteNFE"), Recordset.TP.Inteiro)
                    rsFiliaisUltimaConsulta.Add("xServ", "CONSULTAR NFE DEST", Recordset.TP.Texto)
                    rsFiliaisUltimaConsulta.Add("CNPJ", fCommander.ValNull(rsFiliaisContab.Fields("Documento"), "0"), Recordset.TP.Texto)
                    rsFiliaisUltimaConsulta.Add("indNFe", 0, Recordset.TP.Inteiro)
                    rsFiliaisUltimaConsulta.Add("indEmi", 0, Recordset.TP.Inteiro)

                    Dim rsUltimaConsultaNFeDest As New Recordset
                    rsUltimaConsultaNFeDest.Open("SELECT TOP 1 ultNSU AS UltimoNSU, cStat FROM ConsultaNFE WHERE Filial = " & rsFiliaisContab.Fields("Codigo") & " AND ISNULL(chNFe,'') = '' AND xServ = 'CONSULTAR NFE DEST' ORDER BY DataAlt DESC, ultNSU DESC", dbNFE)
                    ' The NSU comes from this branch's newest row of the same service, by DataAlt
                    ' and then by ultNSU. No row gives 0, a latest cStat of 589 restarts from 0,
                    ' and otherwise the stored ultNSU is reused.
                    If rsUltimaConsultaNFeDest.EOF Then
                        rsFiliaisUltimaConsulta.Add("ultNSU", 0, Recordset.TP.Inteiro)
                    Else
                        If fCommander.ValNull(rsUltimaConsultaNFeDest.Fields("cStat"), 0) = 589 Then
                            rsFiliaisUltimaConsulta.Add("ultNSU", 0, Recordset.TP.Inteiro)
                        Else
                            rsFiliaisUltimaConsulta.Add("ultNSU", rsUltimaConsultaNFeDest.Fields("UltimoNSU"), Recordset.TP.Inteiro) 'não pega o ultimo que falhou
                        End If
                    End If
                    fCommander.AtribuirDataOperador(rsFiliaisUltimaConsulta)
                    ' The filled recordset goes to dbNFE.Execute with the table name ConsultaNFE
                    ' and the terminal id, once per branch.
                    dbNFE.Execute("ConsultaNFE", rsFiliaisUltimaConsulta, fCommander.IDTerminal)
                    rsFiliaisContab.MoveNext()
                End While

                ' Runs only after every branch has been queued.
                If fManifestoAutomatico = 1 Then
                    ManifestoAutomatico()
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Consulta Automatica NFSe em Segundo Plano
    ''' </summary>
    Private Sub ConsultaAutomaticaNFSe()
        Dim rsFiliaisContab As New Recordset
        Dim rsFiliaisUltimaConsulta As Recordset
        If fNaoConsultarNFeAutomaticamente <> 1 Then

            ' Same hourly gate as ConsultaAutomatica, but with its own timestamp
            ' fDataUlimaConsultaNFSe. The two services are throttled separately while sharing the
            ' off switch and the branch list.
            If (fDataUlimaConsultaNFSe = "") OrElse (DateDiff(DateInterval.Minute, CDate(fDataUlimaConsultaNFSe), Now) >= 60) Then 'espera 1 hora para nova consulta
                fDataUlimaConsultaNFSe = Now
                ' Only rows of the NFSE service are checked, so a recent NF-e run does not delay
                ' this one.
                rsFiliaisContab.Open("SELECT TOP 1 (DataAlt) FROM ConsultaNFE WHERE Status <> 0 AND (chNFe = '' OR chNFE IS NULL) AND xServ = 'CONSULTAR NFSE DEST' AND DataAlt <= GETDATE() ORDER BY dataalt DESC", dbNFE)
                If (Not rsFiliaisContab.EOF) AndAlso (DateDiff(DateInterval.Minute, CDate(rsFiliaisContab.Fields("DataAlt")), Now) < 60) Then
                    'prepara a data da próxima consulta
                    fDataUlimaConsultaNFSe = rsFiliaisContab.Fields("DataAlt")
                    Exit Sub
                End If

                'Verifica as filiais a serem consultadas pela contab
                rsFiliaisContab = New Recordset
                rsFiliaisUltimaConsulta = New Recordset
                If fFilialConsultaAutomatica <> "" Then
                    rsFiliaisContab.Open("SELECT Codigo, AmbienteNFE, Documento FROM CRP0001..Filial WHERE Inativo = 0 AND Codigo IN (" & fFilialConsultaAutomatica & ")", dbNFE)
                Else
                    rsFiliaisContab.Open("SELECT Codigo, AmbienteNFE, Documento FROM CRP0001..Filial WHERE Inativo = 0", dbNFE)
                End If

                While Not rsFiliaisContab.EOF
                    'Busca qual o último NSU que foi solicitado para esta filial
                    rsFiliaisUltimaConsulta.Clear()
                    rsFiliaisUltimaConsulta.Add("Filial", rsFiliaisContab.Fields("Codigo"), Recordset.TP.Inteiro)
                    rsFiliaisUltimaConsulta.Add("Status", 0, Recordset.TP.Inteiro)
                    ' Unlike the NF-e routine, the version depends on the environment: AmbienteNFE
                    ' 2 sends "1.01" and any other value sends "1.00".
                    If rsFiliaisContab.Fields("AmbienteNFE") = 2 Then
                        rsFiliaisUltimaConsulta.Add("Versao", "1.01", Recordset.TP.Texto) '1.00/1.01 - ambiente de produção não atualizado
                    Else
                        rsFiliaisUltimaConsulta.Add("Versao", "1.00", Recordset.TP.Texto)
                    End If
                    rsFiliaisUltimaConsulta.Add("tpAmb", rsFiliaisContab.Fields("AmbienteNFE"), Recordset.TP.Inteiro)
                    rsFiliaisUltimaConsulta.Add("xServ", "CONSULTAR NFSE DEST", Recordset.TP.Texto)
                    ' Every character other than a letter or digit is removed from Documento, so
                    ' "12.345/67-8" becomes "12345678".
                    rsFiliaisUltimaConsulta.Add("CNPJ", System.Text.RegularExpressions.Regex.Replace(rsFiliaisContab.Fields("Documento").ToString(), "[^a-zA-Z0-9]", ""), Recordset.TP.Texto)
                    rsFiliaisUltimaConsulta.Add("indNFe", 0, Recordset.TP.Inteiro)
                    rsFiliaisUltimaConsulta.Add("indEmi", 0, Recordset.TP.Inteiro)

                    Dim rsUltimaConsultaNFeDest As New Recordset
                    rsUltimaConsultaNFeDest.Open("SELECT TOP 1 ultNSU AS UltimoNSU, cStat FROM ConsultaNFE WHERE Filial = " & rsFiliaisContab.Fields("Codigo") & " AND ISNULL(chNFe,'') = '' AND xServ = 'CONSULTAR NFSE DEST' ORDER BY DataAlt DESC, ultNSU DESC", dbNFE)
                    ' There is no cStat check here: the newest stored ultNSU is reused, passed
                    ' through ValNull with 0 as the fallback.
                    If rsUltimaConsultaNFeDest.EOF Then
                        rsFiliaisUltimaConsulta.Add("ultNSU", 0, Recordset.TP.Inteiro)
                    Else
                        rsFiliaisUltimaConsulta.Add("ultNSU", DranolixHelpers.ValNull(rsUltimaConsultaNFeDest.Fields("UltimoNSU"), 0), Recordset.TP.Inteiro) 'não pega o ultimo que falhou, depreciado
                    End If
                    fCommander.AtribuirDataOperador(rsFiliaisUltimaConsulta)
                    dbNFE.Execute("ConsultaNFE", rsFiliaisUltimaConsulta, fCommander.IDTerminal)
                    rsFiliaisContab.MoveNext()
                End While

                ' ManifestoAutomatico is called here too, so with the flag set it runs at the end
                ' of both the NF-e and NFS-e cycles.
                If fManifestoAutomatico = 1 Then
                    ManifestoAutomatico()
                End If

            End If

        End If

    End Sub
End Class
