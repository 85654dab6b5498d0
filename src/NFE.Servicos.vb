Imports CentralDranolix.Net

' The 4.00 service addresses, the certificate and the service-status query, which the NF-e
' routines call.
Partial Public Class NFE

    ' The 4.00 services in the order of the path and class lists below.
    Private Shared ReadOnly fServicos4 As String() = {"NfeAutorizacao", "NfeRetAutorizacao", "NfeConsultaProtocolo", "NfeInutilizacao", "RecepcaoEvento", "NfeStatusServico"}
    ''' <summary>
    ''' Built on the first BuscarURL4 call and kept for the life of the process, since it is Shared,
    ''' so every NFE instance uses the same table and later edits to CarregaServidores4 take effect
    ''' only after a restart.
    ''' </summary>
    Private Shared fServidores4 As List(Of NFeServer)

    ''' <summary>
    ''' The 4.00 counterpart of BuscarURL3: finds the authorising body of the state for the model
    ''' (or the contingency one that tpEmis names, or AN for national events), creates its proxy
    ''' for the service in o_NFeRecepcao and sets its Url. A missing entry throws, and the callers
    ''' log "Erro carregando URL".
    ''' </summary>
    Public Sub BuscarURL4(byUF As String, byClasse As String, byVersao As String, byModelo As String, byAmbiente As String, byNacional As Boolean, bytpEmis As Integer)
        Dim lAutorizador As String

        ' The national flag wins over tpEmis, and tpEmis 6 or 7 wins over the state, so a state's
        ' own entry is used only for the other emission types.
        If byNacional Then
            lAutorizador = "AN"
        ElseIf bytpEmis = 6 Or bytpEmis = 7 Then
            ' SVC-AN (6) and SVC-RS (7) stand in for the state's own service in contingency.
            lAutorizador = If(bytpEmis = 6, "SVC-AN", "SVC-RS")
        Else
            lAutorizador = Trim(byUF)
            ' For example, MA with model 55 gives SVAN and with model 65 gives SVRS, while BA, CE
            ' and PE keep their own code only for model 55, the one model their entries below
            ' exist for.
            Select Case lAutorizador
                ' These states keep their own code because each has its own entries in the table.
                Case "AM", "GO", "MG", "MS", "MT", "PR", "RS", "SP"
                Case "BA", "CE", "PE"
                    If byModelo <> "55" Then lAutorizador = "SVRS"
                Case "MA", "PA"
                    lAutorizador = If(byModelo = "55", "SVAN", "SVRS")
                Case Else
                    ' Any other state, including a blank one, is served by SVRS.
                    lAutorizador = "SVRS"
            End Select
        End If

        ' The lazy load means the table costs nothing until the first lookup.
        If fServidores4 Is Nothing Then fServidores4 = CarregaServidores4()

        ' All five fields must match; only the service name ignores case, through ToUpper. Every
        ' entry has Versao "4.00", Ambiente "1" or "2" and Modelo "55" or "65", so other values
        ' find nothing. SVC-AN and SVC-RS have only model 55 and no voiding entry, so those
        ' requests also find nothing.
        Dim bAchou As NFeServer = fServidores4.Find(Function(pProcura As NFeServer) pProcura.UF = lAutorizador And pProcura.Versao = byVersao And pProcura.Modelo = byModelo And pProcura.Ambiente = byAmbiente And pProcura.ID.ToUpper = byClasse.ToUpper)
        If bAchou Is Nothing Then
            Throw New Exception("Serviço " & byClasse & " " & byVersao & " não encontrado para " & lAutorizador & ", modelo " & byModelo & ", ambiente " & byAmbiente & ".")
        End If

        ' The chosen authoriser is recorded only after a match, so a failed lookup leaves the
        ' previous value in place.
        fServidorSefaz = lAutorizador
        ' A new proxy is created on every call, replacing the previous one. The class name is
        ' looked up in the CentralNFe.Net namespace; if Type.GetType cannot resolve it, it returns
        ' Nothing and CreateInstance throws.
        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & bAchou.Classe))
        ' The URL is the environment's host followed by the service path.
        o_NFeRecepcao.Url = bAchou.URL
    End Sub

    ''' <summary>
    ''' Each array below holds six entries in the order of fServicos4, and AdicionaServidor4 uses
    ''' the same index for the path and the class.
    ''' </summary>
    Private Shared Function CarregaServidores4() As List(Of NFeServer)
        Dim lLista As New List(Of NFeServer)
        Dim lGeral As String() = {"NFe4Autorizacao.NFeAutorizacao4", "NFe4RetAutorizacao.NFeRetAutorizacao4", "NFe4ConsultaProtocolo.NFeConsultaProtocolo4", "GONF4Inutilizacao.NFeInutilizacao4", "NFe4RecepcaoEvento.NFeRecepcaoEvento4", "SPnfestatusservico4.NFeStatusServico4"}
        ' MG takes its messages wrapped in its own nfeDadosMsg types; its lot result goes as a plain
        ' document (NFE.RetAutorizacao.vb), so that one uses the common client.
        Dim lMGNFe As String() = {"MGNFeAutorizacao4.NFeAutorizacao4", "NFe4RetAutorizacao.NFeRetAutorizacao4", "MGNFeConsultaProtocolo4.NFeConsultaProtocolo4", "MGNFeInutilizacao4.NFeInutilizacao4", "MGNFeRecepcaoEvento4.NFeRecepcaoEvento4", "MGNFeStatusServico4.NFeStatusServico4"}
        Dim lMGNFCe As String() = {"MGNFCeAutorizacao4.NFeAutorizacao4", "NFe4RetAutorizacao.NFeRetAutorizacao4", "MGNFCeConsultaProtocolo4.NFeConsultaProtocolo4", "MGNFCeInutilizacao4.NFeInutilizacao4", "MGNFCeRecepcaoEvento4.NFeRecepcaoEvento4", "MGNFCeStatusServico4.NFeStatusServico4"}
        ' Appended to the host, so the hosts in the calls using this array end without a slash.
        Dim lRS As String() = {"/ws/NfeAutorizacao/NFeAutorizacao4.asmx", "/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx", "/ws/NfeConsulta/NfeConsulta4.asmx", "/ws/nfeinutilizacao/nfeinutilizacao4.asmx", "/ws/recepcaoevento/recepcaoevento4.asmx", "/ws/NfeStatusServico/NfeStatusServico4.asmx"}
        Dim lSP As String() = {"/ws/nfeautorizacao4.asmx", "/ws/nferetautorizacao4.asmx", "/ws/nfeconsultaprotocolo4.asmx", "/ws/nfeinutilizacao4.asmx", "/ws/nferecepcaoevento4.asmx", "/ws/nfestatusservico4.asmx"}
        Dim lServicos As String() = {"NFeAutorizacao4", "NFeRetAutorizacao4", "NFeConsultaProtocolo4", "NFeInutilizacao4", "NFeRecepcaoEvento4", "NFeStatusServico4"}
        Dim lAM As String() = {"NfeAutorizacao4", "NfeRetAutorizacao4", "NfeConsulta4", "NfeInutilizacao4", "RecepcaoEvento4", "NfeStatusServico4"}
        ' For example, "NFeAutorizacao4" becomes "/NFeAutorizacao4/NFeAutorizacao4.asmx".
        Dim lAsmx As String() = lServicos.Select(Function(x) "/" & x & "/" & x & ".asmx").ToArray

        ' Each call adds two entries per service with a path, one for production and one for
        ' homologation.
        AdicionaServidor4(lLista, "SVRS", "55", "https://nfe.svrs.rs.gov.br", "https://nfe-homologacao.svrs.rs.gov.br", lRS, lGeral)
        AdicionaServidor4(lLista, "SVRS", "65", "https://nfce.svrs.rs.gov.br", "https://nfce-homologacao.svrs.rs.gov.br", lRS, lGeral)
        AdicionaServidor4(lLista, "RS", "55", "https://nfe.sefazrs.rs.gov.br", "https://nfe-homologacao.sefazrs.rs.gov.br", lRS, lGeral)
        AdicionaServidor4(lLista, "RS", "65", "https://nfce.sefazrs.rs.gov.br", "https://nfce-homologacao.sefazrs.rs.gov.br", lRS, lGeral)
        AdicionaServidor4(lLista, "SP", "55", "https://nfe.fazenda.sp.gov.br", "https://homologacao.nfe.fazenda.sp.gov.br", lSP, lGeral)
        AdicionaServidor4(lLista, "SP", "65", "https://nfce.fazenda.sp.gov.br", "https://homologacao.nfce.fazenda.sp.gov.br", lSP, lGeral)
        ' The MG, GO, MS, PR, PE and CE hosts end in a slash because lServicos names carry none,
        ' so the service name follows the slash directly.
        AdicionaServidor4(lLista, "MG", "55", "https://nfe.fazenda.mg.gov.br/nfe2/services/", "https://hnfe.fazenda.mg.gov.br/nfe2/services/", lServicos, lMGNFe)
        AdicionaServidor4(lLista, "MG", "65", "https://nfce.fazenda.mg.gov.br/nfce/services/", "https://hnfce.fazenda.mg.gov.br/nfce/services/", lServicos, lMGNFCe)
        ' GO uses the same hosts for models 55 and 65; only the Modelo field tells the entries
        ' apart.
        AdicionaServidor4(lLista, "GO", "55", "https://nfe.sefaz.go.gov.br/nfe/services/", "https://homolog.sefaz.go.gov.br/nfe/services/", lServicos, lGeral)
        AdicionaServidor4(lLista, "GO", "65", "https://nfe.sefaz.go.gov.br/nfe/services/", "https://homolog.sefaz.go.gov.br/nfe/services/", lServicos, lGeral)
        AdicionaServidor4(lLista, "MS", "55", "https://nfe.sefaz.ms.gov.br/ws/", "https://hom.nfe.sefaz.ms.gov.br/ws/", lServicos, lGeral)
        AdicionaServidor4(lLista, "MS", "65", "https://nfce.sefaz.ms.gov.br/ws/", "https://hom.nfce.sefaz.ms.gov.br/ws/", lServicos, lGeral)
        AdicionaServidor4(lLista, "PR", "55", "https://nfe.sefa.pr.gov.br/nfe/", "https://homologacao.nfe.sefa.pr.gov.br/nfe/", lServicos, lGeral)
        AdicionaServidor4(lLista, "PR", "65", "https://nfce.sefa.pr.gov.br/nfce/", "https://homologacao.nfce.sefa.pr.gov.br/nfce/", lServicos, lGeral)
        AdicionaServidor4(lLista, "PE", "55", "https://nfe.sefaz.pe.gov.br/nfe-service/services/", "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/", lServicos, lGeral)
        AdicionaServidor4(lLista, "CE", "55", "https://nfe.sefaz.ce.gov.br/nfe4/services/", "https://nfeh.sefaz.ce.gov.br/nfe4/services/", lServicos, lGeral)
        ' AM and MT use lAM, which differs from lServicos in the consultation name
        ' ("NfeConsulta4") and the event name ("RecepcaoEvento4").
        AdicionaServidor4(lLista, "AM", "55", "https://nfe.sefaz.am.gov.br/services2/services/", "https://homnfe.sefaz.am.gov.br/services2/services/", lAM, lGeral)
        AdicionaServidor4(lLista, "AM", "65", "https://nfce.sefaz.am.gov.br/nfce-services/services/", "https://homnfce.sefaz.am.gov.br/nfce-services/services/", lAM, lGeral)
        AdicionaServidor4(lLista, "MT", "55", "https://nfe.sefaz.mt.gov.br/nfews/v2/services/", "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/", lAM, lGeral)
        AdicionaServidor4(lLista, "MT", "65", "https://nfce.sefaz.mt.gov.br/nfcews/services/", "https://homologacao.sefaz.mt.gov.br/nfcews/services/", lAM, lGeral)
        AdicionaServidor4(lLista, "BA", "55", "https://nfe.sefaz.ba.gov.br/webservices", "https://hnfe.sefaz.ba.gov.br/webservices", lAsmx, lGeral)
        AdicionaServidor4(lLista, "SVAN", "55", "https://www.sefazvirtual.fazenda.gov.br", "https://hom.sefazvirtual.fazenda.gov.br", lAsmx, lGeral)
        ' The contingency services do not void numbers.
        AdicionaServidor4(lLista, "SVC-AN", "55", "https://www.svc.fazenda.gov.br", "https://hom.svc.fazenda.gov.br", {lAsmx(0), lAsmx(1), lAsmx(2), "", lAsmx(4), lAsmx(5)}, lGeral)
        ' SVC-RS uses the SVRS hosts and paths but is stored under its own code, which BuscarURL4
        ' chooses for tpEmis 7.
        AdicionaServidor4(lLista, "SVC-RS", "55", "https://nfe.svrs.rs.gov.br", "https://nfe-homologacao.svrs.rs.gov.br", {lRS(0), lRS(1), lRS(2), "", lRS(4), lRS(5)}, lGeral)
        ' National events (recipient manifestation) go to AN, whose client sends nfeRecepcaoEventoNF.
        AdicionaServidor4(lLista, "AN", "55", "https://www.nfe.fazenda.gov.br", "https://hom1.nfe.fazenda.gov.br", {"", "", "", "", lAsmx(4), ""}, {"", "", "", "", "BARecepcaoEvento.NFeRecepcaoEvento4", ""})
        Return lLista
    End Function

    ''' <summary>
    ''' Both arrays must have at least as many entries as fServicos4, or indexing throws. An empty
    ''' path leaves that service out for this authoriser and model in both environments.
    ''' </summary>
    Private Shared Sub AdicionaServidor4(byLista As List(Of NFeServer), byUF As String, byModelo As String, byProducao As String, byHomologacao As String, byCaminhos As String(), byClasses As String())
        For i = 0 To fServicos4.Length - 1
            If byCaminhos(i) <> "" Then
                ' Ambiente "1" is the production entry and "2" the homologation one, and the
                ' lookup matches the stored environment against these strings.
                byLista.Add(New NFeServer With {.UF = byUF, .Versao = "4.00", .Modelo = byModelo, .Ambiente = "1", .ID = fServicos4(i), .URL = byProducao & byCaminhos(i), .Classe = byClasses(i)})
                byLista.Add(New NFeServer With {.UF = byUF, .Versao = "4.00", .Modelo = byModelo, .Ambiente = "2", .ID = fServicos4(i), .URL = byHomologacao & byCaminhos(i), .Classe = byClasses(i)})
            End If
        Next
    End Sub

    ' Reaches the copy that NFeDistDFe, ConsultaCadastro, NFCom, NFSeNacional and ClassTrib share.
    Public Function ObterCertificado(byCertificadoBase64 As Object, byCertificado As String, bySenha As String, byCertificadoA3 As String, byCertificadoA3Senha As String) As System.Security.Cryptography.X509Certificates.X509Certificate2
        ' Any exception thrown here reaches the caller, which logs it as a certificate read error.
        Return fNfeDistDFe.ObterCertificado(byCertificadoBase64, byCertificado, bySenha, byCertificadoA3, byCertificadoA3Senha)
    End Function

    ''' <summary>
    ''' Sends consStatServ for the branch's state, model and emission type and records the answer
    ''' on the NFeStatusServico row: status 3 with cStat, xMotivo and the service's time when it
    ''' answers 107, status 2 with the message for anything else.
    ''' </summary>
    Private Sub NfeStatusServico4(bytblFilial As Recordset, byControle As Double, byModeloNFe As Integer, bytpEmis As Integer)
        Dim lConsulta As New System.Xml.XmlDocument
        Dim lRetorno As System.Xml.XmlNode
        Dim lCertificado As System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim lDS As New DataSet

        ' The state's IBGE code is the first two digits of the branch city's code.
        lConsulta.LoadXml("<consStatServ xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00""><tpAmb>" & bytblFilial.Fields("ambientenfe") & "</tpAmb><cUF>" & Left(bytblFilial.Fields("CidadeIBGE") & "", 2) & "</cUF><xServ>STATUS</xServ></consStatServ>")

        Try
            ' The version is fixed at "4.00", and the Integer model becomes its text form, so 65
            ' looks up "65". A failed lookup records status 2 and stops, before any certificate is
            ' read.
            BuscarURL4(bytblFilial.Fields("uf"), "NfeStatusServico", "4.00", byModeloNFe, bytblFilial.Fields("ambientenfe"), False, bytpEmis)
        Catch ex As Exception
            ImprimeStatusServico(byControle, "Erro carregando URL UF: " & bytblFilial.Fields("uf") & " - " & ex.Message, 2)
            Exit Sub
        End Try

        Try
            lCertificado = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))
            ' An expired certificate records status 2 without calling the service.
            If lCertificado.NotAfter < Now Then
                ImprimeStatusServico(byControle, "CERTIFICADO VENCEU EM [" & lCertificado.NotAfter.ToString & "].", 2)
                Exit Sub
            End If
        Catch ex As Exception
            ImprimeStatusServico(byControle, "Erro ao ler Certificado. Filial: [" & bytblFilial.Fields("Codigo") & "] - " & ex.Message, 2)
            Exit Sub
        End Try
        ' This must follow BuscarURL4, because the certificate is added to the proxy that call has
        ' just created.
        o_NFeRecepcao.ClientCertificates.Add(lCertificado)

        Try
            ' MG takes the message in its own nfeDadosMsg types, as the other services do.
            If bytblFilial.Fields("uf") = "MG" And bytpEmis <> 6 Then
                ' Declared as Object so that the assignment and the call below bind late; the two
                ' MG message types share no common type here.
                Dim lMensagem As Object
                If byModeloNFe = 55 Then
                    lMensagem = New MGNFeStatusServico4.nfeDadosMsg
                Else
                    lMensagem = New MGNFCeStatusServico4.nfeDadosMsg
                End If
                ' The whole request document goes in as the single node of Any.
                lMensagem.Any = New System.Xml.XmlNode() {lConsulta}
                ' The answer is the first node of the reply's Any.
                lRetorno = o_NFeRecepcao.nfeStatusServicoNF(lMensagem).Any(0)
            Else
                ' Outside MG, and in MG with tpEmis 6 where the SVC-AN client is used, the
                ' document goes directly.
                lRetorno = o_NFeRecepcao.nfeStatusServicoNF(lConsulta)
            End If

            ' ReadXml names each table after its element, so the answer's root becomes the
            ' retConsStatServ table.
            lDS.ReadXml(System.Xml.XmlReader.Create(New System.IO.StringReader(lRetorno.OuterXml)))
            ' A reply without that table or a row throws here, and the handler below records
            ' status 2.
            With lDS.Tables("retConsStatServ").Rows(0)
                ' Only 107 counts as service running; it records status 3 and appends the
                ' service's receipt time.
                If .Item("cStat") = "107" Then
                    ImprimeStatusServico(byControle, .Item("cStat") & " - " & .Item("xMotivo") & " - " & .Item("dhRecbto"), 3)
                Else
                    ImprimeStatusServico(byControle, .Item("cStat") & " - " & .Item("xMotivo"), 2)
                End If
            End With
        Catch ex As Exception
            ' Failures in sending, reading or parsing all end with status 2 and the exception
            ' text.
            ImprimeStatusServico(byControle, "Erro no envio do comando da consulta status serviço: " & ex.Message, 2)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the message to the day's NF-e log and records it with the status on the
    ''' NFeStatusServico row, as ConsultaCadastro.ImprimeConsultaCadastro does for its queue.
    ''' </summary>
    Private Sub ImprimeStatusServico(byControle As Double, byMensagem As String, byStatus As Integer)
        Dim lRegistro As New Recordset

        ' The control number is put in the log line so entries from different queries can be told
        ' apart.
        Imprime("Status do serviço [" & byControle & "]: " & byMensagem, "0", 0, False, False)

        lRegistro.Clear()
        lRegistro.Add("Status", byStatus, Recordset.TP.Inteiro)
        lRegistro.Add("Mensagem", byMensagem, Recordset.TP.Texto)
        fCommander.AtribuirDataOperador(lRegistro)
        ' The update matches only on Controle, so if no NFeStatusServico row has that number, only
        ' the log line remains.
        dbNFE.Execute("UPDATE " & fBaseCupom & ".NFeStatusServico " & lRegistro.Update(False) & " WHERE Controle = " & byControle)
    End Sub


End Class
