' Works through pending NF-e and NFS-e manifest events and turns each successful one into a queued
' download request, with helpers for compressed payloads and state codes. LerDownload reads every
' ManifestoNFE row with Status 0, joined to its branch's certificate and environment settings. It
' transmits each event and writes back Status 1 or 2 with the message. After a success it marks
' the key in DownloadNFE and queues a ConsultaNFE request. Unzip and the two UF lookups are
' standalone helpers. Option Compare Text makes the string comparisons below, including Select
' Case on strings, case-insensitive.
Option Compare Text

Imports System.IO.Compression
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web.Services.Protocols
Imports CentralDranolix.Net
Imports Newtonsoft.Json
Imports System.IO
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.Math
Imports RestSharp
Imports System.Net.Security
Imports System.Security.Cryptography.Pkcs

Partial Public Class NFE

    Public Sub LerDownload()

        Dim tbDownload As New Recordset
        Dim BuscaAmbiente As Long = 0
        Dim Mensagem As String = ""
        Dim tbNotaSalva As New Recordset
        Dim tbNotaExiste As New Recordset
        Dim pSQL As String = ""
        Dim sFuncionou As Boolean

        Try

            pSQL = "SELECT ManifestoNFE.*, Filial.VersaoNFe, Filial.Documento AS FilialDocumento, Filial.AmbienteNFE AS FilialAmbienteNFE, Filial.UF AS FilialUF, Filial.AmbienteNFSe AS FilialAmbienteNFSe, Filial.VersaoNFSe AS FilialVersaoNFSe, Filial.CertificadoBase64 AS CertificadoBase64, Filial.Certificado AS Certificado, Filial.CertificadoSenha AS CertificadoSenha, Filial.CertificadoA3 AS CertificadoA3, Filial.CertificadoA3Senha AS CertificadoA3Senha"
            pSQL += " FROM ManifestoNFE"
            pSQL += " LEFT JOIN CRP0001..Filial AS Filial ON ManifestoNFE.Filial = Filial.Codigo"
            pSQL += " WHERE ManifestoNFE.Status = 0"
            tbDownload.Open(pSQL, dbNFE)

            Do While tbDownload.EOF = False

                ' These are reset on every row so a previous row's result or message never leaks
                ' into the next one.
                sFuncionou = False
                Mensagem = ""

                Try

                    ' A 50-character key takes the NFS-e path. Any other key is sent only when the
                    ' branch version is 4.00. Otherwise sFuncionou stays False and the row is
                    ' marked 2 with an empty message.
                    If Len(tbDownload.Fields("Chave")) = 50 Then

                        sFuncionou = TransmiteEventoNFSe(tbDownload, Mensagem)

                    Else

                        If tbDownload.Fields("Versaonfe") = "4.00" Then

                            ' Null HorarioVerao and cstat fall back to 0 through ValNull, and
                            ' concatenating "" turns a null xJust into an empty string.
                            sFuncionou = TransmitirEvento4(tbDownload.Fields("Chave"), tbDownload.Fields("Filial"), tbDownload.Fields("FilialUF"), tbDownload.Fields("tpEvento"), tbDownload.Fields("dhEvento"), tbDownload.Fields("descEvento"), Mensagem, ValNull(tbDownload.Fields("HorarioVerao"), 0), ValNull(tbDownload.Fields("cstat"), 0), tbDownload.Fields("xJust") & "", tbDownload.Fields("Sequencial"), True)

                        End If

                    End If

                    If sFuncionou = True Then
                        BuscaAmbiente = 1
                    Else
                        BuscaAmbiente = 2
                    End If

                Catch ex As Exception

                    BuscaAmbiente = 2
                    Mensagem = ex.Message

                End Try

                ' tbNotaSalva is reused for every statement in the loop, so it must be cleared
                ' before building this update.
                tbNotaSalva.Clear()
                ' The message is cut to its first 1000 characters before saving.
                tbNotaSalva.Add("MensagemEvento", Left(Mensagem, 1000), Recordset.TP.Texto)
                tbNotaSalva.Add("Status", BuscaAmbiente, Recordset.TP.Numerico)
                ' The row is identified by key, event type and sequence number, so several events
                ' for the same key are tracked separately. Single quotes in the key are doubled
                ' for the SQL literal.
                dbNFE.Execute("Update ManifestoNFE  " & tbNotaSalva.Update & " where chave = '" & Replace(tbDownload.Fields("Chave") & "", "'", "''") & "' and tpevento = " & tbDownload.Fields("tpevento") & " and Sequencial = " & tbDownload.Fields("Sequencial"))

                If BuscaAmbiente = 2 Then

                    Call Imprime(Mensagem)

                End If

                If BuscaAmbiente = 1 Then

                    ' Each successful row pauses the loop for two seconds before the download
                    ' bookkeeping starts.
                    Threading.Thread.Sleep(2000)

                    Dim pConsulta = False

                    tbNotaExiste.Open("SELECT Status FROM DownloadNFE WHERE Chave = '" & Replace(tbDownload.Fields("Chave") & "", "'", "''") & "' AND Filial = " & tbDownload.Fields("Filial"), dbNFE)

                    ' A missing DownloadNFE row, or one whose Status is not 1, leads to a
                    ' consultation. A row already at Status 1 is left untouched.
                    If tbNotaExiste.EOF = False Then

                        If ValNull(tbNotaExiste.Fields("Status"), "**") <> 1 Then

                            pConsulta = True

                        End If

                    Else

                        pConsulta = True

                    End If

                    If pConsulta = True Then

                        tbNotaSalva.Add("", Nothing, Recordset.TP.Numerico)
                        tbNotaSalva.Add("Chave", tbDownload.Fields("Chave"), Recordset.TP.Texto)
                        tbNotaSalva.Add("Filial", tbDownload.Fields("Filial"), Recordset.TP.Numerico)
                        tbNotaSalva.Add("UF", tbDownload.Fields("FilialUF"), Recordset.TP.Texto)
                        tbNotaSalva.Add("Status", 0, Recordset.TP.Numerico)
                        fCommander.AtribuirDataOperador(tbNotaSalva)
                        ' EOF here still reflects the lookup above, which decides between
                        ' inserting a new DownloadNFE row and resetting the existing one to Status
                        ' 0.
                        If tbNotaExiste.EOF = True Then
                            dbNFE.Execute("INSERT INTO DownloadNFE " & tbNotaSalva.Insert())
                        Else
                            dbNFE.Execute("UPDATE DownloadNFE " & tbNotaSalva.Update() & " WHERE Chave = '" & Replace(tbDownload.Fields("Chave") & "", "'", "''") & "' AND Filial = " & tbDownload.Fields("Filial"))
                        End If

                        ' A second, separate record is built for the ConsultaNFE request, so the
                        ' fields added for DownloadNFE must be cleared first.
                        tbNotaSalva.Clear()

                        tbNotaSalva.Add("Filial", tbDownload.Fields("Filial"), Recordset.TP.Numerico)

                        tbNotaSalva.Add("Status", 0, Recordset.TP.Numerico)

                        ' NFS-e keys are queued with version 1.00 and the NFS-e environment of the
                        ' branch. NF-e keys use 1.01 and the NF-e environment.
                        If Len(tbDownload.Fields("Chave")) = 50 Then

                            tbNotaSalva.Add("Versao", "1.00", Recordset.TP.Texto)

                        Else

                            tbNotaSalva.Add("Versao", "1.01", Recordset.TP.Texto)

                        End If

                        tbNotaSalva.Add("tpAmb", IIf(Len(tbDownload.Fields("Chave")) = 50, tbDownload.Fields("FilialAmbienteNFSe"), tbDownload.Fields("FilialAmbienteNFE")), Recordset.TP.Numerico)

                        If Len(tbDownload.Fields("Chave")) = 50 Then

                            tbNotaSalva.Add("xServ", "CONSULTAR NFSE DEST", Recordset.TP.Texto)

                        Else

                            tbNotaSalva.Add("xServ", "CONSULTAR NFE DEST", Recordset.TP.Texto)

                        End If

                        ' Every character that is not a letter or digit is stripped, so
                        ' "12.345.678/0001-90" becomes "12345678000190".
                        tbNotaSalva.Add("CNPJ", Regex.Replace(tbDownload.Fields("FilialDocumento").ToString(), "[^a-zA-Z0-9]", ""), Recordset.TP.Texto)
                        tbNotaSalva.Add("indNFe", 0, Recordset.TP.Numerico) 'Sim,  0-Todas as NFes; 1-Apenas as NFes que ainda não tiveram Manifesto de Operação do Destinatário (efetivado pelo Fisco); 2-Apenas as NFes que TÊM Manifesto de Operação do Destinatário. Caso informe 0, deverá, obrigatoriamente, informar a tag indEmi = 0.
                        tbNotaSalva.Add("indEmi", 0, Recordset.TP.Numerico) 'Condicional, 0-Todas as NFes; 1-Apenas as NFes emitidas por terceiros;
                        ' The request always targets the single key in chNFe and starts from NSU
                        ' 0.
                        tbNotaSalva.Add("ultNSU", 0, Recordset.TP.Numerico) 'Não
                        tbNotaSalva.Add("chNFe", tbDownload.Fields("Chave"), Recordset.TP.Texto) 'Não

                        fCommander.AtribuirDataOperador(tbNotaSalva)

                        dbNFE.Execute("ConsultaNFE", tbNotaSalva, fCommander.IDTerminal)

                    End If

                End If

                tbDownload.MoveNext()

            Loop

        Catch ex As Exception

            ' This catch handles failures outside the per-row transmission, such as database
            ' errors. The loop stops there, and any rows not yet reached keep Status 0.
            Dim vMensagemErro As String = "Erro ao tentar receber retorno do Manifesto. Chave: [" & tbDownload.Fields("Chave") & "] - Sequencial: [" & tbDownload.Fields("Sequencial") & "]. Erro: " & ex.Message

            Call Imprime(vMensagemErro)

        End Try

    End Sub

    ''' <summary>
    ''' Decodes a base64 string, gunzips it and returns the text as UTF-8. At most 5,120,000
    ''' decompressed bytes are kept, and anything beyond that is dropped.
    ''' </summary>
    Public Shared Function Unzip(value As String) As String

        Dim input__1 As Byte() = Convert.FromBase64String(value)
        Dim buffer1 As Byte()
        Dim result As String

        Using stream As New MemoryStream(input__1)

            Using gzip As New GZipStream(stream, CompressionMode.Decompress)

                ' The upper bound 5*1024*1000 gives 5,120,001 zero-filled bytes. Unused space
                ' stays zero and is trimmed after decoding.
                buffer1 = New Byte(5 * 1024 * 1000) {}

                Dim totalSize As Long = 0
                Dim lido As Integer

                Do
                    ' Each read appends at offset totalSize and asks only for the space left. A
                    ' read can return fewer bytes than requested, so the loop continues until a
                    ' read returns 0 or the limit is reached.
                    lido = gzip.Read(buffer1, CInt(totalSize), 5 * 1024 * 1000 - CInt(totalSize))
                    totalSize += lido
                Loop While lido > 0 AndAlso totalSize < 5 * 1024 * 1000

            End Using

            ' The whole buffer is decoded and trailing NUL characters are removed. For 300
            ' decompressed bytes, the text comes from those 300 bytes once the zero tail is
            ' trimmed. Real trailing NULs in the data are removed as well.
            result = Encoding.UTF8.GetString(buffer1).TrimEnd(ControlChars.NullChar)

        End Using

        Return result

    End Function

    ''' <summary>
    ''' Maps a numeric state code to its two-letter abbreviation, for example 35 returns "SP" and 43
    ''' returns "RS". Any code not listed, including 0, returns an empty string.
    ''' </summary>
    Private Function BuscarUF(bycUF As Long) As String

        Select Case bycUF

            Case 11 : Return "RO"

            Case 12 : Return "AC"

            Case 13 : Return "AM"

            Case 14 : Return "RR"

            Case 15 : Return "PA"

            Case 16 : Return "AP"

            Case 17 : Return "TO"

            Case 21 : Return "MA"

            Case 22 : Return "PI"

            Case 23 : Return "CE"

            Case 24 : Return "RN"

            Case 25 : Return "PB"

            Case 26 : Return "PE"

            Case 27 : Return "AL"

            Case 28 : Return "SE"

            Case 29 : Return "BA"

            Case 31 : Return "MG"

            Case 32 : Return "ES"

            Case 33 : Return "RJ"

            Case 35 : Return "SP"

            Case 41 : Return "PR"

            Case 42 : Return "SC"

            Case 43 : Return "RS"

            Case 50 : Return "MS"

            Case 51 : Return "MT"

            Case 52 : Return "GO"

            Case 53 : Return "DF"

            Case Else : Return ""

        End Select

    End Function

    ''' <summary>
    ''' Reverse of BuscarUF, for example "SP" returns 35. Under Option Compare Text, "sp" matches as
    ''' well. "NACIONAL" maps to 91, which has no entry in BuscarUF, and any other text returns 0.
    ''' </summary>
    Private Function BuscarcUF(byUF As String) As Long

        Select Case byUF

            Case "RO" : Return 11

            Case "AC" : Return 12

            Case "AM" : Return 13

            Case "RR" : Return 14

            Case "PA" : Return 15

            Case "AP" : Return 16

            Case "TO" : Return 17

            Case "MA" : Return 21

            Case "PI" : Return 22

            Case "CE" : Return 23

            Case "RN" : Return 24

            Case "PB" : Return 25

            Case "PE" : Return 26

            Case "AL" : Return 27

            Case "SE" : Return 28

            Case "BA" : Return 29

            Case "MG" : Return 31

            Case "ES" : Return 32

            Case "RJ" : Return 33

            Case "SP" : Return 35

            Case "PR" : Return 41

            Case "SC" : Return 42

            Case "RS" : Return 43

            Case "MS" : Return 50

            Case "MT" : Return 51

            Case "GO" : Return 52

            Case "DF" : Return 53

            Case "NACIONAL" : Return 91

            Case Else : Return 0

        End Select

    End Function

End Class
