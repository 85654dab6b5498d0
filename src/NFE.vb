' Drives the NF-e processing cycle for every branch that has pending work: authorisation returns,
' sending, cancelling, number voiding, correction letters (CCe) and DANFE files. The constructor
' prepares state shared by all steps: the database connection, the database-name prefixes, the XML
' repository folder and the helper objects. IniciaProcesso picks the branches to serve, builds
' each branch's row with SQLFilialNFE and passes that row to each step in a fixed order. Each step
' runs its own query for its rows, so a step only acts when its own data is pending. Processa is
' the entry point that keeps a failed cycle from blocking the next one.
Option Compare Text

#Region "Imports"

Imports System.Windows.Forms
Imports CentralDranolix.Net
Imports System
Imports System.Net
Imports System.IO
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml

Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization
Imports RestSharp
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports zxing
Imports zxing.common
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions.Regex
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Security.Policy

#End Region

Partial Public Class NFE

#Region "Variáveis, objetos e construtores"

    ''' <summary>
    ''' Text fields are compared case-insensitively because of Option Compare Text, so branch
    ''' settings such as VersaoNfe match in any letter case.
    ''' </summary>
    Dim fVersaoCarregada As String = ""
    Dim fControle As String
    Private xmlNameSpace As String = "http://www.portalfiscal.inf.br/nfe"
    Dim ferrControle As Double
    Dim ds As New DataSet
    Dim dbNFE As Connection
    Dim fCodigoOperador As Long
    ''' <summary>
    ''' Re-entry guard. IniciaProcesso sets it at the start and clears it at the end, and Processa
    ''' also clears it when an exception ends a cycle early.
    ''' </summary>
    Dim fRodando As Boolean = False
    ''' <summary>
    ''' Stays 0 here, so SalvarPDF adds no terminal filter unless something sets this to a value
    ''' above zero.
    ''' </summary>
    Dim fTerminal As Long = 0
    ''' <summary>
    ''' Database prefixes that are joined into the SQL text. SQLFilialNFE reads branch data through
    ''' the CRP prefix, and SalvarPDF reads MovimentoNFE through the Cupom prefix.
    ''' </summary>
    Dim fBaseCRP As String
    Dim fBaseCupom As String
    Dim fBaseNFE As String
    ''' <summary>
    ''' Extra SQL appended to the SalvarPDF query. The constructor sets it to empty text, so it adds
    ''' nothing by default.
    ''' </summary>
    Dim fRestricao As String
    Dim fCommander As Commander
    Dim ftblEmpresa As New Recordset
    Dim fServidorSefaz As String = ""
    Dim fRepositorio As String
    Dim fEnviarEmailModoNovo As Integer
    Dim fGNREAutomatica As Byte          'Verifica se o sistema irá permitir salvar automaticamente a imagem GNRE.
    Dim o_NFeRecepcao As Object
    Dim o_NFeCabecMsg As Object
    Dim fGravarLogDebug As Boolean = True
    Dim fInformaTagReformaTributaria As Boolean = False
    Private fNFSeNac As NFSeNacional
    Private fNfeDistDFe As NFeDistDFe

    Public Sub New(ByVal byCommander As Commander, ByVal byDB As Connection)
        ' Applied process-wide through ServicePointManager. The callback accepts a server
        ' certificate only when the handshake reports no policy errors at all.
        ServicePointManager.ServerCertificateValidationCallback = Function(se As Object, cert As X509Certificate, chain As X509Chain, sslerror As System.Net.Security.SslPolicyErrors) sslerror = System.Net.Security.SslPolicyErrors.None
        dbNFE = byDB
        fCommander = byCommander

        ftblEmpresa.Open("select * from empresa", dbNFE)
        ' Marks pending NF-e rows (status 0 with a branch) that have no matching Movimento row as
        ' status 2 with an error text, so later cycles do not pick them up as work.
        dbNFE.Execute("update MovimentoNFE set Status = 2, MensagemErro = 'SEM REGISTRO NA TABELA MOVIMENTO' from movimentonfe full outer join movimento on movimentonfe.controle = movimento.controle where movimento.controle is null and movimentonfe.FilialNFE > 0 and movimentonfe.status = 0")
        fRestricao = ""
        fBaseCRP = "CRP0001.DBO"
        fBaseCupom = "GERAL.DBO"
        fBaseNFE = "NFE.DBO"

        ' The service status check runs only when the commander has a terminal id. It runs once
        ' for each branch that has UsarNFe = 1, always for model 55 and today's date.
        If byCommander.IDTerminal > 0 Then
            Dim tblFilial As New Recordset
            tblFilial.Open("select codigo from " & fBaseCRP & ".Filial where UsarNFe = 1", dbNFE)

            While Not tblFilial.EOF
                tblFilial.Clear()
                tblFilial.Add("Filial", tblFilial.Fields("Codigo"))
                tblFilial.Add("ModeloNFe", 55)
                tblFilial.Add("DataSolicitacao", Today, Recordset.TP.DateType)
                fCommander.AtribuirDataOperador(tblFilial)
                ' Runs the stored procedure NFeStatusServico with the parameter set built above
                ' and the terminal id.
                dbNFE.Execute("NFeStatusServico", tblFilial, fCommander.IDTerminal)
                tblFilial.MoveNext()
            End While
        End If

        ' Repository root shared by all branches. SalvarPDF adds per-branch, per-month and
        ' per-model subfolders below it.
        fRepositorio = fCommander.Caminho & "\Repositorio\"
        fCommander.GravaEntradaPadrao("XMLRepositorio1", fRepositorio, dbNFE)
        ' A failure while creating the folder is caught and ignored, so construction continues
        ' even if the folder is still missing.
        Try
            If Directory.Exists(fRepositorio) = False Then
                Directory.CreateDirectory(fRepositorio)
            End If
        Catch ex As Exception

        End Try
        GravaRepositorioAntigos()

        ' Both settings go through ValNull with "**", so a missing entry is replaced before it is
        ' stored in the numeric fields.
        fEnviarEmailModoNovo = fCommander.ValNull(fCommander.BuscaEntradaPadrao("ModoNovoBoletoPDF", dbNFE), "**")
        fGNREAutomatica = fCommander.ValNull(fCommander.BuscaEntradaPadrao("NFEImpressaoGNREAutomatica", dbNFE), "**")

        '*********************************************************************************
        'Necessário para que a cada solicitação do ImportarXML o sistema chame
        fNfeDistDFe = New NFeDistDFe(fCommander, dbNFE)

        ' Both helpers get the same connection and commander as this class, so their work shares
        ' this class's database session.
        fNFSeNac = New NFSeNacional(dbNFE, fCommander)
    End Sub

    Public Sub Processa()

        ' Any exception from a cycle is printed with the current fControle and fRodando is reset.
        ' Without the reset, the guard in IniciaProcesso would skip every later call.
        Try
            IniciaProcesso()
        Catch ex As Exception
            Imprime("Processando NF-e: " & ex.Message, fControle)
            fRodando = False
        End Try

    End Sub

    '*********************************************************************************************************************************************
    'Refactoring para retornar o SecurityProtocolType que será utilizado SomenteNaEntrada.
    '*********************************************************************************************************************************************
    Function BuscarSecuryProtocol() As SecurityProtocolType
        ' Always TLS 1.2. IniciaProcesso applies this value globally at the start of each cycle,
        ' before any web service call.
        Return SecurityProtocolType.Tls12
    End Function

    '*********************** FUNÇÕES DE ROTINAS ************************
    '*******************************************************************

    Public Sub IniciaProcesso()

        ' A call that arrives while a cycle is running returns at once instead of processing the
        ' same rows twice.
        If fRodando = True Then Exit Sub
        fRodando = True

        Dim sSql As String
        Dim tblFilial As New Recordset
        Dim tblRegistros As New Recordset

        '--------------------------------------------------------------------
        'Refactoring para realizar configuração do SecurityPaotocol de forma global.
        '--------------------------------------------------------------------
        fControle = 0
        ' Set process-wide, so it also affects the helper objects and any other HTTP client in the
        ' process.
        ServicePointManager.SecurityProtocol = BuscarSecuryProtocol()

        ' Picks each branch that has at least one pending state: status 0 to send, 1 awaiting a
        ' return, 5 on status or cancellation, cancellation 1 or 3, status 7 with no cancellation
        ' for voiding, or DANFE = 1. The UNION adds branches whose CCe events have status 1 and a
        ' date, tied to an NF-e with status above 0. UNION also removes duplicate branches.
        sSql = "select Distinct FilialNFE from MovimentoNFE where 
                    Servico = 0 and  FilialNfe > 0 and
                    (status = 0  --lernfe
                    or 
                    MovimentoNFe.status = 1 --Aguardando Retorno
                    or
                    MovimentoNFE.Status = 5 OR MovimentoNFE.StatusCancelar = 5 --retornonfe
                    or
                    statuscancelar = 1 or statuscancelar = 3 --CancelarNFE
                    or
                    (Status = 7 and StatusCancelar = 0) --InutilizarNFE
                    or 
                    DANFE = 1) --SalvarPDF
                    union
                    select Distinct FilialNFE
                    from movimentocce inner join movimentonfe on movimentonfe.chave = movimentocce.chaveevento AND MovimentoNFE.Status > 0 
                    where statusevento = 1 AND DataEvento IS NOT NULL "

        tblFilial.Open(sSql, dbNFE)
        While Not tblFilial.EOF

            ' Each step below receives only this branch row (certificate, version, address, cUF),
            ' not the pending movement rows. Each step queries its own rows.
            tblRegistros.Open(SQLFilialNFE(tblFilial.Fields("FilialNFe")), dbNFE)

            If Not tblRegistros.EOF Then

                ' Steps run in this fixed order for each branch: returns first, then new sends,
                ' cancellations, voiding, correction letters, and DANFE files last.
                RetornoNFE(tblRegistros)
                LerNFE(tblRegistros)
                CancelarNFE(tblRegistros)
                InutilizarNFE(tblRegistros)
                LerCCe(tblRegistros)
                SalvarPDF(tblRegistros)                '6-DANFE roda todo tempo
            End If
            ' Closed here so the same recordset can be opened again for the next branch.
            If tblRegistros.State = Recordset.States.adStateOpen Then tblRegistros.Close()
            tblFilial.MoveNext()

        End While

        fControle = 0

        ' Runs once per cycle after all branches, whether or not any branch was found.
        LerDownload()

        LerStatus()

        ' Reached only when no exception occurred. Otherwise Processa clears the flag.
        fRodando = False

        '*************************************************************
        '************************** FUNÇÕES **************************

    End Sub

    ''' <summary>
    ''' The branch row every NF-e step gets: certificate, version, address fields and the state code.
    ''' </summary>
    Private Function SQLFilialNFE(ByVal byFilial As Long) As String
        Dim sSql As String = "SELECT Filial.VersaoNfe,Filial.TipoDocumento, Filial.TagIPINFe, Filial.NFCeTokenID, Filial.NFCeToken, Filial.Certificado,Filial.CertificadoBase64, Filial.CertificadoSenha, filial.CertificadoA3, Filial.CertificadoA3Senha,"
        sSql = sSql & " UFRegiao.CodigoIBGE AS cUF, Filial.Codigo, Filial.UsarNFE, Filial.Enquadramento, Filial.Horarioverao, Filial.FusoHorario,  Filial.Pis, Filial.Cofins, Filial.CNAE, Filial.IM, Filial.CodigoServico,"
        sSql = sSql & " Filial.Nome, Filial.RazaoSocial, Filial.Endereco, Filial.NumeroEndereco, Filial.Bairro, Filial.CEP, Filial.Documento, Filial.UF, Cidade.CodigoMunicipioFOL AS CidadeIBGE,"
        sSql = sSql & " Cidade.Nome AS NomeCidade, Filial.UF, Filial.CodPais, Filial.Fone, Filial.IE, Filial.CodigoRegimeTributario, NaoCalculaIPI, Filial.TipoEmpresa, Filial.TpEmissao, Filial.NFCeQRCodeVersao, Filial.EnderecoComplemento"
        sSql = sSql & " FROM " & fBaseCRP & ".Filial AS Filial"
        ' LEFT JOINs keep the branch row even when its city or state has no match. In that case
        ' CidadeIBGE, NomeCidade and cUF come back null.
        sSql = sSql & " LEFT JOIN Cidade ON Filial.CodigoCidade = Cidade.Codigo"
        sSql = sSql & " LEFT JOIN UFRegiao ON Filial.UF = UFRegiao.Estado"
        ' The branch code is joined as a number, so the query returns at most the one branch row
        ' with that code.
        sSql = sSql & " where Filial.Codigo = " & byFilial

        Return sSql
    End Function

    Public Sub SalvarPDF(ByVal byTblFilial As Recordset)

        Dim sSql As String
        Dim tblPedidos As New Recordset
        DebugLog("Início: SalvarPDF")

        ' At most 10 documents per branch in each cycle. Any remaining DANFE = 1 rows wait for the
        ' next cycle, which IniciaProcesso repeats as long as DANFE = 1 rows remain.
        sSql = "SELECT TOP 10 MovimentoNFE.Controle, MovimentoNFE.DataNFE, MovimentoNFE.ModeloNFE "
        sSql = sSql & " FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE"
        sSql = sSql & " INNER JOIN GERAL.DBO.Movimento Movimento ON Movimento.Controle = MovimentoNFE .Controle"
        sSql = sSql & " WHERE Servico = 0 AND DANFE = 1"
        ' The branch code comes from the row made by SQLFilialNFE. Movements with Nivel 2 are left
        ' out through the join to Movimento.
        sSql = sSql & " AND FilialNFE = " & byTblFilial.Fields("Codigo")
        sSql = sSql & " AND Movimento.Nivel <> 2"
        sSql = sSql & fRestricao

        ' Adds a filter on the Terminal column only when fTerminal is above zero. With the default
        ' of 0, rows from all terminals are included.
        If fTerminal > 0 Then
            sSql = sSql & " AND Terminal = " & fTerminal
        End If

        tblPedidos.Open(sSql, dbNFE)

        Dim sCaminhoRepositorioFilial As String
        While Not tblPedidos.EOF

            ' Folder is the repository, then the branch document with every non-alphanumeric
            ' character removed, then the NF-e month in yyyy-MM form. For example, document
            ' "1.234/0001-00" gives the folder name "1234000100".
            sCaminhoRepositorioFilial = fRepositorio & Regex.Replace(byTblFilial.Fields("Documento").ToString, "[^a-zA-Z0-9]", "") & "\" & Format((tblPedidos.Fields("DataNFE")), "yyyy-MM")
            ' Model 55 goes under NF-e. Any other model, such as 65, goes under NFC-e.
            If tblPedidos.Fields("ModeloNFe") = 55 Then
                sCaminhoRepositorioFilial &= "\NF-e\"
            Else
                sCaminhoRepositorioFilial &= "\NFC-e\"
            End If

            ' SalvarNFE is called with the controle and True. This method does not change DANFE
            ' itself.
            SalvarNFE(sCaminhoRepositorioFilial, tblPedidos.Fields("Controle"), True)
            tblPedidos.MoveNext()
        End While

        DebugLog("Fim: SalvarPDF")

    End Sub

    Public Sub LerCCe(ByVal bytblfilial As Recordset)

        ' With As New, each of the three names gets its own Recordset. xDoc is reused for each
        ' event, and LoadXml replaces its content every time.
        Dim tblPedidoCCE, tblLote, tblGrava As New Recordset

        Dim sXMLCCe As String
        Dim strXML As String
        Dim nPI As XmlProcessingInstruction
        Dim nLote As Long
        Dim sHoraVerao As String

        Dim xDoc As New XmlDocument()

        DebugLog("Início: LerCCe")

        ' Pending corrections are events with statusevento = 1 and a DataEvento, tied by
        ' chaveevento to an NF-e of this branch whose status is above 0. These are the same
        ' conditions the branch selection in IniciaProcesso uses.
        tblPedidoCCE.Open("select movimentocce.*,movimentonfe.Ambiente, MovimentoNFE.DataNFE, MovimentoNFE.ModeloNFe from movimentocce inner join movimentonfe on movimentonfe.chave = movimentocce.chaveevento AND MovimentoNFE.Status > 0 where filialnfe = " & bytblfilial.Fields("codigo") & " and statusevento = 1 AND DataEvento IS NOT NULL", dbNFE)

        If Not tblPedidoCCE.EOF Then

            ' Letters b to f stored under ErroCCe record how far the last event got, so a failure
            ' can be located from the saved entry.
            fCommander.GravaEntradaPadrao("ErroCCe", "b", dbNFE)

            While Not tblPedidoCCE.EOF

                Dim docXmlEvento As New XmlDocument

                Dim eventoCCE As XmlElement

                eventoCCE = docXmlEvento.CreateElement("envEvento", "http://www.portalfiscal.inf.br/nfe")

                Dim eventoIdLote As XmlElement
                eventoIdLote = docXmlEvento.CreateElement("idLote", "http://www.portalfiscal.inf.br/nfe")

                Dim newXmlPart As XmlDocumentFragment = docXmlEvento.CreateDocumentFragment()

                fCommander.GravaEntradaPadrao("ErroCCe", "c", dbNFE)
                ' Lot number is the highest LoteEvento in the whole table plus one. For example, a
                ' highest lot of 41 gives lot 42 for this event.
                tblLote.Open("SELECT MAX(LOTEevento) AS LOTE FROM MOVIMENTOcce ", dbNFE)
                nLote = fCommander.ValNull(tblLote.Fields("lote"), "**") + 1
                fCommander.GravaEntradaPadrao("ErroCCe", "d", dbNFE)
                ' Offset suffix appended to dhEvento, built from the branch's daylight-saving flag
                ' and time zone.
                sHoraVerao = FusoHorario(fCommander.ValNull(bytblfilial.Fields("HorarioVerao"), "**"), fCommander.ValNull(bytblfilial.Fields("FusoHorario"), ""))
                fCommander.GravaEntradaPadrao("ErroCCe", "e", dbNFE)

                ' Event Id suffix is the event type, then the access key, then the sequence padded
                ' to two digits. For example, sequence 3 becomes "03". The same string is passed
                ' to the signature call.
                strXML = tblPedidoCCE.Fields("tipoevento") & _
                                            tblPedidoCCE.Fields("chaveevento") & _
                                            Format(tblPedidoCCE.Fields("Sequenciaevento"), "00")

                ' TipoDocumento 2 sends the branch document in a CPF tag after SoNumeros. Any
                ' other value sends it in a CNPJ tag.
                If bytblfilial.Fields("TipoDocumento") = 2 Then ''se pessoa fisica
                    sXMLCCe = "<evento versao=""" & tblPedidoCCE.Fields("versaoevento") & """ xmlns=""http://www.portalfiscal.inf.br/nfe"">" & _
                                        "<infEvento Id=""ID" & strXML & """>" & _
                                        "<cOrgao>" & bytblfilial.Fields("cUF") & "</cOrgao>" & _
                                        "<tpAmb>" & tblPedidoCCE.Fields("Ambiente") & "</tpAmb>" & _
                                        "<CPF>" & fCommander.SoNumeros(bytblfilial.Fields("Documento"), "") & "</CPF>" & _
                                        "<chNFe>" & tblPedidoCCE.Fields("chaveevento") & "</chNFe>" & _
                                        "<dhEvento>" & Format(CDate(tblPedidoCCE.Fields("dataevento")), "yyyy-MM-ddTHH:mm:ss") & sHoraVerao & "</dhEvento>" & _
                                        "<tpEvento>" & tblPedidoCCE.Fields("tipoevento") & "</tpEvento>" & _
                                        "<nSeqEvento>" & tblPedidoCCE.Fields("Sequenciaevento") & "</nSeqEvento>" & _
                                        "<verEvento>" & tblPedidoCCE.Fields("versaoevento") & "</verEvento>" & _
                                        "<detEvento versao=""" & tblPedidoCCE.Fields("versaoevento") & """>" & _
                                        "<descEvento>" & System.Security.SecurityElement.Escape(Convert.ToString(tblPedidoCCE.Fields("DescricaoEvento"))) & "</descEvento>" & _
                                        "<xCorrecao>" & System.Security.SecurityElement.Escape(Convert.ToString(tblPedidoCCE.Fields("xCorrecao"))) & "</xCorrecao>" & _
                                        "<xCondUso>" & System.Security.SecurityElement.Escape(Convert.ToString(tblPedidoCCE.Fields("xCondUso"))) & "</xCondUso>" & _
                                        "</detEvento>" & _
                                        "</infEvento>" & _
                                        "</evento>"
                Else
                    ' The CNPJ is built by removing dots, slashes and dashes, trimming, then
                    ' left-padding with zeros to 14 characters. For example, "1.234/0001-00"
                    ' becomes "00001234000100". Free-text fields are escaped with
                    ' SecurityElement.Escape so quotes, ampersands or angle brackets cannot break
                    ' LoadXml.
                    sXMLCCe = "<evento versao=""" & tblPedidoCCE.Fields("versaoevento") & """ xmlns=""http://www.portalfiscal.inf.br/nfe"">" & _
                                        "<infEvento Id=""ID" & strXML & """>" & _
                                        "<cOrgao>" & bytblfilial.Fields("cUF") & "</cOrgao>" & _
                                        "<tpAmb>" & tblPedidoCCE.Fields("Ambiente") & "</tpAmb>" & _
                                        "<CNPJ>" & bytblfilial.Fields("documento").ToString.Replace(".", "").Replace("/", "").Replace("-", "").Trim.PadLeft(14, "0"c) & "</CNPJ>" & _
                                        "<chNFe>" & tblPedidoCCE.Fields("chaveevento") & "</chNFe>" & _
                                        "<dhEvento>" & Format(CDate(tblPedidoCCE.Fields("dataevento")), "yyyy-MM-ddTHH:mm:ss") & sHoraVerao & "</dhEvento>" & _
                                        "<tpEvento>" & tblPedidoCCE.Fields("tipoevento") & "</tpEvento>" & _
                                        "<nSeqEvento>" & tblPedidoCCE.Fields("Sequenciaevento") & "</nSeqEvento>" & _
                                        "<verEvento>" & tblPedidoCCE.Fields("versaoevento") & "</verEvento>" & _
                                        "<detEvento versao=""" & tblPedidoCCE.Fields("versaoevento") & """>" & _
                                        "<descEvento>" & System.Security.SecurityElement.Escape(Convert.ToString(tblPedidoCCE.Fields("DescricaoEvento"))) & "</descEvento>" & _
                                        "<xCorrecao>" & System.Security.SecurityElement.Escape(Convert.ToString(tblPedidoCCE.Fields("xCorrecao"))) & "</xCorrecao>" & _
                                        "<xCondUso>" & System.Security.SecurityElement.Escape(Convert.ToString(tblPedidoCCE.Fields("xCondUso"))) & "</xCondUso>" & _
                                        "</detEvento>" & _
                                        "</infEvento>" & _
                                        "</evento>"
                End If

                fCommander.GravaEntradaPadrao("ErroCCe", "e", dbNFE)
                xDoc.LoadXml(sXMLCCe)


                ' Receives the loaded event and its Id suffix. The envelope and the stored XML are
                ' both read from xDoc after this call, so whatever it adds to xDoc is carried into
                ' both.
                geraAssinaturaDigitalXMLID(bytblfilial, xDoc, strXML)

                'Criar Nó EnvioEvendo
                nPI = docXmlEvento.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8""")

                ' Order matters here: the XML declaration, then envEvento as the root element,
                ' then idLote, then the event fragment, so idLote comes before the event inside
                ' the root.
                docXmlEvento.AppendChild(nPI)
                eventoCCE.SetAttribute("versao", tblPedidoCCE.Fields("versaoevento"))
                docXmlEvento.AppendChild(eventoCCE)

                eventoIdLote.InnerText = nLote
                eventoCCE.AppendChild(eventoIdLote)

                newXmlPart = docXmlEvento.CreateDocumentFragment()
                ' The fragment is parsed from the event's OuterXml into docXmlEvento, because
                ' nodes from one XmlDocument cannot be appended to another directly.
                newXmlPart.InnerXml = xDoc.OuterXml

                eventoCCE.AppendChild(newXmlPart)

                fCommander.GravaEntradaPadrao("ErroCCe", "f", dbNFE)

                ' Stores only the event XML (xDoc), not the envEvento envelope, together with the
                ' lot and cUF. The row is keyed by access key and sequence.
                tblGrava.Clear()
                tblGrava.Add("LoteEvento", nLote)
                tblGrava.Add("xml", xDoc.OuterXml, Recordset.TP.Longvarchar)
                tblGrava.Add("OrgaoEvento", bytblfilial.Fields("cUF"))
                fCommander.AtribuirDataOperador(tblGrava)

                dbNFE.Execute("update movimentocce " & tblGrava.Update & " where chaveevento = '" & tblPedidoCCE.Fields("chaveevento") & "' and sequenciaevento = " & tblPedidoCCE.Fields("Sequenciaevento"))

                ' Sent only when the branch version is "4.00". For other versions the event is
                ' saved with its lot and XML but is not transmitted by this method.
                If bytblfilial.Fields("VersaoNfe") = "4.00" Then
                    TransmiteCCE4(bytblfilial, tblPedidoCCE, docXmlEvento, xDoc)
                End If

                tblPedidoCCE.MoveNext()
            End While
        End If

        DebugLog("Fim: LerCCe")

    End Sub

#End Region

End Class
