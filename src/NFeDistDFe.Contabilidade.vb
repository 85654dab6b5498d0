' Stores and records results of electronic fiscal document distribution queries: saving raw XML
' into dated folders, logging query messages, running pending accountant queries, and writing
' NFS-e documents and their events to the return and download tables. ContabilidadeConsultarNFE
' sends each pending query row to a transmit routine with its branch record. SalvarXMLNFSEDFe and
' SalvarXMLEventoNSFEDFe both upsert ConsultaNFeRetorno by key and branch, so a document and its
' later events share one row. Option Compare Text makes every string comparison and Like pattern
' in the file case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports CentralDranolix.Net

Partial Public Class NFeDistDFe


    ''' <summary>
    ''' Builds the path as repository, then the document with every non-alphanumeric character
    ''' removed (e.g. "12.345/0001-00" becomes "12345000100"), then the current year-month and
    ''' DistribuicaoDFe. The file name is the date, the control number, then the access key or, if
    ''' the key is empty, the last NSU, then the given name. Any exception is caught and discarded,
    ''' so callers get no signal when the write does not happen.
    ''' </summary>
    Public Sub SalvaXml(ByVal byControleConsulta As Double, ByVal byDocumento As String, ByVal byultNSU As String, ByVal byChNFe As String, ByVal byNomeArquivo As String, ByVal byXml As String)

        Try
            Dim mCaminho As String
            mCaminho = fRepositorio & System.Text.RegularExpressions.Regex.Replace(byDocumento, "[^a-zA-Z0-9]", "") & "\" & Format(Today, "yyyy-MM") & "\DistribuicaoDFe\"
            If Not Directory.Exists(mCaminho) Then
                Directory.CreateDirectory(mCaminho)
            End If

            If Right(mCaminho, 1) <> "\" Then
                mCaminho = mCaminho & "\"
            End If

            mCaminho = mCaminho & Format(Today, "yyyy-MM-dd")

            ' The Double is turned into text by concatenation, so a control of 15 adds "15".
            mCaminho = mCaminho & " - " & byControleConsulta

            If byChNFe <> "" Then
                mCaminho = mCaminho & " - " & "chNFe " & byChNFe
            Else
                mCaminho = mCaminho & " - " & "ultNSU " & byultNSU
            End If

            mCaminho = mCaminho & " - " & byNomeArquivo

            ' A name already ending in ".xml" in any case, such as "nota.Xml", keeps it; "nota"
            ' becomes "nota.xml".
            If UCase(Right(mCaminho, 4)) <> ".XML" Then
                mCaminho = mCaminho & ".xml"
            End If

            ' UTF8Encoding(False) writes no byte-order mark, and append False overwrites a file of
            ' the same name.
            Dim arquivo As New IO.StreamWriter(mCaminho, False, New UTF8Encoding(False), 512)
            arquivo.Write(byXml)
            arquivo.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends a time-stamped line to the day's log under fCommander.Caminho\log, then, if
    ''' byGravar, adds the message to mensagemConsulta of the query row chosen by byControle.
    ''' byConsultaContabilidade picks the ContabilidadeConsultaNFE table over Consultanfe.
    ''' </summary>
    Public Sub ImprimeNFEConsulta(ByRef byMSG As String, ByVal byControle As Double, Optional ByVal byErro As Boolean = True, Optional ByVal byGravar As Boolean = True, Optional ByVal byStatusErro As Byte = 0, Optional byConsultaContabilidade As Boolean = False)

        Dim tblConsulta As New Recordset
        Dim tblRet As New Recordset

        Dim mArquivo As Integer

        mArquivo = FreeFile()

        Try
            ' The freshly allocated number is closed first in case it is still open; any failure
            ' while logging is ignored and the database update still runs.
            FileClose(mArquivo)
            FileOpen(mArquivo, fCommander.Caminho & "\log\NF-e " & Format(Today, "yyyy-MM-dd") & ".txt", OpenMode.Append, OpenAccess.ReadWrite, OpenShare.Shared)
            PrintLine(mArquivo, "(" & TimeOfDay & ") " & byMSG)
            FileClose(mArquivo)

        Catch ex As Exception
            FileClose(mArquivo)
        End Try

        If byGravar Then

            If byConsultaContabilidade Then
                tblConsulta.Open("select mensagemConsulta  from ContabilidadeConsultaNFE where Controle = " & byControle, dbNFE, True)
            Else
                tblConsulta.Open("select mensagemConsulta  from Consultanfe where Controle = " & byControle, dbNFE, True)
            End If

            While Not tblConsulta.EOF

                tblRet.Clear()

                ' Once the stored text passes 2000 characters it is replaced by only the new entry
                ' rather than appended to, which keeps the column bounded. The stored message has
                ' its single quotes doubled, while the log line keeps the original text.
                If Len(tblConsulta.Fields("mensagemConsulta") & "") > 2000 Then
                    tblRet.Add("mensagemConsulta", FormatDateTime(Now) + vbCrLf + Replace(byMSG, "'", "''") + vbCrLf + vbCrLf, Recordset.TP.tpString)
                Else
                    tblRet.Add("mensagemConsulta", tblConsulta.Fields("mensagemConsulta") & FormatDateTime(Now) & vbCrLf & Replace(byMSG, "'", "''") & vbCrLf & vbCrLf, Recordset.TP.tpString)
                End If

                ' Status is written only for errors: byStatusErro when above zero, otherwise 2;
                ' with byErro False the status column keeps its value.
                If byErro Then

                    If byStatusErro > 0 Then
                        tblRet.Add("status", byStatusErro)
                    Else
                        tblRet.Add("status", 2)
                    End If

                End If

                fCommander.AtribuirDataOperador(tblRet)
                If byConsultaContabilidade Then
                    dbNFE.Execute("update ContabilidadeConsultaNFE " & tblRet.Update & " where Controle = " & byControle)
                Else
                    dbNFE.Execute("update Consultanfe " & tblRet.Update & " where Controle = " & byControle)
                End If

                tblConsulta.MoveNext()
            End While

        End If

    End Sub

    ''' <summary>
    ''' Runs pending accountant queries (Status 0). The branch record is read for each pending
    ''' row from that row's Filial, and is passed with it.
    ''' </summary>
    Sub ContabilidadeConsultarNFE()
        Dim tblConsulta As New Recordset
        Dim tblConsultaFilial As New Recordset

        Dim mSQL As String

        tblConsulta.Open("SELECT * FROM ContabilidadeConsultaNFE WHERE Status = 0 ", dbNFE, True)

        ' The branch query is built only when at least one pending row exists, so the loop never
        ' runs with mSQL unset.
        If Not tblConsulta.EOF Then
            mSQL = "SELECT Filial.VersaoNfe,Filial.TipoDocumento, Filial.TagIPINFe, Filial.NFCeTokenID, Filial.NFCeToken, Filial.Certificado,Filial.CertificadoBase64, Filial.CertificadoSenha, filial.CertificadoA3, Filial.CertificadoA3Senha,"
            mSQL &= " UFRegiao.CodigoIBGE AS cUF, Filial.Codigo, Filial.UsarNFE, Filial.Enquadramento, Filial.Horarioverao, Filial.Pis, Filial.Cofins, Filial.CNAE, Filial.IM, Filial.CodigoServico,"
            mSQL &= " Filial.Nome, Filial.RazaoSocial, Filial.Endereco, Filial.NumeroEndereco, Filial.Bairro, Filial.CEP, Filial.Documento, Filial.UF, Cidade.CodigoMunicipioFOL AS CidadeIBGE,"
            mSQL &= " Cidade.Nome AS NomeCidade, Filial.UF, Filial.CodPais, Filial.Fone, Filial.IE, Filial.CodigoRegimeTributario, NaoCalculaIPI, Filial.TipoEmpresa, Filial.AmbienteNFE"
            mSQL &= " FROM CRP0001.DBO.Filial AS Filial"
            mSQL &= " LEFT JOIN Cidade ON Filial.CodigoCidade = Cidade.Codigo"
            mSQL &= " LEFT JOIN UFRegiao ON Filial.UF = UFRegiao.Estado"
        End If

        While Not tblConsulta.EOF
            ' The branch is re-read for each pending row from that row's Filial value.
            tblConsultaFilial.Open(mSQL & " Where filial.codigo = " & tblConsulta.Fields("Filial"), dbNFE, True)
            ' Models 55 and 65 go to the NF-e routine and 57 to the CT-e routine; any other model
            ' is passed over by this loop.
            Select Case tblConsulta.Fields("Modelo")
                Case 55, 65
                    TransmiteContabilidadeConsultaNFe(tblConsultaFilial, tblConsulta)
                Case 57
                    TransmiteContabilidadeConsultaCTe(tblConsultaFilial, tblConsulta)
            End Select

            tblConsulta.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Returns TLS 1.2 on every call.
    ''' </summary>
    Public Function BuscarSecuryProtocol() As SecurityProtocolType
        Return SecurityProtocolType.Tls12
    End Function

    ''' <summary>
    ''' Parses an NFS-e document and upserts its summary into ConsultaNFeRetorno and its full XML
    ''' into DownloadNFE. It may then copy the XML into the received-notes folder and, when enabled,
    ''' start the automatic download.
    ''' </summary>
    Private Sub SalvarXMLNFSEDFe(byTblConsulta As Recordset, byDFeItem As DFeItem, byXml As String, mCaminhoNFERecebidas As String)
        Dim tblVerifica As New Recordset
        Dim tblRet As New Recordset
        Dim mChaveSQL As String = Replace(byDFeItem.ChaveAcesso, "'", "''")

        Dim xml As New XmlDocument
        xml.LoadXml(byXml)
        Dim nsmngr As New XmlNamespaceManager(xml.NameTable)
        nsmngr.AddNamespace("ns", "http://www.sped.fazenda.gov.br/nfse")
        nsmngr.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
        Dim CNPJ = xml.SelectSingleNode("//ns:infNFSe/ns:emit/ns:CNPJ", nsmngr)
        Dim CPF = xml.SelectSingleNode("//ns:infNFSe/ns:emit/ns:CPF", nsmngr)
        Dim xNome = xml.SelectSingleNode("//ns:infNFSe/ns:emit/ns:xNome", nsmngr)
        Dim DestCNPJ = xml.SelectSingleNode("//ns:infNFSe/ns:DPS/ns:infDPS/ns:toma/ns:CNPJ", nsmngr)
        Dim DestCPF = xml.SelectSingleNode("//ns:infNFSe/ns:DPS/ns:infDPS/ns:toma/ns:CPF", nsmngr)
        Dim DestxNome = xml.SelectSingleNode("//ns:infNFSe/ns:DPS/ns:infDPS/ns:toma/ns:xNome", nsmngr)
        Dim dEmi = xml.SelectSingleNode("//ns:infNFSe/ns:DPS/ns:infDPS/ns:dhEmi", nsmngr)
        Dim vNF = xml.SelectSingleNode("//ns:infNFSe/ns:DPS/ns:infDPS/ns:valores/ns:vServPrest/ns:vServ", nsmngr)
        ' The digest comes from the last signature reference in document order, so with several
        ' signatures the final one wins.
        Dim digVal = xml.SelectSingleNode("(//ds:Signature/ds:SignedInfo/ds:Reference/ds:DigestValue)[last()]", nsmngr)
        Dim dhRecbto = xml.SelectSingleNode("//ns:infNFSe/ns:dhProc", nsmngr)
        tblRet.Clear()
        tblRet.Add("ControleConsulta", byTblConsulta.Fields("Controle"))
        tblRet.Add("Filial", byTblConsulta.Fields("Filial"), Recordset.TP.tpInteger)
        tblRet.Add("NSU", byDFeItem.NSU, Recordset.TP.tpInteger)
        tblRet.Add("chNFe", byDFeItem.ChaveAcesso, Recordset.TP.tpString)

        ' The issuer CNPJ is preferred over CPF; if neither node exists, neither column is added.
        ' The recipient below follows the same rule.
        If CNPJ IsNot Nothing Then
            tblRet.Add("CNPJ", CNPJ.InnerText, Recordset.TP.tpString)
        ElseIf CPF IsNot Nothing Then
            tblRet.Add("CPF", CPF.InnerText, Recordset.TP.tpString)
        End If

        If DestCNPJ IsNot Nothing Then
            tblRet.Add("DestCNPJ", DestCNPJ.InnerText, Recordset.TP.tpString)
        ElseIf DestCPF IsNot Nothing Then
            tblRet.Add("DestCPF", DestCPF.InnerText, Recordset.TP.tpString)
        End If

        ' Issuer name, issue date, value, digest and processing date are read without a null
        ' check, so the XML must contain them or a NullReferenceException reaches the caller.
        tblRet.Add("xNome", xNome.InnerText, Recordset.TP.tpString)
        If DestxNome IsNot Nothing Then
            tblRet.Add("DestxNome", DestxNome.InnerText, Recordset.TP.tpString)
        Else
            tblRet.Add("DestxNome", "", Recordset.TP.tpString)
        End If
        tblRet.Add("dEmi", dEmi.InnerText, Recordset.TP.tpDate)
        ' Invariant culture makes "1500.50" parse as 1500.50 whatever the machine locale.
        tblRet.Add("vNF", Convert.ToDecimal(vNF.InnerText, System.Globalization.CultureInfo.InvariantCulture))
        tblRet.Add("digVal", digVal.InnerText, Recordset.TP.tpString)
        tblRet.Add("dhRecbto", dhRecbto.InnerText, Recordset.TP.tpDate)
        tblRet.Add("cSitNFe", 1, Recordset.TP.tpInteger)
        fCommander.AtribuirDataOperador(tblRet)
        ' A row with the same key and branch is updated by its Controle; otherwise a new row is
        ' inserted.
        tblVerifica.Open("SELECT Controle FROM ConsultaNFeRetorno WHERE chNFe =  '" & mChaveSQL & "' AND Filial = " & byTblConsulta.Fields("Filial"), dbNFE, True)
        If tblVerifica.EOF = True Then
            dbNFE.Execute("ConsultaNFeRetorno", tblRet, fCommander.IDTerminal, "", True)
        Else
            dbNFE.Execute("UPDATE ConsultaNFeRetorno " & tblRet.Update & " WHERE Controle = " & tblVerifica.Fields("controle"))
        End If

        tblRet.Clear()
        tblRet.Add("cStat", 140)
        tblRet.Add("xMotivo", "Download disponibilizado", Recordset.TP.tpString)
        tblRet.Add("MensagemDownload", "140 - Download disponibilizado", Recordset.TP.tpString)
        tblRet.Add("Status", 1)
        tblRet.Add("xml", xml.OuterXml, Recordset.TP.tpString)
        fCommander.AtribuirDataOperador(tblRet)
        ' Chave, Filial and UF are added only on insert, so an update keeps the existing row's
        ' branch and state and changes only status and XML.
        tblVerifica.Open("SELECT * FROM DownloadNFE WHERE Chave = '" & mChaveSQL & "'", dbNFE, True)
        If tblVerifica.EOF = True Then
            tblRet.Add("Chave", byDFeItem.ChaveAcesso, Recordset.TP.tpString)
            tblRet.Add("Filial", byTblConsulta.Fields("Filial"), Recordset.TP.tpInteger)
            tblRet.Add("UF", byTblConsulta.Fields("UF"), Recordset.TP.tpString)
            dbNFE.Execute("INSERT INTO DownloadNFE " & tblRet.Insert)
        Else
            dbNFE.Execute("UPDATE DownloadNFE " & tblRet.Update & " WHERE Chave = '" & mChaveSQL & "'")
        End If

        ' The file is written only when the folder exists, the key has no MovimentoNFE row with
        ' Status -1, its ConsultaNFERetorno row has cSitConf 10 (tomador confirmation, set by the
        ' event method), and no imported NFeIMportacao row exists.
        If Directory.Exists(mCaminhoNFERecebidas) Then
            tblVerifica.Open("SELECT Controle FROM MovimentoNFE WHERE Status = - 1 AND Chave = '" & mChaveSQL & "'", dbNFE, True)
            If tblVerifica.EOF = True Then 'não existe na tabela movimento
                tblVerifica.Open("SELECT Controle, cSitNFe FROM ConsultaNFERetorno WHERE cSitConf IN (10) AND chNFe = '" & mChaveSQL & "'", dbNFE, True)
                If Not tblVerifica.EOF Then 'existe na tabela ConsultaNFERetorno e na tabela ConsultaNFEretornoItem sem nenhum evento

                    tblVerifica.Open("SELECT Controle FROM NFeIMportacao WHERE Importada = 1 AND Chave = '" & mChaveSQL & "'", dbNFE, True)
                    If tblVerifica.EOF = True Then 'não existe na tabela NFeIMportacao e existe somente na tabela ConsultaNFERetorno e na tabela ConsultaNFEretornoItem sem nenhum evento
                        ' The folder and key are joined with no separator, so mCaminhoNFERecebidas
                        ' must already end with one.
                        Dim SW As New StreamWriter(mCaminhoNFERecebidas & byDFeItem.ChaveAcesso & ".xml", False, New UTF8Encoding(False), 512)
                        SW.Write(xml.OuterXml)
                        SW.Close()
                    End If
                End If
            End If
        End If

        If fBaixarNotaAutomaticamente = 1 Then
            BaixarNotaAutomaticamente(byDFeItem.ChaveAcesso, byTblConsulta.Fields("Filial"))
        End If
    End Sub

    ''' <summary>
    ''' Maps an NFS-e event type to a cSitConf code from 10 to 19 and upserts it into the same
    ''' ConsultaNFeRetorno row the document method uses. Unrecognized types write nothing. A row
    ''' created here holds only the event fields until the document itself is saved.
    ''' </summary>
    Private Sub SalvarXMLEventoNSFEDFe(byTblConsulta As Recordset, byDFeItem As DFeItem, byXml As String, mCaminhoNFERecebidas As String)
        Dim EventoSalvo As Boolean = False
        Dim tblVerifica As New Recordset
        Dim tblRet As New Recordset

        Dim xml As New XmlDocument
        xml.LoadXml(byXml)
        tblRet.Clear()
        tblRet.Add("ControleConsulta", byTblConsulta.Fields("Controle"))
        tblRet.Add("Filial", byTblConsulta.Fields("Filial"), Recordset.TP.tpInteger)
        tblRet.Add("NSU", byDFeItem.NSU, Recordset.TP.tpInteger)
        tblRet.Add("chNFe", byDFeItem.ChaveAcesso, Recordset.TP.tpString)

        ' Cases are tested in order and the first match wins; under Option Compare Text the Like
        ' patterns ignore case.
        Select Case True
            Case byDFeItem.TipoEvento Like "CONFIRMACAO_TOMADOR"
                tblRet.Add("cSitConf", 10)
                EventoSalvo = True
            Case byDFeItem.TipoEvento Like "CONFIRMACAO_PRESTADOR"
                tblRet.Add("cSitConf", 11)
                EventoSalvo = True
            Case byDFeItem.TipoEvento Like "CONFIRMACAO_INTERMEDIARIO"
                tblRet.Add("cSitConf", 12)
                EventoSalvo = True
            Case byDFeItem.TipoEvento Like "CONFIRMACAO_TACITA"
                tblRet.Add("cSitConf", 13)
                EventoSalvo = True
            Case byDFeItem.TipoEvento Like "REJEICAO_TOMADOR"
                tblRet.Add("cSitConf", 14)
                EventoSalvo = True
            Case byDFeItem.TipoEvento Like "REJEICAO_PRESTADOR"
                tblRet.Add("cSitConf", 15)
                EventoSalvo = True
            Case byDFeItem.TipoEvento Like "REJEICAO_INTERMEDIARIO"
                tblRet.Add("cSitConf", 16)
                EventoSalvo = True
            Case byDFeItem.TipoEvento Like "ANULACAO_REJEICAO"
                tblRet.Add("cSitConf", 17)
                EventoSalvo = True
            ' Any type starting with CANCELAMENTO gets 18 except the substitution cancellation,
            ' which falls through to 19; both also set cSitNFE to 3.
            Case byDFeItem.TipoEvento Like "CANCELAMENTO*" And Not byDFeItem.TipoEvento = "CANCELAMENTO_POR_SUBSTITUICAO"
                tblRet.Add("cSitConf", 18)
                tblRet.Add("cSitNFE", 3)
                EventoSalvo = True
            Case byDFeItem.TipoEvento Like "CANCELAMENTO_POR_SUBSTITUICAO"
                tblRet.Add("cSitConf", 19)
                tblRet.Add("cSitNFE", 3)
                EventoSalvo = True
            Case Else
                EventoSalvo = False
        End Select

        ' Only recognized events reach the upsert; matching is by key and branch, as in
        ' SalvarXMLNFSEDFe.
        If EventoSalvo Then
            fCommander.AtribuirDataOperador(tblRet)
            tblVerifica.Open("SELECT Controle FROM ConsultaNFeRetorno WHERE chNFe =  '" & Replace(byDFeItem.ChaveAcesso, "'", "''") & "' AND Filial = " & byTblConsulta.Fields("Filial"), dbNFE, True)
            If tblVerifica.EOF = True Then
                dbNFE.Execute("ConsultanfeRetorno", tblRet, fCommander.IDTerminal, "", True)
            Else
                dbNFE.Execute("UPDATE ConsultaNFeRetorno " & tblRet.Update & " WHERE Controle = " & tblVerifica.Fields("controle"))
            End If
        End If
    End Sub
End Class
