' Validates fiscal XML bytes received by e-mail and saves each new document into a folder under
' its 44-character access key, updating the found and saved counters and appending each outcome to
' a daily log file. Duplicates are detected both against the NFEImportacao and CTEImportacao
' tables and against files already in the folder. A separate routine reads pending 'CONSULTAR NFSE
' DEST' rows joined with their branch data and hands each row to TransmiteConsultaDestNFSe.
Option Compare Text

Imports System.IO
Imports System.Xml
Imports CentralDranolix.Net
Imports System.Text.RegularExpressions
Imports System.Text

Partial Public Class NFeDistDFe

#Region "Leitura de XML do e-mail"
    ''' <summary>
    ''' Returns True only when the file was actually written; unparseable XML, a missing or
    ''' malformed key, a duplicate, or any I/O error all yield False.
    ''' </summary>
    Private Function SalvarDocumentoFiscalEmail(ByVal byXml As Byte(), ByVal byCaminho As String) As Boolean
        Dim lcCaminhoTemporario As String = ""
        Try
            Dim lcXmlDocument As XmlDocument = New XmlDocument()

            Using lcStream As MemoryStream = New MemoryStream(byXml)
                lcXmlDocument.Load(lcStream)
            End Using

            ' Both capitalisations of the CT-e info element are tried before NF-e, matching by
            ' local name so any namespace is ignored.
            Dim lcInfDFe As XmlNode = lcXmlDocument.SelectSingleNode("//*[local-name()='infCte']")

            If lcInfDFe Is Nothing Then
                lcInfDFe = lcXmlDocument.SelectSingleNode("//*[local-name()='infCTe']")
            End If

            If lcInfDFe Is Nothing Then
                lcInfDFe = lcXmlDocument.SelectSingleNode("//*[local-name()='infNFe']")
            End If

            If lcInfDFe Is Nothing OrElse lcInfDFe.Attributes Is Nothing OrElse lcInfDFe.Attributes("Id") Is Nothing Then
                Return False
            End If

            ' For example, an Id of "NFe" followed by 44 digits is 47 characters and becomes the
            ' 44-digit key once the prefix is cut below.
            Dim lcChave As String = Regex.Replace(lcInfDFe.Attributes("Id").Value, "[^a-zA-Z0-9]", "")

            If lcChave.StartsWith("NFe", StringComparison.OrdinalIgnoreCase) OrElse lcChave.StartsWith("CTe", StringComparison.OrdinalIgnoreCase) Then
                lcChave = lcChave.Substring(3)
            End If

            If lcChave.Length <> 44 Then
                Return False
            End If

            ' The found counter is raised before the duplicate checks, so it can exceed the saved
            ' counter.
            fXmlsEncontradosLeituraEmail += 1
            RegistrarLogLeituraEmail("XML encontrado: " & lcChave)

            If DocumentoJaImportado(lcChave) Then
                RegistrarLogLeituraEmail("XML ignorado (ja consta na importacao): " & lcChave)
                Return False
            End If

            ' The wildcard pattern matches any .xml file whose name contains the key, not just
            ' "<key>.xml".
            If Directory.GetFiles(byCaminho, "*" & lcChave & "*.xml").Length > 0 Then
                RegistrarLogLeituraEmail("XML ignorado (ja existe na pasta): " & lcChave)
                Return False
            End If

            Dim lcCaminhoXmlFinal As String = Path.Combine(byCaminho, lcChave & ".xml")
            lcCaminhoTemporario = Path.Combine(byCaminho, lcChave & ".tmp")

            ' Writing to a .tmp first means a partially written file never carries the final .xml
            ' name.
            File.WriteAllBytes(lcCaminhoTemporario, byXml)

            If File.Exists(lcCaminhoXmlFinal) Then
                File.Delete(lcCaminhoTemporario)
                lcCaminhoTemporario = ""
                RegistrarLogLeituraEmail("XML ignorado (ja existe na pasta): " & lcChave)
                Return False
            End If

            ' File.Move throws if the destination appeared meanwhile; the Catch below then removes
            ' the temporary file.
            File.Move(lcCaminhoTemporario, lcCaminhoXmlFinal)
            lcCaminhoTemporario = ""
            fXmlsGravadosLeituraEmail += 1
            RegistrarLogLeituraEmail("XML gravado: " & lcChave)

            Return True
        Catch ex As Exception
            ' The path is cleared after each successful delete or move, so only a leftover .tmp is
            ' removed here; a delete failure is ignored so the original error is still logged.
            If lcCaminhoTemporario <> "" AndAlso File.Exists(lcCaminhoTemporario) Then
                Try
                    File.Delete(lcCaminhoTemporario)
                Catch
                End Try
            End If

            RegistrarLogLeituraEmail("Nao foi possivel validar/gravar XML recebido por e-mail: " & ex.Message)
            Return False
        End Try
    End Function

    Private Function DocumentoJaImportado(ByVal byChave As String) As Boolean
        Dim lcRsVerificacao As New Recordset
        Dim lcSQL As String

        ' Apostrophes are doubled because the key is concatenated into the SQL text; any row from
        ' either table means the key is already imported.
        lcSQL = "SELECT TOP 1 1 FROM NFEImportacao WHERE Chave = '" & byChave.Replace("'", "''") & "'"
        lcSQL = lcSQL & " UNION ALL SELECT TOP 1 1 FROM CTEImportacao WHERE Chave = '" & byChave.Replace("'", "''") & "'"

        lcRsVerificacao.Open(lcSQL, dbNFE, True)

        Return Not lcRsVerificacao.EOF
    End Function

    Private Function PareceXml(ByVal byConteudo As Byte()) As Boolean
        If byConteudo.Length >= 2 Then
            ' Bytes FF FE or FE FF are a UTF-16 byte order mark, treated as XML without inspecting
            ' the text.
            If (byConteudo(0) = 255 AndAlso byConteudo(1) = 254) OrElse (byConteudo(0) = 254 AndAlso byConteudo(1) = 255) Then
                Return True
            End If
        End If

        ' Only the first 256 bytes are decoded; an empty array decodes to an empty string and
        ' returns False.
        Dim lcTamanho As Integer = Math.Min(byConteudo.Length, 256)

        Return Encoding.UTF8.GetString(byConteudo, 0, lcTamanho).TrimStart(ChrW(&HFEFF), " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf).StartsWith("<")
    End Function

    Private Sub RegistrarLogLeituraEmail(ByVal byMensagem As String)
        Dim lcArquivo As Integer = FreeFile()

        Try
            Dim lcPastaLog As String = fCommander.Caminho & "\log"

            If Not Directory.Exists(lcPastaLog) Then
                Directory.CreateDirectory(lcPastaLog)
            End If

            ' The file number is closed before opening, so reusing it cannot fail on a number left
            ' open.
            FileClose(lcArquivo)
            ' One log file per day, named with the date in yyyy-MM-dd form inside the log folder
            ' under fCommander.Caminho.
            FileOpen(lcArquivo, lcPastaLog & "\LerEmailE " & Format(Today, "yyyy-MM-dd") & ".txt", OpenMode.Append, OpenAccess.ReadWrite, OpenShare.Shared)
            PrintLine(lcArquivo, "(" & TimeOfDay & ") " & byMensagem)
            FileClose(lcArquivo)
        Catch ex As Exception
            ' Logging errors are swallowed so a log failure never interrupts reading the e-mail.
            FileClose(lcArquivo)
        End Try
    End Sub
#End Region

#Region "Distribuição C90"
    Public Sub ConsultarNFSENacDest()
        Dim lcRsDoctos As New Recordset
        Dim lcRsFiliais As New Recordset
        Dim lcSQL As String = "SELECT ConsultaNFE.*,"
        lcSQL = lcSQL & " Filial.Codigo, Filial.UF, Filial.Certificado, Filial.CertificadoBase64, Filial.CertificadoSenha, filial.CertificadoA3, Filial.CertificadoA3Senha, Filial.TipoDocumento, Filial.Documento, Filial.VersaoNFSe"
        lcSQL = lcSQL & " FROM ConsultaNFE"
        lcSQL = lcSQL & " INNER JOIN CRP0001.DBO.Filial AS Filial ON ConsultaNFE.Filial = Filial.Codigo"
        lcSQL = lcSQL & " WHERE ConsultaNFE.Status = 0 AND xServ = 'CONSULTAR NFSE DEST'"

        lcRsDoctos.Open(lcSQL, dbNFE, True)

        ' Rows are processed in the order the query returns them, one call per row.
        Do While Not lcRsDoctos.EOF
            TransmiteConsultaDestNFSe(lcRsDoctos)
            lcRsDoctos.MoveNext()
        Loop
    End Sub
#End Region

End Class
