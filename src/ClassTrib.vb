' Downloads the tax classification catalog (CST codes and their classTrib entries) as JSON over
' HTTPS with a client certificate, and upserts it into TabelaCST_IBS_CBS and
' TabelaClassTribImposto. Processa calls IniciaProcesso, which walks active branches in Codigo
' order, loads each branch's certificate through ObterCertificado and hands the first unexpired
' one to BuscaJsonClassTrib. That method runs at most once per day, compares the download with the
' JSON stored in a setting, and rewrites the tables only when they differ. The fRodando flag stops
' a second run from starting while one is active, and Imprime appends every message to a daily log
' file. Option Compare Text makes the string = and <> comparisons below case-insensitive,
' including the date check and the certificate Subject match.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports CentralDranolix.Net
Imports Newtonsoft.Json.Linq

Public Class ClassTrib
    Private fDB As Connection
    Private fCommander As Commander
    ''' <summary>
    ''' Guard against overlapping runs. IniciaProcesso sets it on entry and clears it on exit, and
    ''' Processa clears it when an exception escapes, so a failed run cannot leave it stuck at True.
    ''' </summary>
    Private fRodando As Boolean = False
    Private oX509Cert As New X509Certificate2
    ''' <summary>
    ''' Shared column/value list for one table row. It is a field, so each row must start with
    ''' Clear, or values from the previous row would be carried into the next INSERT or UPDATE.
    ''' </summary>
    Dim mSql As New Recordset

#Region "Construtor"
    ''' <summary>
    ''' Stores the connection and the commander. Every query, setting read and setting write in the
    ''' class goes through these two objects.
    ''' </summary>
    Public Sub New(ByVal byDB As Connection, ByVal byCommander As Commander)
        fDB = byDB
        fCommander = byCommander
    End Sub
#End Region

    ''' <summary>
    ''' Public entry point. Exceptions that escape IniciaProcesso are swallowed here without
    ''' logging, and the only recovery is resetting fRodando so the next call can run.
    ''' </summary>
    Public Sub Processa()
        Try

            Call IniciaProcesso()

        Catch ex As Exception
            fRodando = False
        End Try
    End Sub

    ''' <summary>
    ''' Finds one usable certificate and runs the download with it. It stops at the first branch
    ''' whose certificate loads and has not expired, so at most one request is made per call.
    ''' </summary>
    Private Sub IniciaProcesso()
        Dim vRS As New Recordset

        ' When a run is already active, the call returns without doing anything.
        If fRodando = False Then
            fRodando = True

            ' Only the certificate columns of active branches are read. Ordering by Codigo makes
            ' the lowest-coded branch with a valid certificate the one that is used.
            Dim vSQL As String = "Select CertificadoBase64, certificado, CertificadoSenha, CertificadoA3, CertificadoA3Senha"
            vSQL += " From CRP0001..Filial as Filial"
            vSQL += " Where Inativo = 0"
            vSQL += " Order By Codigo"

            vRS.Open(vSQL, fDB)
            Do While vRS.EOF = False
                ' Becomes True only when a certificate loaded and its NotAfter is still in the
                ' future.
                Dim vFaixaCertificadoValido As Boolean = False

                Dim vCertA1 As X509Certificate2 = Nothing
                Try
                    ' CertificadoBase64 is passed as an Object so ObterCertificado can detect a
                    ' DBNull value before it compares the field as a string.
                    vCertA1 = ObterCertificado(vRS.Fields("CertificadoBase64"), vRS.Fields("certificado"), vRS.Fields("CertificadoSenha"), vRS.Fields("CertificadoA3"), vRS.Fields("CertificadoA3Senha"))

                    If vCertA1 IsNot Nothing Then
                        ' An expired certificate is logged and the loop moves on to the next
                        ' branch.
                        If vCertA1.NotAfter < Now Then
                            Imprime("CERTIFICADO VENCEU EM [" & vCertA1.NotAfter.ToString & "].")
                        Else
                            vFaixaCertificadoValido = True
                        End If
                    End If

                Catch ex As Exception
                    ' A certificate that is missing, unreadable or has a wrong password lands
                    ' here. The error is logged and the next branch is tried.
                    Imprime("Erro ao ler Certificado. Lote:" & ex.Message)
                End Try

                If vFaixaCertificadoValido Then
                    Try
                        Call BuscaJsonClassTrib(vCertA1)
                    Catch ex As Exception
                        Imprime("Erro buscando JSON: " & ex.Message)
                        ' A failed download ends the loop as well, so the next branch's
                        ' certificate is not tried as a fallback.
                        Exit Do
                    End Try

                    'momento para sair do loop e não ficar consultando com outos certificados
                    Exit Do
                End If

                ' Reached only for branches without a valid certificate.
                vRS.MoveNext()
            Loop
            ' The same State = 1 check guards every Close in this class.
            If vRS.State = 1 Then vRS.Close()

            ' Skipped if an exception escapes the loop. In that case Processa's catch is what
            ' clears the flag.
            fRodando = False
        End If
    End Sub

    ''' <summary>
    ''' Downloads the catalog with the given client certificate and, when it differs from the stored
    ''' copy, upserts every CST and classTrib row. On full success it also replaces the stored JSON.
    ''' Every failure is logged through Imprime and none is rethrown.
    ''' </summary>
    Public Sub BuscaJsonClassTrib(ByVal clientCertificate As X509Certificate2)

        Dim vRS As New Recordset
        Dim vRS2 As New Recordset
        Dim url As String = "https://cff.svrs.rs.gov.br/api/v1/consultas/classTrib"
        Dim jsonResult As String = ""
        ' Holds the date of the last successful comparison, in yyyy-MM-dd form.
        Dim lastUpdateSQL As String = fCommander.BuscaEntradaPadrao("ClassTribDownloadJSON", fDB)

        ' A setting that is not a date forces a download. One that equals today's date in
        ' yyyy-MM-dd form skips the whole method, which limits the work to once per day.
        If IsDate(lastUpdateSQL) = False OrElse lastUpdateSQL <> Format(Date.Now, "yyyy-MM-dd") Then
            ' The JSON saved by the last successful import. It is the baseline for the comparison
            ' and is the value copied to the backup setting.
            Dim jsonNew As String = fCommander.BuscaEntradaPadrao("RegraFiscalJSONclasstrib", fDB)

            ' Força o TLS 1.1/1.2 para a chamada
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11

            ' A network or TLS failure leaves jsonResult empty, so nothing else happens and the
            ' date setting is not written. The next run therefore retries.
            Try
                ' Cria a requisição GET
                Dim request As HttpWebRequest = HttpWebRequest.Create(url)
                ' The certificate authenticates the client during the TLS handshake. It is the
                ' same certificate chosen in IniciaProcesso.
                request.ClientCertificates.Add(clientCertificate)
                request.Method = "GET"
                request.UserAgent = "Dranolix Softwares Corporativos"
                request.Accept = "application/json"
                request.KeepAlive = True

                ' Executa a requisição e lê o corpo da resposta
                Using response As HttpWebResponse = request.GetResponse()
                    Using responseStream As Stream = response.GetResponseStream()
                        Using reader As System.IO.StreamReader = New IO.StreamReader(responseStream)
                            jsonResult = reader.ReadToEnd()
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                Dim msg As String = "Falha ao consultar o endpoint (HttpWebRequest)():  " & ex.Message
                Imprime(msg)
            End Try

            ' An empty body skips the comparison and the import.
            If Not String.IsNullOrEmpty(jsonResult) Then
                Dim jsonIsDifferent As Boolean = False
                Try

                    Dim jsonNewToken As JToken = JToken.Parse(jsonResult)
                    ' When the stored JSON is empty or malformed, Parse throws and the catch
                    ' treats the data as changed. A first run with no stored copy therefore always
                    ' imports.
                    Dim jsonOldToken As JToken = JToken.Parse(jsonNew)

                    ' DeepEquals compares the token structure and values, so formatting
                    ' differences alone do not trigger a re-import.
                    If Not JToken.DeepEquals(jsonNewToken, jsonOldToken) Then
                        jsonIsDifferent = True
                    End If

                    ' The date is recorded whether or not the JSON changed. If the import below
                    ' fails, no new attempt is made until the next day.
                    fCommander.GravaEntradaPadrao("ClassTribDownloadJSON", Format(Date.Now, "yyyy-MM-dd"), fDB)
                Catch ex As Exception
                    ' A parse failure on either side counts as a change. The date write above is
                    ' skipped in that case.
                    jsonIsDifferent = True
                End Try

                ' Se o JSON for diferente, inicia o processo de atualização
                If jsonIsDifferent Then
                    ' Decides between saving the new JSON and logging that it was not saved.
                    Dim popularTabelasSucess As Boolean = False

                    ' This outer catch handles a body whose top level is not a JSON array, and
                    ' failures while writing the settings.
                    Try
                        ' Popula as Tabelas
                        Dim classTribList As JArray = JArray.Parse(jsonResult)
                        Try
                            ' Each element must be a JObject. Any other element throws, which ends
                            ' the import at that point. Rows written before it stay in the tables,
                            ' because no transaction wraps the loop.
                            For Each classTribCST As JObject In classTribList
                                ' INSERT da CST
                                Dim cstCodigo As String = classTribCST.Item("CST")?.ToString & ""
                                ' An element without a CST writes no CST row, but its
                                ' classificacoesTributarias are still imported with an empty CST
                                ' column.
                                If String.IsNullOrEmpty(cstCodigo) = False Then
                                    Call mSql.Clear()

                                    mSql.Add("Descricao", classTribCST.Item("DescricaoCST")?.ToString() & "")
                                    ' A missing indicator key falls back to 0. The value is then
                                    ' passed as the Boolean argument of Retorna_0_1, which stores
                                    ' 1 for True and 0 for False.
                                    mSql.Add("ind_gIBSCBS", Retorna_0_1(If(classTribCST.Item("IndIBSCBS"), 0)), Recordset.TP.Int)
                                    mSql.Add("ind_gIBSCBSMono", Retorna_0_1(If(classTribCST.Item("IndIBSCBSMono"), 0)), Recordset.TP.Int)
                                    mSql.Add("ind_gRed", Retorna_0_1(If(classTribCST.Item("IndRedBC"), 0)), Recordset.TP.Int)
                                    mSql.Add("ind_gDif", Retorna_0_1(If(classTribCST.Item("IndDif"), 0)), Recordset.TP.Int)
                                    mSql.Add("ind_gTransfCred", Retorna_0_1(If(classTribCST.Item("IndTransfCred"), 0)), Recordset.TP.Int)
                                    mSql.Add("ind_CredPresIBSZFM", Retorna_0_1(If(classTribCST.Item("IndCredPresIBSZFM"), 0)), Recordset.TP.Int)
                                    mSql.Add("ind_AjusteCompet", Retorna_0_1(If(classTribCST.Item("IndAjusteCompet"), 0)), Recordset.TP.Int)
                                    mSql.Add("ind_RedAliq", Retorna_0_1(If(classTribCST.Item("IndRedAliq"), 0)), Recordset.TP.Int)

                                    ' Called after all data columns are added, so whatever it
                                    ' appends is included in both the INSERT and the UPDATE.
                                    Call fCommander.AtribuirDataOperador(mSql)

                                    ' Doubling single quotes keeps a quote inside the code from
                                    ' ending the SQL literal.
                                    vRS.Open("Select Codigo From TabelaCST_IBS_CBS Where Codigo = '" & Replace(cstCodigo, "'", "''") & "'", fDB)
                                    If vRS.EOF Then
                                        ' Codigo is added only for the INSERT, so the UPDATE never
                                        ' rewrites the key.
                                        mSql.Add("Codigo", cstCodigo)
                                        fDB.Execute("Insert Into TabelaCST_IBS_CBS " & mSql.Insert)
                                    Else
                                        ' The UPDATE reuses the same column list and targets the
                                        ' row by its escaped code.
                                        fDB.Execute("Update TabelaCST_IBS_CBS " & mSql.Update & " Where Codigo = '" & Replace(cstCodigo, "'", "''") & "'")
                                    End If
                                    ' The recordset is closed before the next element reopens it.
                                    If vRS.State = 1 Then vRS.Close()

                                End If

                                ' INSERT da classTrib
                                Dim classificacoesTributarias As JToken = classTribCST.Item("classificacoesTributarias")
                                ' A missing or empty classificacoesTributarias array skips the
                                ' classTrib part for this CST.
                                If classificacoesTributarias IsNot Nothing AndAlso classificacoesTributarias.HasValues Then
                                    ' Each entry is upserted by its cClassTrib code, following the
                                    ' same lookup, INSERT or UPDATE pattern used for the CST rows.
                                    For Each classTrib As JToken In CType(classificacoesTributarias, IEnumerable(Of JToken))
                                        Dim classTribCodigo As String = classTrib.Item("cClassTrib")?.ToString & ""
                                        If String.IsNullOrEmpty(classTribCodigo) = False Then
                                            Call mSql.Clear()

                                            mSql.Add("Nome", classTrib.Item("DescricaoClassTrib")?.ToString & "")
                                            ' The parent element's CST code and description are
                                            ' copied onto every classTrib row. This is how each
                                            ' classification is linked to its CST.
                                            mSql.Add("CST", cstCodigo)
                                            mSql.Add("CSTDescricao", classTribCST.Item("DescricaoCST")?.ToString & "")
                                            mSql.Add("TipoAliquota", classTrib.Item("TipoAliquota")?.ToString & "")
                                            ' The reduction percentages are stored as numbers, and
                                            ' a missing key becomes 0.
                                            mSql.Add("pRedIBS", If(classTrib.Item("pRedIBS"), 0), Recordset.TP.Num)
                                            mSql.Add("pRedCBS", If(classTrib.Item("pRedCBS"), 0), Recordset.TP.Num)
                                            mSql.Add("ind_RedutorBC", Retorna_0_1(If(classTrib.Item("IndRedutorBC"), 0)), Recordset.TP.Int)
                                            mSql.Add("ind_gTribRegular", Retorna_0_1(If(classTrib.Item("IndTribRegular"), 0)), Recordset.TP.Int)
                                            mSql.Add("ind_CredPres", Retorna_0_1(If(classTrib.Item("IndCredPresOper"), 0)), Recordset.TP.Int)
                                            mSql.Add("indEstornoCred", Retorna_0_1(If(classTrib.Item("IndEstornoCred"), 0)), Recordset.TP.Int)
                                            mSql.Add("MonofasiaSujeitaRetencao", Retorna_0_1(If(classTrib.Item("MonofasiaSujeitaRetencao"), 0)), Recordset.TP.Int)
                                            mSql.Add("MonofasiaRetidaAnt", Retorna_0_1(If(classTrib.Item("MonofasiaRetidaAnt"), 0)), Recordset.TP.Int)
                                            mSql.Add("MonofasiaDiferimento", Retorna_0_1(If(classTrib.Item("MonofasiaDiferimento"), 0)), Recordset.TP.Int)
                                            mSql.Add("MonofasiaPadrao", Retorna_0_1(If(classTrib.Item("MonofasiaPadrao"), 0)), Recordset.TP.Int)
                                            ' These four columns read the same JSON keys as the
                                            ' Monofasia columns above, so each pair holds the same
                                            ' 0 or 1 value.
                                            mSql.Add("indMonoReten", Retorna_0_1(If(classTrib.Item("MonofasiaSujeitaRetencao"), 0)), Recordset.TP.Int)
                                            mSql.Add("indMonoRet", Retorna_0_1(If(classTrib.Item("MonofasiaRetidaAnt"), 0)), Recordset.TP.Int)
                                            mSql.Add("indMonoDif", Retorna_0_1(If(classTrib.Item("MonofasiaDiferimento"), 0)), Recordset.TP.Int)
                                            mSql.Add("indMono", Retorna_0_1(If(classTrib.Item("MonofasiaPadrao"), 0)), Recordset.TP.Int)
                                            mSql.Add("indNFe", Retorna_0_1(If(classTrib.Item("IndNFe"), 0)), Recordset.TP.Int)
                                            mSql.Add("indNFCe", Retorna_0_1(If(classTrib.Item("IndNFCe"), 0)), Recordset.TP.Int)
                                            mSql.Add("indCTe", Retorna_0_1(If(classTrib.Item("IndCTe"), 0)), Recordset.TP.Int)
                                            mSql.Add("indCteOS", Retorna_0_1(If(classTrib.Item("IndCTeOS"), 0)), Recordset.TP.Int)
                                            mSql.Add("indBPe", Retorna_0_1(If(classTrib.Item("IndBPe"), 0)), Recordset.TP.Int)
                                            mSql.Add("indBPeTM", Retorna_0_1(If(classTrib.Item("IndBPeTM"), 0)), Recordset.TP.Int)
                                            mSql.Add("indNF3e", Retorna_0_1(If(classTrib.Item("IndNF3e"), 0)), Recordset.TP.Int)
                                            mSql.Add("indNFCom", Retorna_0_1(If(classTrib.Item("IndNFCom"), 0)), Recordset.TP.Int)
                                            mSql.Add("indNFSe", Retorna_0_1(If(classTrib.Item("IndNFSE"), 0)), Recordset.TP.Int)
                                            mSql.Add("indBPeta", Retorna_0_1(If(classTrib.Item("IndBPeTA"), 0)), Recordset.TP.Int)
                                            mSql.Add("indNFAg", Retorna_0_1(If(classTrib.Item("IndNFAg"), 0)), Recordset.TP.Int)
                                            mSql.Add("indNFSVIA", Retorna_0_1(If(classTrib.Item("IndNFSVIA"), 0)), Recordset.TP.Int)
                                            mSql.Add("indNFABI", Retorna_0_1(If(classTrib.Item("IndNFABI"), 0)), Recordset.TP.Int)
                                            mSql.Add("indNFGas", Retorna_0_1(If(classTrib.Item("IndNFGas"), 0)), Recordset.TP.Int)
                                            mSql.Add("indDERE", Retorna_0_1(If(classTrib.Item("IndDERE"), 0)), Recordset.TP.Int)
                                            mSql.Add("IndPercentualDiferencaBioCombustivel", Retorna_0_1(If(classTrib.Item("IndPercentualDiferencaBioCombustivel"), 0)), Recordset.TP.Int)
                                            mSql.Add("IndDIR", Retorna_0_1(If(classTrib.Item("IndDIR"), 0)), Recordset.TP.Int)
                                            mSql.Add("IndDUIMP", Retorna_0_1(If(classTrib.Item("IndDUIMP"), 0)), Recordset.TP.Int)
                                            mSql.Add("TipoReceitaBrutaSN", classTrib.Item("TipoReceitaBrutaSN")?.ToString & "")

                                            Call fCommander.AtribuirDataOperador(mSql)

                                            ' vRS2 is the lookup recordset for the classTrib rows,
                                            ' just as vRS is for the CST rows.
                                            vRS2.Open("Select Codigo From TabelaClassTribImposto Where Codigo = '" & Replace(classTribCodigo, "'", "''") & "'", fDB)
                                            If vRS2.EOF Then
                                                mSql.Add("Codigo", classTribCodigo)
                                                fDB.Execute("Insert Into TabelaClassTribImposto " & mSql.Insert)
                                            Else
                                                fDB.Execute("Update TabelaClassTribImposto " & mSql.Update & " Where Codigo = '" & Replace(classTribCodigo, "'", "''") & "'")
                                            End If
                                            If vRS2.State = 1 Then vRS2.Close()

                                        End If
                                    Next
                                End If
                            Next

                            ' Reached only after every element and every nested entry has been
                            ' processed without an exception.
                            popularTabelasSucess = True
                        Catch ex As Exception
                            Dim msg As String = "Falha ao popular a tabela com JSON: " & ex.Message
                            Imprime(msg)
                            ' Closes whichever lookup recordset was open when the exception
                            ' occurred.
                            If vRS.State = 1 Then vRS.Close()
                            If vRS2.State = 1 Then vRS2.Close()

                            popularTabelasSucess = False
                        End Try

                        ' Se tudo deu certo, salva o novo JSON
                        If popularTabelasSucess = True Then
                            ' The previous JSON is backed up before it is overwritten, so the two
                            ' settings always hold the last two successful imports.
                            fCommander.GravaEntradaPadrao("RegraFiscalJSONclasstribANT", jsonNew, fDB)     'guarda o anterior para ter um backup que pode ser feito diretamente do Windows
                            ' The new JSON is stored only after a complete import. After a partial
                            ' failure the stored copy stays unchanged, so the next day's
                            ' comparison differs again and the import is repeated.
                            fCommander.GravaEntradaPadrao("RegraFiscalJSONclasstrib", jsonResult, fDB)

                            Dim msg As String = "Tabelas fiscais atualizadas com sucesso."
                            Imprime(msg)
                        Else
                            Dim msg As String = "O JSON não foi salvo pois ocorreram erros durante a importação."
                            Imprime(msg)
                        End If
                    Catch ex As Exception
                        ' The message mentions saving, but this catch also receives a body that is
                        ' not a JSON array.
                        Dim msg As String = "Falha ao GRAVAR o novo JSON no banco: " & ex.Message
                        Imprime(msg)
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drops both fiscal tables, recreates them with a fixed column layout, and then writes a
    ''' marker setting. Any exception outside the DROP statements is logged, and the steps after it
    ''' are skipped.
    ''' </summary>
    Private Sub RecriarEstruturaTabelasFiscais(db As Connection, commander As Object)
        'caso de erro de estrutura, vale a pena fazer o drop e recriar a tabela com a estrutura sugerida aqui
        'no dropdrop não teve pretenção de deixar só as colunas, então a estrutura nova original foi mantida

        Dim cSql As String = ""
        Try
            ' DROP errors are ignored so that a missing table does not stop the CREATE.
            Try
                db.Execute("Drop table TabelaCST_IBS_CBS")
            Catch ex As Exception
            End Try
            cSql = ""
            cSql += " CREATE TABLE [dbo].[TabelaCST_IBS_CBS]("
            cSql += "    [Codigo] [varchar](5) NOT NULL PRIMARY KEY,"
            cSql += "    [Descricao] [varchar](100) NULL,"
            cSql += "    [ind_gIBSCBS] [tinyint] NULL,"
            cSql += "    [ind_gIBSCBSMono] [tinyint] NULL,"
            cSql += "    [ind_gRed] [tinyint] NULL,"
            cSql += "    [ind_gDif] [tinyint] NULL,"
            cSql += "    [ind_gTransfCred] [tinyint] NULL,"
            cSql += "    [ind_CredPresIBSZFM] [tinyint] NULL,"
            cSql += "    [ind_AjusteCompet] [tinyint] NULL,"
            cSql += "    [ind_RedAliq] [tinyint] NULL,"
            cSql += "    [DataAlt] [datetime] NULL,"
            cSql += "    [OperadorAlt] [int] NULL,"
            cSql += "    [DataTransmissao] [datetime] NULL,"
            cSql += "    [id] [float] NULL)"
            ' When this CREATE fails, control jumps to the outer catch, so the second table and
            ' the marker setting are not processed.
            db.Execute(cSql)

            Try
                db.Execute("Drop table TabelaClassTribImposto")
            Catch ex As Exception
            End Try
            cSql = ""
            cSql += " CREATE TABLE [dbo].[TabelaClassTribImposto]("
            ' Codigo is the primary key, the same column that BuscaJsonClassTrib uses to choose
            ' between INSERT and UPDATE.
            cSql += "    [Codigo] [varchar](6) NOT NULL PRIMARY KEY ,"
            cSql += "    [Nome] [varchar](1000) NULL,"
            cSql += "    [DescricaoCompleta] [varchar](1000) NULL,"
            cSql += "    [CST] [varchar](3) NULL,"
            cSql += "    [CSTdescricao] [varchar](100) NULL,"
            cSql += "    [Lei] [varchar](50) NULL,"
            cSql += "    [LeiRedacao] [text] NULL,"
            cSql += "    [TipoAliquota] [varchar](50) NULL,"
            cSql += "    [pRedIBS] [varchar](3) NULL,"
            cSql += "    [pRedCBS] [varchar](3) NULL,"
            cSql += "    [ind_RedutorBC] [varchar](3) NULL,"
            cSql += "    [ind_gTribRegular] [tinyint] NULL,"
            cSql += "    [ind_CredPres] [tinyint] NULL,"
            cSql += "    [indMono] [tinyint] NULL,"
            cSql += "    [indMonoReten] [tinyint] NULL,"
            cSql += "    [indMonoRet] [tinyint] NULL,"
            cSql += "    [indMonoDif] [tinyint] NULL,"
            cSql += "    [indEstornoCred] [tinyint] NULL,"
            cSql += "    [CreditoPara] [varchar](300) NULL,"
            cSql += "    [InicioValidade] [datetime] NULL,"
            cSql += "    [FimValidade] [datetime] NULL,"
            cSql += "    [indNFe] [tinyint] NULL,"
            cSql += "    [indNFCe] [tinyint] NULL,"
            cSql += "    [indCTe] [tinyint] NULL,"
            cSql += "    [indCteOS] [tinyint] NULL,"
            cSql += "    [indBPe] [tinyint] NULL,"
            cSql += "    [indBPeTM] [tinyint] NULL,"
            cSql += "    [indNF3e] [tinyint] NULL,"
            cSql += "    [indNFCom] [tinyint] NULL,"
            cSql += "    [indNFSe] [tinyint] NULL,"
            cSql += "    [indBPeta] [tinyint] NULL,"
            cSql += "    [indNFAg] [tinyint] NULL,"
            cSql += "    [indNFSVIA] [tinyint] NULL,"
            cSql += "    [indNFABI] [tinyint] NULL,"
            cSql += "    [indNFGas] [tinyint] NULL,"
            cSql += "    [indDERE] [tinyint] NULL,"
            cSql += "    [DataAlt] [datetime] NULL,"
            cSql += "    [DataTransmissao] [datetime] NULL,"
            cSql += "    [OperadorAlt] [int] NULL,"
            cSql += "    [id] [float] NULL)"
            db.Execute(cSql)          'o .vb está chamando uma function que já cria o padrão, aqui garante para rodar a atualização da eztrutura atual

            ' commander is typed as Object, so this call is resolved at run time. The marker is
            ' written only after both tables were created.
            Call commander.GravaEntradaPadrao("RegraFiscal_AjustaEstrutura_13112025", "1", db)          'roda a function que garante atualização das tabelas com o padrão atual

        Catch ex As Exception
            Dim msg As String = "Falha ao recriar a estrutura das tabelas fiscais. " & ex.Message
            Imprime(msg)

        End Try

    End Sub

    ''' <summary>
    ''' Converts a Boolean to the 1 or 0 stored in the Int indicator columns.
    ''' </summary>
    Public Function Retorna_0_1(ByVal byValor As Boolean) As Integer
        If byValor Then
            Return 1
        Else
            Return 0
        End If
    End Function

#Region "GetCertificados"
    ''' <summary>
    ''' Loads the signing certificate. A non-blank A3 subject takes priority and is looked up in the
    ''' Windows store. Otherwise an A1 file is built from the Base64 column, or from the raw
    ''' certificado text when that column is null or empty. Both paths record the expiry date in a
    ''' setting, and both throw when no certificate can be found.
    ''' </summary>
    Public Function ObterCertificado(byCertificadoBase64 As Object, byCertificado As String, bySenha As String, byCertificadoA3 As String, byCertificadoA3Senha As String) As X509Certificate2
        Dim certA1 As New X509Certificate2
        ' This initial value is replaced on both branches below before it is used.
        Dim CertBytes() As Byte = System.Text.Encoding.Default.GetBytes(byCertificado)

        ' A value made only of spaces counts as no A3 certificate.
        If Trim(byCertificadoA3) <> "" Then
            'se tem um certificado em A3 cadastrado deve dar prioridade a ele, ele que vai usar para assinar
            certA1 = obterCertificadoRepositorio(byCertificadoA3)       'string exata com espaços do local onde está o certificado no repositório do Windows
            ' If no store certificate matches, this throws. The caller logs that and tries the
            ' next branch.
            If certA1 Is Nothing Then Throw New Exception("Certificado Digital A3 não encontrado ou inválido")
            ' The expiry date is recorded as text in the DATA VALIDADE CERTIFICADO setting.
            Call fCommander.GravaEntradaPadrao("DATA VALIDADE CERTIFICADO", certA1.NotAfter.ToString, fDB)

            Return certA1
        End If

        ' Preferencia para o Certificado criptografado no banco de dados.
        If Not IsDBNull(byCertificadoBase64) AndAlso byCertificadoBase64 <> "" Then
            ' Este certificado esta criptografado no banco de dados.
            CertBytes = Convert.FromBase64String(byCertificadoBase64)
        Else
            ' The raw field is turned into bytes with the system's default code page, so the
            ' result depends on the machine's locale.
            CertBytes = System.Text.Encoding.Default.GetBytes(byCertificado)
        End If

        ' Reached when both sources are empty. The caller logs the exception and moves on to the
        ' next branch.
        If IsNothing(CertBytes) OrElse CertBytes.Length = 0 Then
            Throw New Exception("Certificado Digital A1 não encontrado ou inválido")
        End If

        ' MachineKeySet keeps the private key in the machine store. The key is removed when
        ' the object is released.
        Dim chavePrivada As X509KeyStorageFlags = X509KeyStorageFlags.MachineKeySet
        ' A wrong password or corrupt bytes make this constructor throw, and the exception is
        ' passed up to the caller.
        certA1 = New X509Certificate2(CertBytes, bySenha, chavePrivada)
        ' A vantagem em usar o UserKeySet é que você pode manipular chaves sem pedir permissão
        ' assim como pode manipular Certificados. A desvantagem é que todos os aplicativos
        ' suspeitos podem tentar comprometer os seus Certificados, se alguem conseguir
        ' acesso a sua conta de usuário.. E neste caso o MachineKeySet passa a ser interessante.
        ' Cabe apenas a você decidir o que atende melhor as suas necessidades de segurança.. :-) 

        Call fCommander.GravaEntradaPadrao("DATA VALIDADE CERTIFICADO", certA1.NotAfter.ToString, fDB)

        Return certA1

    End Function

    ''' <summary>
    ''' Returns the first certificate whose Subject equals the given text, or Nothing when none
    ''' matches. Because of Option Compare Text, the match ignores case but not spacing.
    ''' </summary>
    Public Function obterCertificadoRepositorio(ByVal sCertificadoSubject As String) As X509Certificate2
        ' Objetivo: Identificar o Certificado de assinatura
        '       Repositorio: Obaterá do certifcado ICP Brasil no Reposiório do Windows.
        obterCertificadoRepositorio = Nothing
        ' The Personal store of the current user is searched, so the account the process runs
        ' under decides which certificates are visible.
        Dim X509Store As X509Store = New X509Store("My", StoreLocation.CurrentUser)
        Try
            ' Abro o Certificato Somente Leitura
            X509Store.Open(OpenFlags.ReadOnly Or OpenFlags.OpenExistingOnly)
            ' Carrega os certificados da Loja
            Dim msCer As X509Certificate2Enumerator = X509Store.Certificates.GetEnumerator
            While msCer.MoveNext
                ' Se o Nome na propriedade Subject do Certificado for igual ao da Configuração do AN é o certificado usado
                If msCer.Current.Subject = sCertificadoSubject Then
                    ' retorna o Certificado da Empresa fornecedora
                    Return (msCer.Current)
                End If
            End While
        Finally
            ' The store is closed both after a match is returned and after an exception.
            X509Store.Close()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Appends a line with the time of day to log\ClassTrib plus today's date in yyyy-MM-dd form
    ''' plus .txt, under the application directory, which gives one file per day. Any I/O error is
    ''' swallowed, so a missing log folder silently drops the message.
    ''' </summary>
    Public Sub Imprime(ByRef byMSG As String)
        ' FreeFile returns a file number that is not currently in use.
        Dim mArquivo As Integer = FreeFile()

        Try
            ' Closes the number first, in case an earlier write left it open.
            FileClose(mArquivo)

            FileOpen(mArquivo, My.Application.Info.DirectoryPath & "\log\ClassTrib " & Format(Today, "yyyy-MM-dd") & ".txt", OpenMode.Append, OpenAccess.ReadWrite, OpenShare.Shared)
            ' Each entry is prefixed with the time of day in parentheses.
            PrintLine(mArquivo, "(" & TimeOfDay & ") " & byMSG)
            FileClose(mArquivo)
        Catch ex As Exception
            FileClose(mArquivo)
        End Try
    End Sub
End Class
