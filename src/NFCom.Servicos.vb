Imports CentralDranolix.Net

' The NFCom processor's start (constructor, Processa) and the pass that generates and sends the
' pending notes; the rest are the routines of NFCom*.vb.
Partial Public Class NFCom

    ' 1 holds a note back until its bank movement (boleto, direct debit or PIX) exists; see GerarNFCom.
    Private fAguardarMovtoBancoParaGerarNFCom As Integer
    Private fRodando As Boolean = False

    Public Sub New(byCommander As Commander, byDB As Connection)
        dbNFCom = byDB
        fCommander = byCommander
        ' The same databases as NFE; fTerminal stays 0 as there, so rows of every terminal are taken.
        fBaseCRP = "CRP0001.DBO"
        fBaseCupom = "GERAL.DBO"
        fBaseNFE = "NFE.DBO"
        xmlNameSpace = "http://www.portalfiscal.inf.br/nfcom"

        fRepositorio = fCommander.Caminho & "\Repositorio\"
        ' A folder that cannot be created leaves the error to the first save, as in NFE.
        Try
            If Not System.IO.Directory.Exists(fRepositorio) Then System.IO.Directory.CreateDirectory(fRepositorio)
        Catch ex As Exception
        End Try

        fAguardarMovtoBancoParaGerarNFCom = fCommander.ValNull(fCommander.BuscaEntradaPadrao("AguardarMovtoBancoParaGerarNFCom", dbNFCom), "**")
    End Sub

    Public Sub Processa()
        Try
            IniciaProcesso()
        Catch ex As Exception
            Imprime("Processando NFCom: " & ex.Message, 0, 0, False, False)
            fRodando = False
        End Try
    End Sub

    ''' <summary>
    ''' One pass over the branches with NFCom (service 2, model 62) work: re-query, generate and
    ''' send, cancel, then the PDFs asked for again.
    ''' </summary>
    Public Sub IniciaProcesso()
        ' A call made while a pass is running does nothing; Processa clears the flag after an error.
        If fRodando Then Exit Sub
        fRodando = True

        Dim tblFilial As New Recordset
        Dim tblRegistros As New Recordset

        ' Each OR clause selects the rows of one step below.
        tblFilial.Open("SELECT DISTINCT FilialNFE FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE" &
                       " WHERE Servico = 2 AND ModeloNFe = 62 AND FilialNFE > 0 AND (Status = 0" &
                       " OR Status = 5 OR StatusCancelar = 5" &
                       " OR StatusCancelar = 1 OR StatusCancelar = 3 OR (Status = 6 AND StatusCancelar <> 6 AND StatusCancelar <> 2)" &
                       " OR DANFE = 1)", dbNFCom)
        While Not tblFilial.EOF
            tblRegistros.Open(SQLFilialNFCom(tblFilial.Fields("FilialNFE")), dbNFCom)
            If Not tblRegistros.EOF Then
                RetornoNFCom(tblRegistros)
                LerNFCom(tblRegistros)
                CancelarNFCom(tblRegistros)
                SalvarPDF(tblRegistros)
            End If
            If tblRegistros.State = Recordset.States.adStateOpen Then tblRegistros.Close()
            tblFilial.MoveNext()
        End While

        fRodando = False
    End Sub

    ''' <summary>The branch row the NFCom routines read: certificate, address, tax regime and NFCom settings.</summary>
    Private Function SQLFilialNFCom(ByVal byFilial As Long) As String
        Return "SELECT Filial.Codigo, Filial.Nome, Filial.RazaoSocial, Filial.TipoDocumento, Filial.Documento, Filial.IE, Filial.Fone," &
               " Filial.Endereco, Filial.NumeroEndereco, Filial.EnderecoComplemento, Filial.Bairro, Filial.CEP, Filial.UF, UFRegiao.CodigoIBGE AS cUF," &
               " Cidade.CodigoMunicipioFOL AS CidadeIBGE, Cidade.Nome AS NomeCidade, Filial.Enquadramento, Filial.CodigoRegimeTributario," &
               " Filial.HorarioVerao, Filial.FusoHorario, Filial.TpFaturamentoNFCom, Filial.TpServicoNFCom," &
               " Filial.CertificadoBase64, Filial.Certificado, Filial.CertificadoSenha, Filial.CertificadoA3, Filial.CertificadoA3Senha" &
               " FROM " & fBaseCRP & ".Filial AS Filial" &
               " LEFT JOIN Cidade ON Filial.CodigoCidade = Cidade.Codigo" &
               " LEFT JOIN UFRegiao ON Filial.UF = UFRegiao.Estado" &
               " WHERE Filial.Codigo = " & byFilial
    End Function

    ''' <summary>
    ''' Generates each pending note of the branch and sends the ones still pending with their XML
    ''' stored; a generation that fails leaves its reason on the row (status 2).
    ''' </summary>
    Private Sub LerNFCom(ByVal bytblFilial As Recordset)
        Dim tblMovimentoNFE As New Recordset
        Dim lSQL As String
        Dim lRetorno As String

        lSQL = "SELECT MovimentoNFE.Controle FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE" &
               " INNER JOIN " & fBaseCupom & ".Movimento AS Movimento ON Movimento.Controle = MovimentoNFE.Controle" &
               " WHERE MovimentoNFE.Servico = 2 AND MovimentoNFE.ModeloNFe = 62 AND MovimentoNFE.Status = 0 AND MovimentoNFE.FilialNFE = " & bytblFilial.Fields("Codigo")
        If fTerminal > 0 Then lSQL &= " AND MovimentoNFE.Terminal = " & fTerminal
        tblMovimentoNFE.Open(lSQL, dbNFCom, True, 0, 10, 0, "")

        Do Until tblMovimentoNFE.EOF
            Dim tblNota As New Recordset
            tblNota.Open("SELECT * FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE WHERE Controle = " & tblMovimentoNFE.Fields("Controle"), dbNFCom, True, 0, 10, 0, "")

            ' CarregaXSDeSchema answers True only on the call that loads the file; the loaded
            ' version tells that it is there.
            CarregaXSDeSchema(tblNota.Fields("Versao"))
            If fVersaoCarregada <> tblNota.Fields("Versao") Then
                Imprime("Schema da NFCom versão [" & tblNota.Fields("Versao") & "] não carregado.", tblNota.Fields("Controle"))
            Else
                lRetorno = GerarNFCom(bytblFilial, tblNota)
                If IsNumeric(lRetorno) Then
                    ' A schema error leaves the row at status 2, so only a note still pending is
                    ' sent; the row is read again for the key and number the generation wrote.
                    tblNota.Open("SELECT MovimentoNFE.*, NFE.XML AS XMLNFCom FROM " & fBaseCupom & ".MovimentoNFE AS MovimentoNFE" &
                                 " INNER JOIN " & fBaseNFE & ".NFE AS NFE ON NFE.Controle = MovimentoNFE.Controle" &
                                 " WHERE MovimentoNFE.Status = 0 AND MovimentoNFE.Controle = " & tblMovimentoNFE.Fields("Controle"), dbNFCom, True, 0, 10, 0, "")
                    If Not tblNota.EOF Then
                        Dim lXML As New Xml.XmlDocument
                        lXML.LoadXml(tblNota.Fields("XMLNFCom"))
                        TransmiteNFCom(bytblFilial, lXML, tblNota)
                    End If
                Else
                    Imprime(lRetorno, tblNota.Fields("Controle"))
                End If
            End If
            tblMovimentoNFE.MoveNext()
        Loop
    End Sub

End Class
