' Generates and transmits service invoices for each branch configured for layout 8. It also runs
' the follow-up steps for returns, cancellations and saving. Processa is the entry point and wraps
' IniciaProcesso so that any error is logged. IniciaProcesso opens the branch recordset and, for
' each branch in turn, calls LeNFS, RetornoNFSe, CancelarNFSe and SalvarNFSe. LeNFS builds each
' pending record with GerarNFSe, then loads its stored XML and passes it to TransmiteNFSe. Option
' Compare Text makes string comparisons such as the version cases and the empty-entry test
' case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Xml.Serialization
Imports System.Net.Cache
Imports System.Math
Imports System.Xml
Imports CentralDranolix.Net
Imports System.Web.Services.Description
Imports Newtonsoft.Json
Imports System.Security.Cryptography.Xml
Imports System.Windows
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Permissions
Imports System.Runtime

Partial Public Class NFSeNacional
    Private ds As New DataSet
    Private errControle As Double
    ''' <summary>
    ''' Reset to 0 at the start of each run and used as the record key when Processa logs an
    ''' exception.
    ''' </summary>
    Private fControle As Double
    Private xmlNameSpace As String = "http://www.sped.fazenda.gov.br/nfse"
    Private fDB As Connection
    Private fCommander As Commander
    Private fRestricao As String
    ''' <summary>
    ''' Guards against overlapping runs and is cleared when a run finishes or fails.
    ''' </summary>
    Private fRodando As Boolean = False
    Private fRepositorio As String
    Private fVersaoSchema As String = "1.00"
    Private fNfeDistDfe As NFeDistDFe

    Sub New(ByVal byDB As Connection, ByVal byCommander As Commander)
        fDB = byDB
        fCommander = byCommander

        ' The path ends with a separator, so a file name can be appended directly.
        fRepositorio = (fCommander.Caminho & "\Repositorio\")
        ' A failure to create the folder is caught, so construction still completes.
        Try
            If System.IO.Directory.Exists(fRepositorio) = False Then
                System.IO.Directory.CreateDirectory(fRepositorio)
            End If
        Catch ex As Exception

        End Try

        ' One-time update that runs only while the stored entry is empty. Writing "1" afterwards
        ' makes later constructions skip it.
        If fCommander.BuscaEntradaPadrao("NFSeNacionalSetaDanfeRetornoPendente", byDB) = "" Then
            Dim SQL = ""
            ' A record matches when its own NFSeLayout, if above 0, or else its branch's
            ' NFSeLayout equals 8. For example, a record with 0 on a branch with 8 matches, but a
            ' record with 3 on that branch does not.
            SQL = "UPDATE MovimentoNFE SET DANFE = 5, Status = 3
                        FROM GERAL..MovimentoNFE
                        INNER JOIN CRP0001..Filial ON MovimentoNFE.FilialNFE = Filial.Codigo
                        WHERE MovimentoNFE.Servico = 1 
                        AND MovimentoNFE.DataNFE >= '2026/01/01' 
                        AND CASE WHEN ISNULL(MovimentoNFE.NFSeLayout,0) > 0 THEN MovimentoNFE.NFSeLayout ELSE Filial.NFSeLayout END = 8 
                        AND MovimentoNFE.DANFE = 2"
            byDB.Execute(SQL)
            ' The flag is written only after Execute, so if the update throws, the entry stays
            ' empty and the update is tried again next time.
            fCommander.GravaEntradaPadrao("NFSeNacionalSetaDanfeRetornoPendente", "1", byDB, 0)
        End If
    End Sub

    ''' <summary>
    ''' Resetting fRodando here matters because an exception leaves IniciaProcesso before it can
    ''' clear the flag.
    ''' </summary>
    Sub Processa()
        Try
            IniciaProcesso()
        Catch ex As Exception
            Imprime("Processando NFS-e: " + ex.Message, fControle, Imprime_Modo.LogMensagemStatus, 0, 0)
            fRodando = False
        End Try

    End Sub
    Sub IniciaProcesso()
        Dim tblFilial As New Recordset
        ' If a run is already in progress, this call does nothing.
        If fRodando = False Then
            fRodando = True
            Dim SQLFilial = ""

            fControle = 0
            SQLFilial = "SELECT Filial.Codigo, Filial.CodigoCidade, Filial.VersaoNFSe, Filial.AmbienteNFSe, Filial.CertificadoBase64, Filial.Certificado, Filial.CertificadoSenha, Filial.CertificadoA3, Filial.CertificadoA3Senha,"
            SQLFilial &= " UFRegiao.CodigoIBGE AS cUF, Filial.Codigo, Filial.UsarNFe, Filial.Enquadramento, Filial.HorarioVerao, Filial.Pis, Filial.Cofins, Filial.CNAE, Filial.IM, Filial.CodigoServico, Filial.Nome,"
            SQLFilial &= " Filial.RazaoSocial, Filial.Endereco, Filial.NumeroEndereco, Filial.Bairro, Filial.CEP, Filial.Documento, Filial.UF, Cidade.CodigoMunicipioFol AS CidadeIBGE, Cidade.Nome AS NomeCidade, Filial.UF,"
            SQLFilial &= " Filial.CodPais, Filial.Fone, Filial.IE, Filial.CodigoRegimeTributario, Filial.NFSeImprimirNomeClienteSemDocumento, Filial.TipoDocumento, Filial.TipoEmpresa, Filial.RegApurTribSN, Filial.NFSeCidadePrestacaoServico, Filial.NFSECodigoTributacaoNacional, "
            SQLFilial &= " Filial.Email, Filial.SimplesServico, Filial.NFSeRegimeEspecialTributacao, Filial.NFSeTribFederal, Filial.NFSeTribEstadual, Filial.NFSeTribMunicipal, Filial.NBS"
            SQLFilial &= " FROM CRP0001.DBO.Filial AS Filial"
            SQLFilial &= " LEFT JOIN Cidade ON Filial.CodigoCidade = Cidade.Codigo"
            SQLFilial &= " LEFT JOIN UFRegiao ON Filial.UF = UFRegiao.Estado"
            ' The LEFT JOINs keep branches that have no matching city or state, with null values
            ' in those columns.
            SQLFilial &= " WHERE Filial.UsarNFSe = 1 AND Filial.NFSeLayout = 8"

            tblFilial.Open(SQLFilial, fDB, True, 0, 10, 0, "")

            Try
                ' Steps run in a fixed order for each branch, and an exception in any step ends
                ' the whole loop.
                Do Until tblFilial.EOF
                    LeNFS(tblFilial)
                    RetornoNFSe(tblFilial)
                    CancelarNFSe(tblFilial)
                    SalvarNFSe(tblFilial, 0, False)
                    tblFilial.MoveNext()
                Loop
            Finally
                ' Closes the recordset even when a step throws; the exception then reaches
                ' Processa.
                If tblFilial.State = 1 Then tblFilial.Close()
            End Try

            fRodando = False
        End If
    End Sub
    ''' <summary>
    ''' Processes this branch's pending service records (Status 0), one generation and one
    ''' transmission per record.
    ''' </summary>
    Sub LeNFS(ByVal bytblFilial As Recordset)
        Dim SQLMovimentoNFE As String
        Dim tblMovimentoNFE As New Recordset
        Dim tblNfe As New Recordset

        Dim docXml As New XmlDocument
        Dim tblParametro As New Recordset
        Dim m As String = ""

        SQLMovimentoNFE = " SELECT movimentonfe.controle, RPS, SerieNFe, MensagemErro, MovimentoNFE.DataNFE, MovimentoNFE.Ambiente, Versao, MovimentoNFE.Chave"
        SQLMovimentoNFE &= " FROM MovimentoNfe"
        SQLMovimentoNFE &= " INNER JOIN Movimento on Movimento.Controle = MovimentoNfe.Controle "
        SQLMovimentoNFE &= " WHERE MovimentoNfe.Servico = 1 "
        SQLMovimentoNFE &= " AND MovimentoNfe.Status = 0 "
        ' fRestricao is appended as it stands, so any value must be a complete SQL fragment that
        ' begins with a connector.
        SQLMovimentoNFE &= " AND Movimento.Filial = " & bytblFilial.Fields("Codigo") & fRestricao

        tblMovimentoNFE.Open(SQLMovimentoNFE, fDB, True, 0, 10, 0, "")

        If tblMovimentoNFE.EOF = False Then
            Do Until tblMovimentoNFE.EOF
                ' Records on any other VersaoNFSe are neither generated nor transmitted.
                Select Case bytblFilial.Fields("VersaoNFSe")
                    Case "1.00", "1.01"
                        m = GerarNFSe(bytblFilial, tblMovimentoNFE)
                        ' A numeric result counts as success; any other text is logged as an error
                        ' against the record's Controle.
                        If IsNumeric(m) = False Then
                            Imprime(m, tblMovimentoNFE.Fields("Controle"), Imprime_Modo.LogMensagemStatus, 2, 0)
                        End If
                End Select

                SQLMovimentoNFE = "SELECT NFe.Xml"
                SQLMovimentoNFE &= " FROM MovimentoNFE"
                SQLMovimentoNFE &= " INNER JOIN NFE.dbo.NFE NFe on NFe.Controle = MovimentoNFE.Controle"
                SQLMovimentoNFE &= " WHERE Servico = 1"
                SQLMovimentoNFE &= " AND Status = 0"
                ' Repeats the Status = 0 filter, so the XML is loaded only while the record is
                ' still pending.
                SQLMovimentoNFE &= " AND MovimentoNFE.Controle = " & tblMovimentoNFE.Fields("Controle") & fRestricao

                tblNfe.Open(SQLMovimentoNFE, fDB, True, 0, 10, 0, "")

                If tblNfe.EOF = False Then
                    ' The same XmlDocument is reused for each record, and LoadXml replaces its
                    ' previous contents.
                    docXml.LoadXml(tblNfe.Fields("XML"))

                    Select Case bytblFilial.Fields("VersaoNFSe")
                        Case "1.00", "1.01"
                            TransmiteNFSe(bytblFilial, tblMovimentoNFE, docXml)
                    End Select
                End If
                ' tblNfe is reopened for each record, so it must be closed before the next Open.
                If tblNfe.State = 1 Then tblNfe.Close()

                tblMovimentoNFE.MoveNext()
            Loop
        End If
        If tblMovimentoNFE.State = 1 Then tblMovimentoNFE.Close()


    End Sub

End Class
