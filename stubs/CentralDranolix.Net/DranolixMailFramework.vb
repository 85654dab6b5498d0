' Stand-in for the maker's CentralDranolix.Net mail helper (not available): sends one message
' through MailKit.
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit

Public Module DranolixMailFramework

    ' byRemetente is the sending account (Sender), byEmailOrigem/byNomeOrigem the From; addresses in
    ' byDestinatario, byCC and byCCO are separated by ";" or ","; byAnexos holds file paths separated
    ' by ";" or line breaks (NFE.EnviarEmailOld joins them with vbCrLf).
    Public Function EnviarEmailDranolixMailKit(byServidor As String, byPorta As Integer, byUsuario As String, bySenha As String,
                                               byRemetente As String, byEmailOrigem As String, byNomeOrigem As String,
                                               byAssunto As String, byMensagem As String, byDestinatario As String,
                                               byCCO As String, byCC As String, byHTML As Boolean, byTLS As Boolean, bySSL As Boolean,
                                               byAnexos As String, ByRef byMensagemErro As String) As Boolean
        Try
            Dim xMensagem As New MimeMessage()
            Dim xOrigem = If(String.IsNullOrWhiteSpace(byEmailOrigem), byRemetente, byEmailOrigem)
            xMensagem.From.Add(New MailboxAddress(If(byNomeOrigem, ""), Trim(xOrigem)))
            If Not String.IsNullOrWhiteSpace(byRemetente) AndAlso Not String.Equals(Trim(byRemetente), Trim(xOrigem), StringComparison.OrdinalIgnoreCase) Then
                xMensagem.Sender = New MailboxAddress("", Trim(byRemetente))
            End If
            AdicionarEnderecos(xMensagem.To, byDestinatario)
            AdicionarEnderecos(xMensagem.Cc, byCC)
            AdicionarEnderecos(xMensagem.Bcc, byCCO)
            If xMensagem.To.Count + xMensagem.Cc.Count + xMensagem.Bcc.Count = 0 Then Throw New ArgumentException("Nenhum destinatário informado.")
            xMensagem.Subject = If(byAssunto, "")

            Dim xCorpo As New BodyBuilder()
            If byHTML Then xCorpo.HtmlBody = If(byMensagem, "") Else xCorpo.TextBody = If(byMensagem, "")
            For Each xAnexo In If(byAnexos, "").Split({";"c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim xArquivo = Trim(xAnexo)
                If xArquivo = "" Then Continue For
                ' The code builds paths with "\"; without MONO_IOMAP they are read as "/".
                If Not File.Exists(xArquivo) AndAlso File.Exists(xArquivo.Replace("\", "/")) Then xArquivo = xArquivo.Replace("\", "/")
                If Not File.Exists(xArquivo) Then Throw New FileNotFoundException("Anexo não encontrado: " & xAnexo)
                ' Named by the last part of the path, whichever separator the caller used.
                xCorpo.Attachments.Add(xArquivo.Substring(xArquivo.LastIndexOfAny({"\"c, "/"c}) + 1), File.ReadAllBytes(xArquivo))
            Next
            xMensagem.Body = xCorpo.ToMessageBody()

            Using xCliente As New SmtpClient()
                Dim xSeguranca = If(bySSL, SecureSocketOptions.SslOnConnect, If(byTLS, SecureSocketOptions.StartTls, SecureSocketOptions.Auto))
                xCliente.Connect(byServidor, byPorta, xSeguranca)
                If Not String.IsNullOrEmpty(byUsuario) Then xCliente.Authenticate(byUsuario, If(bySenha, ""))
                xCliente.Send(xMensagem)
                xCliente.Disconnect(True)
            End Using
            byMensagemErro = ""
            Return True
        Catch ex As Exception
            byMensagemErro = ex.Message
            Return False
        End Try
    End Function

    Private Sub AdicionarEnderecos(byLista As InternetAddressList, byEnderecos As String)
        For Each xEndereco In If(byEnderecos, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            If Trim(xEndereco) <> "" Then byLista.Add(MailboxAddress.Parse(Trim(xEndereco)))
        Next
    End Sub

End Module
