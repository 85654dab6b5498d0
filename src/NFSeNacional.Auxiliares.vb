' Helpers for the NFS-e flow: reading observation text, logging and storing error messages, moving
' a sale between error and earlier order statuses, building XML fragments, working out tax
' withholding, building the access key, cancelling a replaced note and signing XML with a
' certificate. Imprime always writes the daily log file first, then may update MovimentoNFE and
' call SetaStatusPedidoErro or SetaStatusPedidoAnteriorAoErro on the same fDB connection.
' geraAssinaturaDigitalXML loads its key through ObterCertificado, which uses
' obterCertificadoRepositorio for A3 certificates. Option Compare Text makes every string
' comparison here case-insensitive, including the certificate subject match.
Option Compare Text
Imports CentralDranolix.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Security.Cryptography.Xml
Imports System.Xml.Schema
Imports System.Text
Imports System.Security.Cryptography

Partial Public Class NFSeNacional

#Region "ROTINAS PRIVADAS"

    ''' <summary>
    ''' Joins the text of all type 2 and type 3 rows for a movement with " ** " between them.
    ''' Example: rows "A" and "B" give "A ** B ** ", and trimming the last four characters leaves "A
    ''' ** B". With no rows it returns "".
    ''' </summary>
    Public Function CarregarTextos(byControle As Long) As String
        Dim xTexto As String
        Dim TblT As New Recordset
        Dim xSQL As String
        Dim xObs As String = ""

        xTexto = ""
        xSQL = "select *"
        xSQL = xSQL & " from GERAL..MovimentoTexto as MovimentoTexto"
        xSQL = xSQL & " where (tipoobs = 2 or tipoobs = 3)"
        xSQL = xSQL & " and ItemControle =  " & byControle
        ' When the NotaSaidaOrdemTexto entry is set, rows follow ordem and controle only;
        ' otherwise rows with a higher informado value come first.
        If fCommander.BuscaEntradaPadrao("NotaSaidaOrdemTexto", fDB) <> "" Then
            xSQL = xSQL & " order by ordem, controle"
        Else
            xSQL = xSQL & " order by informado desc, ordem, controle"
        End If
        TblT.Open(xSQL, fDB, True, , 10)
        If Not TblT.EOF Then
            Do While Not TblT.EOF
                If TblT.Fields("TipoObs") = 3 Then
                    xObs = xObs & TblT.Fields("Texto") & " ** "
                End If
                If TblT.Fields("TipoObs") = 2 Then
                    xObs = xObs & TblT.Fields("Texto") & " ** "
                End If
                TblT.MoveNext()
            Loop
            xTexto = xObs
            ' Each appended row adds a four-character separator, so the trim removes exactly the
            ' final " ** ".
            If Len(xTexto) >= 4 Then
                xTexto = Left(xTexto, Len(xTexto) - 4)
            End If
        End If
        Return xTexto
    End Function

    Public Sub SetaStatusPedidoErro(byControle As Double, byDB As Connection)
        Dim xSQL As String

        xSQL = "
                BEGIN
	                DECLARE @StatusPedido SMALLINT
	                DECLARE @Operador INT

	                SET @StatusPedido = 0
	                SET @Operador = 0
	                EXEC BuscaCodigoStatusTipo 8, @StatusPedido OUTPUT, @Operador

	                SELECT @Operador = OperadorALT FROM GERAL..Movimento WHERE Controle = " & byControle & "

	                IF ISNULL(@StatusPedido,0) > 0 BEGIN
		                UPDATE GERAL..Movimento SET StatusPedidoData = GETDATE(), StatusPedido = @StatusPedido, StatusPedidoOperador = @Operador, DataAlt = GETDATE(), DataTransmissao = GETDATE(), OperadorAlt = @Operador
		                WHERE Controle = " & byControle & "
	
		                EXEC GravaHistoricoPedido @Operador, -1, " & byControle & ", @StatusPedido, 0, '', 0
	                END 
                END
    "
        byDB.Execute(xSQL)
    End Sub

    Public Sub SetaStatusPedidoAnteriorAoErro(byControle As Double, byDB As Connection)
        Dim xSQL As String
        xSQL = "
            BEGIN
	            DECLARE @StatusPedidoErro SMALLINT
	            DECLARE @Operador INT
	
	            SET @StatusPedidoErro = 0
	            SET @Operador = 0
	
	            SELECT @Operador = OperadorALT FROM GERAL..Movimento WHERE Controle = " & byControle & "
	
	            EXEC BuscaCodigoStatusTipo 8, @StatusPedidoErro OUTPUT, @Operador
	            IF ISNULL(@StatusPedidoErro,0) > 0 BEGIN
		            SELECT Controle FROM GERAL..Movimento WHERE Controle = " & byControle & "	AND StatusPedido = @StatusPedidoErro
		            IF @@ROWCOUNT > 0 BEGIN
			            DECLARE @StatusPedidoAnt SMALLINT
			
			            SELECT TOP 1 @StatusPedidoAnt = StatusPedido from StatusPedidoHistorico where ItemControle = " & byControle & " AND StatusPedido <>  @StatusPedidoErro order by DataAlt desc
			
			            UPDATE GERAL..Movimento SET StatusPedidoData = GETDATE(), StatusPedido = @StatusPedidoAnt, StatusPedidoOperador = @Operador, DataAlt = GETDATE(), DataTransmissao = GETDATE(), OperadorAlt = @Operador
			            WHERE Controle = " & byControle & "
	
			            EXEC GravaHistoricoPedido @Operador, -1, " & byControle & ", @StatusPedidoAnt, 0, '', 0
		            END
	            END
            END"
        byDB.Execute(xSQL)
    End Sub

    ''' <summary>
    ''' Logs a message and, depending on the mode, records it on MovimentoNFE and changes statuses.
    ''' Optional Byte parameters set to Nothing arrive as 0, so a status of 0 means "leave Status
    ''' unchanged". Status 2 moves the sale to the error status. Status 3 or 4 restores the status
    ''' held before the error.
    ''' </summary>
    Public Sub Imprime(ByRef byMSG As String, byControle As Double, Optional byModo As Imprime_Modo = Imprime_Modo.LogMensagem, Optional ByVal byStatus As Byte = Nothing, Optional ByVal byStatusCancelar As Byte = Nothing)
        Dim TblT As New Recordset
        Dim TblMovimentoNFE As New Recordset
        Dim bSetaStatusPedidoErro As Boolean = False
        Dim bSetaStatusPedidoAnterior As Boolean = False

        ' File number 9 is closed first so a handle left open by an earlier failure cannot block
        ' the append. Each day gets its own file, named by date under the log folder.
        FileClose(9)
        FileOpen(9, fCommander.Caminho & "\log\NFS-e " & Format(Today(), "yyyy-MM-dd") & ".txt", OpenMode.Append)
        PrintLine(9, "(" & TimeOfDay & ") " & byMSG)
        FileClose(9)

        ' LogNaoGravaMensagem stops after the file log. The other modes also need an existing
        ' MovimentoNFE row; without one, nothing more happens.
        If byModo <> Imprime_Modo.LogNaoGravaMensagem Then
            TblT.Open("SELECT MensagemErro, Controle FROM MovimentoNFE WHERE Controle = " & byControle, fDB, True, , 10)
            If Not TblT.EOF Then
                TblMovimentoNFE.Clear()
                ' The new message is placed before the stored MensagemErro, separated by three
                ' line breaks, so the newest entry reads first. Its single quotes are doubled so
                ' they survive being placed in the SQL text built by Update.
                TblMovimentoNFE.Add("MensagemErro", FormatDateTime(Now, DateFormat.GeneralDate) & Chr(13) & Chr(10) & Replace(byMSG, "'", "''") & Chr(13) & Chr(10) & Chr(13) & Chr(10) & Chr(13) & Chr(10) & TblT.Fields("MensagemErro"), Recordset.TP.tpText)
                ' In any mode other than LogMensagem, StatusCancelar is always written, even when
                ' it is 0, while Status is written only when it is positive.
                If byModo <> Imprime_Modo.LogMensagem Then
                    If byStatus > 0 Then
                        TblMovimentoNFE.Add("Status", byStatus)
                        If byStatus = 2 Then
                            bSetaStatusPedidoErro = True
                        End If
                        If byStatus = 3 Or byStatus = 4 Then
                            bSetaStatusPedidoAnterior = True
                        End If
                    End If
                    TblMovimentoNFE.Add("StatusCancelar", byStatusCancelar)
                End If
                fCommander.AtribuirDataOperador(TblMovimentoNFE)
                fDB.Execute("UPDATE MovimentoNFE " & TblMovimentoNFE.Update & " WHERE Controle = " & TblT.Fields("Controle"))

                ' The Movimento status changes run only after MovimentoNFE has been updated.
                If bSetaStatusPedidoErro Then
                    SetaStatusPedidoErro(CDbl(TblT.Fields("Controle")), fDB)
                End If

                If bSetaStatusPedidoAnterior Then
                    SetaStatusPedidoAnteriorAoErro(CDbl(TblT.Fields("Controle")), fDB)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends a valores/trib/gIBSCBS block holding one CST and one cClassTrib. These come from the
    ''' first item tribute row the OUTER APPLY returns; that subquery has no ORDER BY, so with
    ''' several items the chosen row is not fixed.
    ''' </summary>
    Public Sub MontarValoresRT(ByVal byControle As Double, ByRef byXML As String)
        Dim xSQL As String
        Dim TblT As New Recordset

        xSQL = "Select /*Movimento.vNFTot, IBSCBS.vBC As IBSCBS_vBC, IBSCBS.vIBSMun As IBSCBS_vIBSMun, IBSCBS.vIBSUF As IBSCBS_vIBSUF, IBSCBS.vIBS As IBSCBS_vIBS, IBSCBS.vCBS As IBSCBS_vCBS, IBSCBS.vIS,*/
            /*Mono.vIBS As Mono_vIBS, Mono.vCBS As Mono_vCBS, MonoReten.vIBS As MonoReten_vIBS, MonoReten.vCBS As MonoReten_vCBS, MonoRet.vIBS As MonoRet_vIBS, MonoRet.vCBS As MonoRet_vCBS, */
            TabelaClassTribImposto.Codigo CBScClassTrib, TabelaClassTribImposto.CST CBSCST
            FROM Movimento
            /*OUTER APPLY (Select vBC, vIBSMun, vIBSUF, vIBS, vCBS, vIS FROM MovimentoTributo WHERE MovimentoTributo.ItemControle = Movimento.Controle And MovimentoTributo.GrupoTributo = 'IBSCBS') AS IBSCBS*/
            /*OUTER APPLY (SELECT vIBS, vCBS FROM MovimentoTributo WHERE MovimentoTributo.ItemControle = Movimento.Controle AND MovimentoTributo.GrupoTributo = 'Mono') AS Mono*/
            /*OUTER APPLY (SELECT vIBS, vCBS FROM MovimentoTributo WHERE MovimentoTributo.ItemControle = Movimento.Controle AND MovimentoTributo.GrupoTributo = 'MonoReten') AS MonoReten*/
            /*OUTER APPLY (SELECT vIBS, vCBS FROM MovimentoTributo WHERE MovimentoTributo.ItemControle = Movimento.Controle AND MovimentoTributo.GrupoTributo = 'MonoRet') AS MonoRet*/

            OUTER APPLY (SELECT TOP 1 TabelaClassTribImposto.Codigo, TabelaClassTribImposto.CST, TabelaCST_IBS_CBS.ind_gDif
                         FROM Movimento M
                         INNER JOIN MovimentoItem ON MovimentoItem.ItemControle = M.Controle 
                         INNER JOIN MovimentoItemTributo ON MovimentoItemTributo.ControleDoItem = MovimentoItem.Controle
                         INNER JOIN TabelaCST_IBS_CBS ON MovimentoItemTributo.CST = TabelaCST_IBS_CBS.Codigo
                         INNER JOIN TabelaClassTribImposto ON MovimentoItemTributo.cClassTrib = TabelaClassTribImposto.Codigo
                         WHERE M.Controle = Movimento.Controle) TabelaClassTribImposto

            WHERE Movimento.Controle = " & byControle
        TblT.Open(xSQL, fDB, True, , 10)
        ' A missing movement appends nothing. A movement without matching item tributes still gets
        ' the block, because OUTER APPLY returns nulls, which go through ValNull with a ""
        ' fallback.
        If Not TblT.EOF Then
            byXML = byXML & "<valores>"

            byXML = byXML & "<trib>"

            byXML = byXML & "<gIBSCBS>"
            byXML += "<CST>" & fCommander.ValNull(TblT.Fields("CBSCST"), "") & "</CST>"
            byXML += "<cClassTrib>" & fCommander.ValNull(TblT.Fields("CBScClassTrib"), "") & "</cClassTrib>"
            byXML = byXML & "</gIBSCBS>"
            byXML = byXML & "</trib>"

            byXML = byXML & "</valores>"
        End If
    End Sub

    ''' <summary>
    ''' A tax counts as withheld when its Retido flag is 1 or 2 and its total is positive. The
    ''' withheld value is the sum of those totals, and the code names the combination. Example: PIS
    ''' 10 with flag 1, COFINS with flag 0 and CSLL 5 with flag 2 give a value of 15 and code 9.
    ''' </summary>
    Private Sub RetornaRentecao(byTblM As Recordset, ByRef byCodigoRetencao As Byte, ByRef byValorRetencao As Double)
        Dim bRetidoPIS As Boolean = False
        Dim bRetidoCOFINS As Boolean = False
        Dim bRetidoCSLL As Boolean = False

        If (byTblM.Fields("RetidoPIS") = 1 Or byTblM.Fields("RetidoPIS") = 2) And byTblM.Fields("TotalPIS") > 0 Then bRetidoPIS = True
        If (byTblM.Fields("RetidoCOFINS") = 1 Or byTblM.Fields("RetidoCOFINS") = 2) And byTblM.Fields("TotalCOFINS") > 0 Then bRetidoCOFINS = True
        If (byTblM.Fields("RetidoCSLL") = 1 Or byTblM.Fields("RetidoCSLL") = 2) And byTblM.Fields("TotalCSLL") > 0 Then bRetidoCSLL = True

        byValorRetencao = 0
        If bRetidoPIS Then byValorRetencao = byTblM.Fields("TotalPIS")
        If bRetidoCOFINS Then byValorRetencao = byValorRetencao + byTblM.Fields("TotalCOFINS")
        If bRetidoCSLL Then byValorRetencao = byValorRetencao + byTblM.Fields("TotalCSLL")

        ' The eight conditions cover all eight combinations of the three flags and never overlap,
        ' so exactly one assignment runs.
        If Not bRetidoPIS And Not bRetidoCOFINS And Not bRetidoCSLL Then byCodigoRetencao = 0     'não retem 
        If bRetidoPIS And bRetidoCOFINS And bRetidoCSLL Then byCodigoRetencao = 3					'PIS/COFINS/CSLL
        If bRetidoPIS And bRetidoCOFINS And Not bRetidoCSLL Then byCodigoRetencao = 4				'PIS/COFINS
        If bRetidoPIS And Not bRetidoCOFINS And Not bRetidoCSLL Then byCodigoRetencao = 5			'PIS
        If Not bRetidoPIS And bRetidoCOFINS And Not bRetidoCSLL Then byCodigoRetencao = 6			'COFINS
        If Not bRetidoPIS And bRetidoCOFINS And bRetidoCSLL Then byCodigoRetencao = 7				'CSLL/COFINS
        If Not bRetidoPIS And Not bRetidoCOFINS And bRetidoCSLL Then byCodigoRetencao = 8			'CSLL
        If bRetidoPIS And Not bRetidoCOFINS And bRetidoCSLL Then byCodigoRetencao = 9               'PIS/CSLL
    End Sub

    ''' <summary>
    ''' Builds the key from these parts, in order: the IBGE city code and the document type, both
    ''' unpadded; the filial document after TrataMascaraDocumento, left-padded to 14 zeros; the
    ''' series padded to 5; and the number padded to 15 digits. The key is then saved on the
    ''' MovimentoNFE row. Example: series "1" and number 123 add "00001" and "000000000000123".
    ''' PadLeft never shortens, so longer parts make the key longer.
    ''' </summary>
    Private Function CalcularChave(ByVal byControleNFSe As Double, ByVal byCidadeIBGE As Integer, ByVal byTipoDocumento As Integer, ByVal byFilialDocumento As String, ByVal bySerieNFe As String, ByVal byNumero As Long) As String
        Dim xChave As String
        Dim TblMovimentoNFe As New Recordset

        xChave = byCidadeIBGE & byTipoDocumento & fCommander.TrataMascaraDocumento(byFilialDocumento.ToString).PadLeft(14, "0") & bySerieNFe.PadLeft(5, "0") & Format(byNumero, "000000000000000")

        TblMovimentoNFe.Clear()
        TblMovimentoNFe.Add("chave", xChave, Recordset.TP.tpText)
        fCommander.AtribuirDataOperador(TblMovimentoNFe)
        fDB.Execute("UPDATE GERAL..MovimentoNFE " & TblMovimentoNFe.Update & " WHERE controle = " & byControleNFSe)
        Return xChave
    End Function

    ''' <summary>
    ''' Finds the earlier movement whose Nota and Serie match this note's NFSeSubstituida and Serie.
    ''' It keeps only service layout-8 records whose StatusCancelar is not 3, 4 or 7, newest DataNFE
    ''' first. If any are found, the rows go to RetornoWEBNFSeEvento with 1.
    ''' </summary>
    Private Sub CancelaNotaSubstituida(byTblFilial As Recordset, byTblNFe As Recordset)
        Dim TblN As New Recordset
        Dim TblEvento As New Recordset
        Dim xSQL As String

        'Cancela NFSe substituida
        xSQL = "SELECT MovimentoSubstituido.Controle, MovimentoNFE.Chave, MovimentoNFE.Ambiente, MovimentoNFE.DataNFE, MovimentoNFE.Recibo"
        xSQL = xSQL & " FROM Movimento"
        xSQL = xSQL & " INNER JOIN Movimento AS MovimentoSubstituido ON Movimento.NFSeSubstituida = MovimentoSubstituido.Nota AND Movimento.Serie = MovimentoSubstituido.Serie"
        xSQL = xSQL & " INNER JOIN MovimentoNFE ON MovimentoSubstituido.Controle = MovimentoNFE.Controle AND MovimentoNFE.Servico = 1 AND StatusCancelar NOT IN (3,4,7) AND MovimentoNFE.NFSeLayout= 8"
        xSQL = xSQL & " WHERE Movimento.Controle = " & byTblNFe.Fields("Controle")
        xSQL = xSQL & " ORDER BY MovimentoNFE.DataNFE DESC"
        TblN.Open(xSQL, fDB, True, , 10)
        If Not TblN.EOF Then
            RetornoWEBNFSeEvento(byTblFilial, TblN, 1)
        End If
    End Sub

    ''' <summary>
    ''' Adds nothing for an empty value. Decimal_0 parses the value as a number and formats it with
    ''' byCasasDecimal zeros after the point before CPonto, so 3 with the default 2 uses the mask
    ''' "0.00". Data_Hora_3 parses a date and writes it with a literal T between date and time. Any
    ''' other type is trimmed and written as is, so "  " yields an empty element.
    ''' </summary>
    Public Sub TagAdiciona(ByRef byXML As String, ByVal byTag As String, ByVal byValor As String, Optional ByVal byTipo As TagTipo = TagTipo.Decimal_0, Optional ByVal byFormat As String = "", Optional ByVal byCasasDecimal As Integer = 2)
        If byValor <> "" Then
            byXML = byXML & "<" & byTag & ">"
            Select Case byTipo
                Case Is = TagTipo.Decimal_0
                    byXML = byXML & CPonto(Format(CDbl(byValor), "0." & StrDup(byCasasDecimal, "0")))
                Case Is = TagTipo.Data_Hora_3
                    byXML = byXML & Format(CDate(byValor), "yyyy-MM-ddTHH:mm:ss")
                Case Else
                    byXML = byXML & Trim(byValor)
            End Select
            byXML = byXML & "</" & byTag & ">"
        End If
    End Sub

#End Region

#Region "ASSINATURA DIGITAL"

    ''' <summary>
    ''' A non-blank byCertificadoA3 selects the store lookup by subject and throws if nothing
    ''' matches. Otherwise the A1 bytes come from the Base64 column when it holds text, else from
    ''' byCertificado encoded with the system default encoding. Both paths record NotAfter under
    ''' DATA VALIDADE CERTIFICADO.
    ''' </summary>
    Public Function ObterCertificado(byCertificadoBase64 As Object, byCertificado As String, bySenha As String, byCertificadoA3 As String, byCertificadoA3Senha As String) As X509Certificate2
        Dim xCertificado As New Security.Cryptography.X509Certificates.X509Certificate2
        Dim bCertificado() As Byte = Text.Encoding.[Default].GetBytes(byCertificado)

        If Trim(byCertificadoA3) <> "" Then
            xCertificado = obterCertificadoRepositorio(byCertificadoA3)
            If xCertificado Is Nothing Then Throw New Exception("Certificado Digital A3 não encontrado ou inválido")
            fCommander.GravaEntradaPadrao("DATA VALIDADE CERTIFICADO", xCertificado.NotAfter.ToString, fDB)
            Return xCertificado
        Else
            ' AndAlso keeps the string comparison from running on a DBNull value.
            If Not IsDBNull(byCertificadoBase64) AndAlso byCertificadoBase64 <> "" Then
                bCertificado = System.Convert.FromBase64String(byCertificadoBase64)
            Else
                bCertificado = Text.Encoding.Default.GetBytes(byCertificado)
            End If

            If IsNothing(bCertificado) Then Throw New Exception("Certificado Digital A1 não encontrado ou inválido")
            If bCertificado.Length = 0 Then Throw New Exception("Certificado Digital A1 não encontrado ou inválido")

            ' Exportable is needed because geraAssinaturaDigitalXML exports the private key
            ' parameters of A1 certificates.
            xCertificado = New Security.Cryptography.X509Certificates.X509Certificate2(bCertificado, bySenha, Security.Cryptography.X509Certificates.X509KeyStorageFlags.MachineKeySet Or Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable)

            fCommander.GravaEntradaPadrao("DATA VALIDADE CERTIFICADO", xCertificado.NotAfter.ToString, fDB)

            Return xCertificado
        End If
    End Function

    ''' <summary>
    ''' Searches the current user's My store for the first certificate whose Subject equals the
    ''' given text, ignoring case, and returns Nothing when none matches. The Finally block closes
    ''' the store even when Open throws, for example when the store does not exist.
    ''' </summary>
    Public Function obterCertificadoRepositorio(sCertificadoSubject As String) As X509Certificate2

        'Definindo o uso do repositorio "My"
        Dim store As New X509Store("My", StoreLocation.CurrentUser)
        Dim certReturn As X509Certificate2

        certReturn = Nothing
        Try
            'Abertura do repositorio
            store.Open(OpenFlags.OpenExistingOnly)
            For Each cert As X509Certificate2 In store.Certificates
                If cert.Subject = sCertificadoSubject Then
                    certReturn = cert
                    GoTo FINALISE_BUSCA
                End If
            Next
FINALISE_BUSCA:
        Finally
            store.Close()
        End Try

        Return certReturn
    End Function

    ''' <summary>
    ''' Registers the RSA-SHA256 signature description for its URI so SignedXml can resolve it, then
    ''' loads the certificate and requires a private key. It signs either the whole document (empty
    ''' reference) or the element whose id is byReferencia. The Signature element is appended to the
    ''' root, so the enveloped transform keeps it out of its own digest.
    ''' </summary>
    Public Sub geraAssinaturaDigitalXML(ByRef oDocNFE As XmlDocument, byReferencia As String, byTblFilial As Recordset)

        CryptoConfig.AddAlgorithm(GetType(RSAPKCS1SHA256SignatureDescription), "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")

        Dim certCertificado As X509Certificate2 = ObterCertificado(byTblFilial.Fields("CertificadoBase64"), byTblFilial.Fields("Certificado"), byTblFilial.Fields("CertificadoSenha"), byTblFilial.Fields("CertificadoA3"), byTblFilial.Fields("CertificadoA3Senha"))

        If certCertificado Is Nothing Then Throw New Exception("Certificado Digital não encontrado")
        If Not certCertificado.HasPrivateKey Then Throw New Exception("Certificado Digital deve possuir chave privada.")

        Dim rsaKey As RSACryptoServiceProvider

        If byTblFilial.Fields("CertificadoA3") <> "" Then
            rsaKey = DirectCast(certCertificado.PrivateKey, RSACryptoServiceProvider)
        Else
            ' Provider type 24 is the RSA AES provider, which supports SHA-256. The A1 private key
            ' is copied into it with the parameters exported from the certificate.
            Dim cspParams As New CspParameters(24)
            Dim providerA1 As RSACryptoServiceProvider = DirectCast(certCertificado.PrivateKey, RSACryptoServiceProvider)

            'FAZENDO SEM ESTA LINHA, DÁ UM ERRO DE CHAVE DO REPOSITÓRIO, PARA EVITAR ISTO, TEM QUE GERAR UMA NOVA CHAVE
            rsaKey = New RSACryptoServiceProvider(cspParams)
            rsaKey.ImportParameters(providerA1.ExportParameters(True))
        End If

        Dim obReference As New Reference()

        If byReferencia = "" Then
            obReference.Uri = ""
        Else
            obReference.Uri = "#" & byReferencia
        End If

        obReference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        obReference.AddTransform(New XmlDsigC14NTransform())
        obReference.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"

        Dim obSignedXml As New SignedXml(oDocNFE)

        obSignedXml.SigningKey = rsaKey
        obSignedXml.SignedInfo.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
        obSignedXml.AddReference(obReference)
        obSignedXml.ComputeSignature()

        ' The certificate goes in KeyInfo after ComputeSignature, so it appears in the output
        ' without being covered by the reference digest.
        Dim obKeyInfo As New KeyInfo
        obKeyInfo.AddClause(New KeyInfoX509Data(certCertificado))
        obSignedXml.KeyInfo = obKeyInfo

        Dim oNodeSignatureXML As XmlElement = obSignedXml.GetXml()
        oDocNFE.DocumentElement.AppendChild(oDocNFE.ImportNode(oNodeSignatureXML, True))
    End Sub


#End Region

End Class
