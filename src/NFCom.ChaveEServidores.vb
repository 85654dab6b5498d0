' Builds the NFCom access key and saves it, with its random code and check digit, on the
' MovimentoNFE row. Also loads an X509 certificate, either from A1 bytes or from the current
' user's store, and points the late-bound o_NFeRecepcao object at the SVRS web service matching
' state, version, model, environment and service. The two key builders follow the same steps and
' differ only in how the issuer document is cleaned and how characters become weights. Option
' Compare Text makes every = and InStr comparison here case-insensitive, including certificate
' subjects and UF lookups. dbNFCom, the fBaseCupom prefix and the fCommander helpers are shared by
' all methods.
Option Compare Text
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports CentralDranolix.Net

Partial Public Class NFCom

    ''' <summary>
    ''' Returns the key, or an empty string when the filial's UF has no row in ufregiao; in that
    ''' case Imprime reports it and nothing is written. Layout: 2-digit IBGE code, yyMM of byData,
    ''' 14-digit issuer document, ModeloNFe, 3-digit series, 9-digit number, tpEmis, 8-digit random
    ''' code, then one check digit.
    ''' </summary>
    Public Function CalcularChaveNFCom(ByVal bytblNFE As Recordset, ByVal bytblFilial As Recordset, ByVal byData As String, ByVal byNota As Long, ByVal bySerieNFE As String, ByVal bytpEmis As Long) As String
        Dim tblUF_Regiao As New Recordset
        Dim tblCriararay As New Recordset
        Dim tblNota As New Recordset
        Dim i_Posicao, i_Numero, j, k, m_Digito As Long
        Dim sChave As String

        sChave = ""

        tblUF_Regiao.Open("select * from ufregiao where estado = '" & bytblFilial.Fields("UF") & "'", dbNFCom, True, 0, 10, 0, "")
        If tblUF_Regiao.EOF Then
            Imprime("Codigo do IBGE para estado [" & bytblFilial.Fields("UF") & "] não encontrado!", bytblNFE.Fields("controle"), 0, True, True, False, 0)
            Return sChave
        End If

        i_Numero = 0
        ' Reuses the random code already saved for this controle, so recomputing the key for the
        ' same row keeps it stable; a stored value above eight digits is discarded so a new one is
        ' drawn.
        tblNota.Open("SELECT Numero FROM " & fBaseCupom & ".MovimentoNFE as MovimentoNFE WHERE Controle = " & bytblNFE.Fields("controle"), dbNFCom, True, 0, 10, 0, "")
        If Not tblNota.EOF Then
            i_Numero = tblNota.Fields("Numero")
            If i_Numero > 99999999 Then
                i_Numero = 0
            End If
        End If
        ' Draws codes from 1 to 9999999 until none is already used in MovimentoNFE and its decimal
        ' text appears nowhere in the list of repeated and sequential digit runs below.
        If i_Numero = 0 Then
            Dim i As String
            i = "00000000, 11111111, 22222222, 33333333,
                                                       44444444, 55555555, 66666666, 77777777, 88888888, 99999999, 12345678,
                                                       23456789, 34567890, 45678901, 56789012, 67890123, 78901234, 89012345,
                                                       90123456, 01234567"

            Do
                ' Randomize reseeds from the timer on every pass before Rnd is read.
                Randomize()
                i_Numero = Int(9999999 * Rnd() + 1)
                tblNota.Open("SELECT 1 FROM " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where numero = " & i_Numero, dbNFCom, True, 0, 10, 0, "")
            Loop While Not (tblNota.EOF And InStr(i, i_Numero) = 0)
        End If

        ' The document passes through fCommander.SoNumeros and ValNull, then CDbl and Format pad
        ' it to 14 digits; CDbl throws for a non-numeric series and CDate for a byData that is not
        ' a date.
        sChave = Format(tblUF_Regiao.Fields("codigoibge"), "00") & Format(CDate(byData), "yyMM") & Format(CDbl(fCommander.ValNull(fCommander.SoNumeros(bytblFilial.Fields("Documento"), ""), "**")), "00000000000000") & bytblNFE.Fields("ModeloNFe") & Format(CDbl(bySerieNFE), "000") & Format(byNota, "000000000") & bytpEmis & Format(i_Numero, "00000000")

        j = 2
        k = 0
        ' Modulo 11 with weights 2 to 9 applied from the rightmost digit leftwards, restarting at
        ' 2 after 9. Example: a key ending in 3,7 contributes 7*2 + 3*3 = 23 before the next
        ' weight 4.
        For i_Posicao = Len(sChave) To 1 Step -1
            k = k + j * Mid(sChave, i_Posicao, 1)
            j = j + 1
            If j = 10 Then
                j = 2
            End If
        Next
        ' A remainder of 0 or 1 gives 11 or 10, which maps to 0. For k = 105, 105 Mod 11 = 6 and
        ' the digit is 5; for k = 100 the remainder is 1 and the digit is 0.
        m_Digito = 11 - ((k) Mod 11)
        If m_Digito > 9 Then
            m_Digito = 0
        End If

        sChave = sChave & m_Digito

        ' This first update writes key, code and digit, and any failure here propagates to the
        ' caller.
        tblCriararay.Clear()
        tblCriararay.Add("chave", sChave, 2)
        tblCriararay.Add("numero", i_Numero, 1)
        tblCriararay.Add("digito", m_Digito, 0)
        fCommander.AtribuirDataOperador(tblCriararay)
        dbNFCom.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblCriararay.Update(False) & " where controle = " & bytblNFE.Fields("controle"))

        tblCriararay.Add("", Nothing, 0)
        tblCriararay.Add("FilialNfe", bytblFilial.Fields("codigo"), 1)
        tblCriararay.Add("NotaNfe", byNota, 1)
        tblCriararay.Add("SerieNfe", bySerieNFE, 2)
        tblCriararay.Add("DataNfe", byData, 3)
        fCommander.AtribuirDataOperador(tblCriararay)
        ' The second update, with filial, note, series and date, runs with errors suppressed, so
        ' if it fails the key is still returned and the first update stands.
        On Error Resume Next
        dbNFCom.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblCriararay.Update(False) & " where controle = " & bytblNFE.Fields("controle"))
        On Error GoTo 0

        Return sChave

    End Function

    ''' <summary>
    ''' Same flow as CalcularChaveNFCom, but the issuer document keeps letters as well as digits.
    ''' Each of the first 43 characters is weighted by its ASCII code minus 48, so '7' counts 7 and
    ''' 'A' counts 17.
    ''' </summary>
    Public Function CalcularChaveNFComAlfaNumerica(ByVal bytblNFE As Recordset, ByVal bytblFilial As Recordset, ByVal byData As String, ByVal byNota As Long, ByVal bySerieNFE As String, ByVal bytpEmis As Long) As String
        Dim tblUF_Regiao As New Recordset
        Dim tblCriararay As New Recordset
        Dim tblNota As New Recordset
        Dim i_Posicao, i_Numero, j, k, m_Digito As Long
        Dim sChave As String
        ' Holds the values of key positions 0 to 42; a key shorter than 43 characters makes the
        ' indexing below throw.
        Dim DigitosVerificadores(42) As Byte

        sChave = ""

        tblUF_Regiao.Open("select * from ufregiao where estado = '" & bytblFilial.Fields("UF") & "'", dbNFCom, True, 0, 10, 0, "")
        If tblUF_Regiao.EOF Then
            Imprime("Codigo do IBGE para estado [" & bytblFilial.Fields("UF") & "] não encontrado!", bytblNFE.Fields("controle"), 0, True, True, False, 0)
            Return sChave
        End If

        i_Numero = 0
        tblNota.Open("SELECT Numero FROM " & fBaseCupom & ".MovimentoNFE as MovimentoNFE WHERE Controle = " & bytblNFE.Fields("controle"), dbNFCom, True, 0, 10, 0, "")
        If Not tblNota.EOF Then
            i_Numero = tblNota.Fields("Numero")
            If i_Numero > 99999999 Then
                i_Numero = 0
            End If
        End If
        ' The range here is 1 to 100000000, with the same exclusion rules as in
        ' CalcularChaveNFCom.
        If i_Numero = 0 Then
            Dim i As String
            i = "00000000, 11111111, 22222222, 33333333,
                                       44444444, 55555555, 66666666, 77777777, 88888888, 99999999, 12345678,
                                       23456789, 34567890, 45678901, 56789012, 67890123, 78901234, 89012345,
                                       90123456, 01234567"

            Do
                Randomize()
                i_Numero = Int(100000000 * Rnd() + 1)
                tblNota.Open("SELECT 1 FROM " & fBaseCupom & ".MovimentoNFE as MovimentoNFE where numero = " & i_Numero, dbNFCom, True, 0, 10, 0, "")
            Loop While Not (tblNota.EOF And InStr(i, i_Numero) = 0)
        End If

        ' Regex.Replace strips everything except ASCII letters and digits from Documento, and
        ' PadLeft fills it to 14 with zeros; a longer value is not cut.
        sChave = Format(tblUF_Regiao.Fields("codigoibge"), "00") & Format(CDate(byData), "yyMM") & System.Text.RegularExpressions.Regex.Replace(bytblFilial.Fields("Documento").ToString(), "[^a-zA-Z0-9]", "").PadLeft(14, "0"c) & bytblNFE.Fields("ModeloNFe") & Format(CDbl(bySerieNFE), "000") & Format(byNota, "000000000") & bytpEmis & Format(i_Numero, "00000000")

        'Calcula DV
        j = 2
        k = 0
        For i_Posicao = 0 To 42
            DigitosVerificadores(i_Posicao) = CByte(Asc(sChave(i_Posicao)) - 48)
        Next

        ' Weights run 2 to 9 from position 42 leftwards, as in the numeric version.
        For i_Posicao = 42 To 0 Step -1
            k += Convert.ToInt32(DigitosVerificadores(i_Posicao)) * j
            j = j + 1
            If j > 9 Then
                j = 2
            End If
        Next
        ' Remainders 0 and 1 yield digit 0.
        m_Digito = 11 - ((k) Mod 11)
        If m_Digito >= 10 Then
            m_Digito = 0
        End If

        sChave = sChave & m_Digito

        tblCriararay.Clear()
        tblCriararay.Add("chave", sChave, 2)
        tblCriararay.Add("numero", i_Numero, 1)
        tblCriararay.Add("digito", m_Digito, 0)
        fCommander.AtribuirDataOperador(tblCriararay)
        dbNFCom.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblCriararay.Update(False) & " where controle = " & bytblNFE.Fields("controle"))

        tblCriararay.Add("", Nothing, 0)
        tblCriararay.Add("FilialNfe", bytblFilial.Fields("codigo"), 1)
        tblCriararay.Add("NotaNfe", byNota, 1)
        tblCriararay.Add("SerieNfe", bySerieNFE, 2)
        tblCriararay.Add("DataNfe", byData, 3)
        fCommander.AtribuirDataOperador(tblCriararay)
        On Error Resume Next
        dbNFCom.Execute("update " & fBaseCupom & ".MovimentoNFE " & tblCriararay.Update(False) & " where controle = " & bytblNFE.Fields("controle"))
        On Error GoTo 0

        Return sChave

    End Function

    ''' <summary>
    ''' Returns the key of the model-62 row with Servico = 2 for the given note number and filial.
    ''' When no row exists it returns the string "0", because the integer 0 assigned to a String
    ''' becomes "0". This query uses MovimentoNFE without the fBaseCupom prefix.
    ''' </summary>
    Private Function BuscaChaveSusbtituida(ByVal byNFSeSubstituida As Long, ByVal byFilial As Long) As String
        Dim tblNFSe As New Recordset
        Dim sChavesSubstituidas As String

        sChavesSubstituidas = 0

        tblNFSe.Open(String.Format("SELECT Chave FROM MovimentoNFE WHERE NotaNFE = {0} AND FilialNFE = {1} AND ModeloNFE = 62 AND Servico = 2", byNFSeSubstituida, byFilial), dbNFCom, True, 0, 10, 0, "")

        If Not tblNFSe.EOF Then
            sChavesSubstituidas = fCommander.ValNull(tblNFSe.Fields("Chave"), "**")
        End If

        Return sChavesSubstituidas
    End Function

    ''' <summary>
    ''' Describes one web-service endpoint; BuscarURL matches on UF, Versao, Modelo, Ambiente and ID
    ''' and then uses URL and Classe. Server is not read in this file.
    ''' </summary>
    Public Class NFeServer
        Public Property Server As String
        Public Property UF As String
        Public Property ID As String
        Public Property Versao As String
        Public Property Modelo As String
        Public Property Ambiente As String
        Public Property URL As String
        Public Property Classe As String
    End Class


    ''' <summary>
    ''' With byCertificadoA3 blank, loads an A1 certificate from Base64 text when given, otherwise
    ''' from the bytes of byCertificado under Encoding.Default. With it filled, looks the
    ''' certificate up in the store by subject. Either way the NotAfter date is passed to
    ''' GravaEntradaPadrao, and a missing or empty certificate raises an exception.
    ''' </summary>
    Public Function ObterCertificado(ByVal byCertificadoBase64 As Object, ByVal byCertificado As String, ByVal bySenha As String, ByVal byCertificadoA3 As String, ByVal byCertificadoA3Senha As String) As X509Certificate2
        Dim tCertificado As New X509Certificate2
        Dim tNomeArquivo() As Byte

        If Trim(byCertificadoA3) = "" Then
            ' A DBNull or empty Base64 value falls through to byCertificado; Nothing also compares
            ' equal to "" here.
            If Not IsDBNull(byCertificadoBase64) AndAlso byCertificadoBase64 <> "" Then
                tNomeArquivo = Convert.FromBase64String(byCertificadoBase64)
            Else
                tNomeArquivo = System.Text.Encoding.Default.GetBytes(byCertificado)
            End If

            If IsNothing(tNomeArquivo) Then
                Throw New System.Exception("Certificado Digital A1 não encontrado ou inválido")
            End If

            If tNomeArquivo.Length = 0 Then
                Throw New System.Exception("Certificado Digital A1 não encontrado ou inválido")
            End If

            ' MachineKeySet keeps the private key in the machine store rather than the user
            ' profile, and Exportable allows it to be exported; a wrong password or bad bytes
            ' throw CryptographicException.
            tCertificado = New X509Certificate2(tNomeArquivo, bySenha, X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.Exportable)
            fCommander.GravaEntradaPadrao("DATA VALIDADE CERTIFICADO", tCertificado.NotAfter.ToString(), dbNFCom, 0)
            ObterCertificado = tCertificado
        Else
            tCertificado = obterCertificadoRepositorio(byCertificadoA3)
            If IsNothing(tCertificado) Then
                Throw New System.Exception("Certificado Digital A3 não encontrado ou inválido")
            End If
            fCommander.GravaEntradaPadrao("DATA VALIDADE CERTIFICADO", tCertificado.NotAfter.ToString(), dbNFCom, 0)
            ObterCertificado = tCertificado
        End If
    End Function

    ''' <summary>
    ''' Scans the current user's personal store and returns the first certificate whose full Subject
    ''' equals the argument, compared without case under Option Compare Text, or Nothing when none
    ''' matches.
    ''' </summary>
    Public Function obterCertificadoRepositorio(sCertificadoSubject As String) As X509Certificate2

        ' Seleciona o certificado do repositorio
        Dim store As X509Store = New X509Store("My", StoreLocation.CurrentUser)
        Dim x509Certificate2 As X509Certificate2 = Nothing
        Try
            ' OpenExistingOnly throws if the store does not exist; Finally closes it in every
            ' case.
            store.Open(OpenFlags.OpenExistingOnly)

            For Each c As X509Certificate2 In store.Certificates

                If c.Subject = sCertificadoSubject Then
                    x509Certificate2 = c
                    Exit For
                End If
            Next
        Finally
            store.Close()
        End Try
        Return x509Certificate2
    End Function

    ''' <summary>
    ''' Sets o_NFeRecepcao to a new instance of the matching service class with its Url set; when
    ''' nothing matches, o_NFeRecepcao keeps its previous value.
    ''' </summary>
    Public Sub BuscarURL(ByVal byUF As String, ByVal byVersao As String, ByVal byModelo As String, ByVal byAmbiente As String, ByVal byID As String)
        Dim bAchou As NFeServer
        Dim lsNFeServer As New List(Of NFeServer)

        byUF = Trim(byUF)

        ' Listed states are served by SVRS. Any other code stays as given and finds no endpoint,
        ' since every entry below is SVRS.
        Select Case byUF
            Case "AC", "AL", "AM", "AP", "BA", "CE", "DF", "ES", "GO", "MA", "PA", "PB", "PR", "PE", "PI", "RJ", "RN", "RO", "RR", "RS", "SC",
                    "SP", "SE", "TO"
                byUF = "SVRS"
        End Select

        ' Ambiente "1" entries point to the production hosts.
        lsNFeServer.Add(New NFeServer With {.UF = "SVRS", .Versao = "1.00", .Modelo = "62", .Ambiente = "1", .ID = "NFComConsulta", .URL = "https://nfcom.svrs.rs.gov.br/WS/NFComConsulta/NFComConsulta.asmx", .Classe = "NFComConsulta.NFComConsulta"})
        lsNFeServer.Add(New NFeServer With {.UF = "SVRS", .Versao = "1.00", .Modelo = "62", .Ambiente = "1", .ID = "NFComRecepcao", .URL = "https://nfcom.svrs.rs.gov.br/WS/NFComRecepcao/NFComRecepcao.asmx", .Classe = "NFComRecepcao.NFComRecepcao"})
        lsNFeServer.Add(New NFeServer With {.UF = "SVRS", .Versao = "1.00", .Modelo = "62", .Ambiente = "1", .ID = "NFComRecepcaoEvento", .URL = "https://nfcom.svrs.rs.gov.br/WS/NFComRecepcaoEvento/NFComRecepcaoEvento.asmx", .Classe = "NFComRecepcaoEvento.NFComRecepcaoEvento"})
        lsNFeServer.Add(New NFeServer With {.UF = "SVRS", .Versao = "1.00", .Modelo = "62", .Ambiente = "1", .ID = "NFComStatusServico", .URL = "https://nfcom.svrs.rs.gov.br/WS/NFComStatusServico/NFComStatusServico.asmx", .Classe = "NFComStatusServico.NFComStatusServico"})

        ' Ambiente "2" entries point to the homologation hosts.
        lsNFeServer.Add(New NFeServer With {.UF = "SVRS", .Versao = "1.00", .Modelo = "62", .Ambiente = "2", .ID = "NFComConsulta", .URL = "https://nfcom-homologacao.svrs.rs.gov.br/WS/NFComConsulta/NFComConsulta.asmx", .Classe = "NFComConsulta.NFComConsulta"})
        lsNFeServer.Add(New NFeServer With {.UF = "SVRS", .Versao = "1.00", .Modelo = "62", .Ambiente = "2", .ID = "NFComRecepcao", .URL = "https://nfcom-homologacao.svrs.rs.gov.br/WS/NFComRecepcao/NFComRecepcao.asmx", .Classe = "NFComRecepcao.NFComRecepcao"})
        lsNFeServer.Add(New NFeServer With {.UF = "SVRS", .Versao = "1.00", .Modelo = "62", .Ambiente = "2", .ID = "NFComRecepcaoEvento", .URL = "https://nfcom-homologacao.svrs.rs.gov.br/WS/NFComRecepcaoEvento/NFComRecepcaoEvento.asmx", .Classe = "NFComRecepcaoEvento.NFComRecepcaoEvento"})
        lsNFeServer.Add(New NFeServer With {.UF = "SVRS", .Versao = "1.00", .Modelo = "62", .Ambiente = "2", .ID = "NFComStatusServico", .URL = "https://nfcom-homologacao.svrs.rs.gov.br/WS/NFComStatusServico/NFComStatusServico.asmx", .Classe = "NFComStatusServico.NFComStatusServico"})


        ' The other fields are compared with =, which is case-insensitive under Option Compare
        ' Text; ID is upper-cased on both sides.
        bAchou = lsNFeServer.Find(Function(pProcura As NFeServer) pProcura.UF = byUF And pProcura.Versao = byVersao And pProcura.Modelo = byModelo And pProcura.Ambiente = byAmbiente And pProcura.ID.ToUpper = byID.ToUpper)

        If bAchou IsNot Nothing Then
            ' Type.GetType returns Nothing if "CentralNFe.Net." plus Classe cannot be resolved
            ' from the calling assembly or mscorlib, and CreateInstance then throws.
            o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & bAchou.Classe))
            o_NFeRecepcao.Url = bAchou.URL
        End If

    End Sub

    ''' <summary>
    ''' Returns a UTC offset in "±HH:MM" form. Blank byFusoHorario gives -03:00, or -02:00 when
    ''' byHorarioVerao is non-zero. A six-character offset is used as given, and when byHorarioVerao
    ''' is 1 its hour is reduced by one, so "-04:00" becomes "-03:00". Any other length falls back
    ''' to -03:00.
    ''' </summary>
    Private Function FusoHorario(ByVal byHorarioVerao As Byte, ByVal byFusoHorario As String) As String
        Dim bAno As Long

        FusoHorario = "-03:00"

        If Trim(byFusoHorario) = "" Then
            If byHorarioVerao = 0 Then
                FusoHorario = "-03:00"
            Else
                FusoHorario = "-02:00"
            End If
        Else
            If Len(byFusoHorario) = 6 Then
                FusoHorario = byFusoHorario
                If byHorarioVerao = 1 Then
                    ' Characters 2 and 3 are the hour digits; the sign and ":MM" are copied
                    ' unchanged.
                    bAno = CLng(Mid(byFusoHorario, 2, 2))
                    bAno = bAno - 1
                    FusoHorario = Mid(byFusoHorario, 1, 1) & Format(bAno, "00") & Mid(byFusoHorario, 4, 3)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the SHA-1 of the text's Encoding.Default bytes as Base64, always 28 characters for
    ''' the 20-byte digest.
    ''' </summary>
    Private Function CalculaHashToBase64String(ByVal byTexto As String) As String
        Dim bBytesTexto As Byte()

        bBytesTexto = System.Text.Encoding.Default.GetBytes(byTexto)

        Return Convert.ToBase64String(New SHA1CryptoServiceProvider().ComputeHash(bBytesTexto))
    End Function

End Class
