Imports System.Xml
Imports CentralDranolix.Net

' Members the DF-e feed, manifestation, accountant and GTIN routines call.
Partial Public Class NFeDistDFe

    ''' <summary>Base64 of a gzip stream back to its text, which is what Unzip does.</summary>
    Public Function DescomprimirXML(byConteudo As String) As String
        Return Unzip(byConteudo)
    End Function

    ''' <summary>
    ''' NFEManifestoBaixarNotasAutomaticamente: queues the download of a key the feed brought, the
    ''' way NFE.LerDownload does after a manifestation (DownloadNFE at Status 0 and a ConsultaNFE
    ''' request by key), unless the key is already there.
    ''' </summary>
    Private Sub BaixarNotaAutomaticamente(byChave As String, byFilial As Integer)
        ' lDownload holds the branch's existing keys, lFilial the branch record, and lRegistro is
        ' reused for both inserts below.
        Dim lDownload As New Recordset, lFilial As New Recordset, lRegistro As New Recordset

        ' A key already in DownloadNFE for the branch is downloaded or queued.
        lDownload.Open("SELECT Chave FROM DownloadNFE WHERE Filial = " & CLng(byFilial), dbNFE)
        ' Every key of the branch is scanned here instead of filtering by key in SQL. A null Chave
        ' becomes "" through the concatenation, and the first match leaves without inserting
        ' anything. A key stored under another branch does not stop the insert.
        Do Until lDownload.EOF
            If lDownload.Fields("Chave") & "" = byChave Then Exit Sub
            lDownload.MoveNext()
        Loop
        ' The branch must exist: without it nothing is queued, and the DownloadNFE check above has
        ' already run.
        lFilial.Open("SELECT UF, Documento, AmbienteNFE FROM CRP0001..Filial WHERE Codigo = " & byFilial, dbNFE)
        If lFilial.EOF Then Exit Sub

        lRegistro.Add("Chave", byChave, Recordset.TP.Texto)
        lRegistro.Add("Filial", byFilial, Recordset.TP.Numerico)
        lRegistro.Add("UF", lFilial.Fields("UF"), Recordset.TP.Texto)
        ' Status 0 leaves the DownloadNFE row pending.
        lRegistro.Add("Status", 0, Recordset.TP.Numerico)
        fCommander.AtribuirDataOperador(lRegistro)
        dbNFE.Execute("INSERT INTO DownloadNFE " & lRegistro.Insert())

        ' A 50-character key is an NFS-e, answered by the national NFS-e distribution.
        lRegistro.Clear()
        lRegistro.Add("Filial", byFilial, Recordset.TP.Numerico)
        lRegistro.Add("Status", 0, Recordset.TP.Numerico)
        ' A 50-character key gives Versao "1.00" and xServ "CONSULTAR NFSE DEST". Any other
        ' length, such as a 44-character NF-e key, gives "1.01" and "CONSULTAR NFE DEST".
        lRegistro.Add("Versao", If(Len(byChave) = 50, "1.00", "1.01"), Recordset.TP.Texto)
        lRegistro.Add("tpAmb", lFilial.Fields("AmbienteNFE"), Recordset.TP.Numerico)
        lRegistro.Add("xServ", If(Len(byChave) = 50, "CONSULTAR NFSE DEST", "CONSULTAR NFE DEST"), Recordset.TP.Texto)
        ' Punctuation is stripped, so "12.345.678/0001-99" is sent as "12345678000199".
        lRegistro.Add("CNPJ", System.Text.RegularExpressions.Regex.Replace(lFilial.Fields("Documento").ToString(), "[^a-zA-Z0-9]", ""), Recordset.TP.Texto)
        ' indNFe, indEmi and ultNSU are zero and chNFe is set, so the request asks for this one
        ' key rather than for a range of NSUs.
        lRegistro.Add("indNFe", 0, Recordset.TP.Numerico)
        lRegistro.Add("indEmi", 0, Recordset.TP.Numerico)
        lRegistro.Add("ultNSU", 0, Recordset.TP.Numerico)
        lRegistro.Add("chNFe", byChave, Recordset.TP.Texto)
        fCommander.AtribuirDataOperador(lRegistro)
        ' This uses the table-name form of Execute, which the other inserts in these routines also
        ' use.
        dbNFE.Execute("ConsultaNFE", lRegistro, fCommander.IDTerminal)
    End Sub

    ''' <summary>
    ''' NFEManifestoManifestarNotasAutomaticamente: queues the "Ciencia da Operacao" (210210) for each
    ''' authorised NF-e the feed brought to a branch that has no manifestation yet. NFE.LerDownload
    ''' sends it and then queues the download.
    ''' </summary>
    Private Sub ManifestoAutomatico()
        Dim lNotas As New Recordset, lRegistro As New Recordset

        ' A null cSitConf counts as 0 (no confirmation) and a null cSitNFe as 1 (not cancelled).
        ' NOT EXISTS skips any key and branch already in ManifestoNFE, so a later run does not
        ' queue the same note twice. Notes of a branch missing from CRP0001..Filial are left out
        ' by the inner join.
        lNotas.Open("SELECT ConsultaNFeRetorno.chNFe, ConsultaNFeRetorno.Filial, Filial.UF FROM ConsultaNFeRetorno" &
                    " INNER JOIN CRP0001..Filial AS Filial ON ConsultaNFeRetorno.Filial = Filial.Codigo" &
                    " WHERE ISNULL(ConsultaNFeRetorno.cSitConf, 0) = 0 AND ISNULL(ConsultaNFeRetorno.cSitNFe, 1) = 1" &
                    " AND NOT EXISTS (SELECT 1 FROM ManifestoNFE WHERE ManifestoNFE.Chave = ConsultaNFeRetorno.chNFe AND ManifestoNFE.Filial = ConsultaNFeRetorno.Filial)", dbNFE)
        Do While Not lNotas.EOF
            ' NF-e keys only: an NFS-e has its own events.
            If Len(lNotas.Fields("chNFe") & "") = 44 Then
                ' Cleared for each note so that each insert carries only that note's fields.
                lRegistro.Clear()
                lRegistro.Add("Chave", lNotas.Fields("chNFe"), Recordset.TP.Texto)
                lRegistro.Add("tpEvento", 210210, Recordset.TP.Numerico)
                ' TransmitirEvento4 sends Sequencial 0 as nSeqEvento 1.
                lRegistro.Add("Sequencial", 0, Recordset.TP.Numerico)
                lRegistro.Add("Filial", lNotas.Fields("Filial"), Recordset.TP.Numerico)
                lRegistro.Add("UF", lNotas.Fields("UF"), Recordset.TP.Texto)
                ' dhEvento is the moment of queuing, not the moment of sending.
                lRegistro.Add("dhEvento", Now, Recordset.TP.Data)
                lRegistro.Add("descEvento", "Ciencia da Operacao", Recordset.TP.Texto)
                lRegistro.Add("xJust", "", Recordset.TP.Texto)
                lRegistro.Add("HorarioVerao", 0, Recordset.TP.Numerico)
                ' Status 0 marks the manifestation as pending for the sending routine.
                lRegistro.Add("Status", 0, Recordset.TP.Numerico)
                dbNFE.Execute("INSERT INTO ManifestoNFE " & lRegistro.Insert(False))
            End If
            lNotas.MoveNext()
        Loop
    End Sub

    Private Sub TransmiteContabilidadeConsultaNFe(bytblFilial As Recordset, bytblConsulta As Recordset)
        ' The template keeps tpAmb as child 0, xServ as child 1 and chNFe as child 2.
        ' TransmiteContabilidadeConsulta fills the children by these positions, so their order
        ' must not change.
        TransmiteContabilidadeConsulta(bytblFilial, bytblConsulta, "nfeIntegracaoContab", "55",
            "<consSitNFe versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb/><xServ>CONSULTAR</xServ><chNFe/></consSitNFe>")
    End Sub

    Private Sub TransmiteContabilidadeConsultaCTe(bytblFilial As Recordset, bytblConsulta As Recordset)
        ' This is the CT-e counterpart: chCTe is child 2, and the class and model "57" also pick
        ' the CT-e service method and the "retEventoCTe" element name.
        TransmiteContabilidadeConsulta(bytblFilial, bytblConsulta, "cteIntegracaoContab", "57",
            "<consSitCTe versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/cte""><tpAmb/><xServ>CONSULTAR</xServ><chCTe/></consSitCTe>")
    End Sub

    ''' <summary>
    ''' Sends the situation query of the row's key (byPedido, whose tpAmb and key are filled here)
    ''' through the accountants' service, writes the protocol and each event to
    ''' LIVnnnn..ConsultaNFELivXML and their lines to ConsultaNFELiv, and the answer to the row:
    ''' status 3 when the document is found, 2 otherwise.
    ''' </summary>
    Private Sub TransmiteContabilidadeConsulta(bytblFilial As Recordset, bytblConsulta As Recordset, byClasse As String, byModelo As String, byPedido As String)
        ' Read before the Try so that the Catch can still log against this row.
        Dim lControle As Double = bytblConsulta.Fields("Controle")
        Dim lPedido As New XmlDocument, lResposta As New XmlDocument
        Dim lCertificado As System.Security.Cryptography.X509Certificates.X509Certificate2

        Try
            ' Only the RS hosts serve the accountants (BuscarURL's list).
            BuscarURL("RS", byClasse, "3.10", byModelo, bytblFilial.Fields("AmbienteNFE"))
            lCertificado = ObterCertificado(bytblFilial.Fields("CertificadoBase64"), bytblFilial.Fields("Certificado"), bytblFilial.Fields("CertificadoSenha"), bytblFilial.Fields("CertificadoA3"), bytblFilial.Fields("CertificadoA3Senha"))
            ' An expired certificate is logged to the row with byStatusErro 0, which
            ' ImprimeNFEConsulta turns into status 2, and nothing is sent.
            If lCertificado.NotAfter < Now Then
                ImprimeNFEConsulta("CERTIFICADO VENCEU EM [" & lCertificado.NotAfter.ToString & "].", lControle, True, True, 0, True)
                Exit Sub
            End If
            o_NFeRecepcao.ClientCertificates.Add(lCertificado)

            lPedido.LoadXml(byPedido)
            ' These are positional writes into the template: child 0 gets the environment, and
            ' child 2 gets the row's key, or "" when Chave is null.
            lPedido.DocumentElement.ChildNodes(0).InnerText = bytblFilial.Fields("AmbienteNFE")
            lPedido.DocumentElement.ChildNodes(2).InnerText = fCommander.ValNull(bytblConsulta.Fields("Chave"), "")
            If byModelo = "57" Then
                ' The service reply is reloaded into a fresh XmlDocument so that lResposta owns
                ' its own document.
                lResposta.LoadXml(o_NFeRecepcao.cteIntegracaoContab(lPedido).OuterXml)
            Else
                lResposta.LoadXml(o_NFeRecepcao.nfeIntegracaoContab(lPedido).OuterXml)
            End If

            Dim lRaiz = lResposta.DocumentElement
            ' This gives the text of the first descendant with that name in the parent's
            ' namespace, or "" when there is none. The search covers all descendants in document
            ' order, so lTexto(lRaiz, "cStat") returns a nested cStat if one comes before the
            ' root's own.
            Dim lTexto = Function(byPai As XmlElement, byNome As String) If(byPai.GetElementsByTagName(byNome, byPai.NamespaceURI).Count > 0, byPai.GetElementsByTagName(byNome, byPai.NamespaceURI)(0).InnerText, "")
            ' At least one infProt anywhere in the reply means the document was found; this count
            ' also decides status 3 below.
            Dim lProtocolos = lRaiz.GetElementsByTagName("infProt", lRaiz.NamespaceURI)

            ' A missing EmpresaLiv or ControleConsultaNFE becomes 0, which skips all the LIV
            ' writes.
            Dim lEmpresaLiv As Integer = fCommander.ValNull(bytblConsulta.Fields("EmpresaLiv"), 0)
            Dim lControleLiv As Double = fCommander.ValNull(bytblConsulta.Fields("ControleConsultaNFE"), 0)
            If lProtocolos.Count > 0 AndAlso lEmpresaLiv > 0 AndAlso lControleLiv > 0 Then
                ' For example, EmpresaLiv 7 gives "LIV0007..ConsultaNFELivXML".
                Dim lTabela As String = "LIV" & Format(lEmpresaLiv, "0000") & "..ConsultaNFELivXML"
                Dim lRegistro As New Recordset
                ' The earlier lines of this ControleConsultaNFE are deleted first, so a repeated
                ' query replaces them instead of adding to them.
                dbNFE.Execute("DELETE FROM " & lTabela & " WHERE ControleConsultaNFE = " & lControleLiv)
                lRegistro.Add("ControleConsultaNFE", lControleLiv, Recordset.TP.Numerico)
                ' The first line comes from the first infProt only: its dhRecbto, and "nProt -
                ' xMotivo" as the text.
                lRegistro.Add("DataProtocolo", lTexto(lProtocolos(0), "dhRecbto"), Recordset.TP.Data)
                lRegistro.Add("Evento", lTexto(lProtocolos(0), "nProt") & " - " & lTexto(lProtocolos(0), "xMotivo"), Recordset.TP.Texto)
                dbNFE.Execute(lTabela, lRegistro, fCommander.IDTerminal)
                ' Each retEvento's infEvento: the registered event and its protocol.
                For Each lRetorno As XmlElement In lRaiz.GetElementsByTagName("retEvento" & If(byModelo = "57", "CTe", ""), lRaiz.NamespaceURI)
                    lRegistro.Add("DataProtocolo", lTexto(lRetorno, "dhRegEvento"), Recordset.TP.Data)
                    ' Each event line reads "nProt - tpEvento xEvento - xMotivo", taken from
                    ' within that retEvento.
                    lRegistro.Add("Evento", lTexto(lRetorno, "nProt") & " - " & lTexto(lRetorno, "tpEvento") & " " & lTexto(lRetorno, "xEvento") & " - " & lTexto(lRetorno, "xMotivo"), Recordset.TP.Texto)
                    dbNFE.Execute(lTabela, lRegistro, fCommander.IDTerminal)
                Next
                ' This runs only after the LIV table has been rewritten for this
                ' ControleConsultaNFE.
                ContabilidadeConsultaNFeGravaEventos(lControleLiv, lEmpresaLiv)
            End If

            ' The message is "cStat - xMotivo" from the reply. Passing 3 sets the status directly,
            ' while 0 makes ImprimeNFEConsulta fall back to 2. The final True directs the write to
            ' ContabilidadeConsultaNFE.
            ImprimeNFEConsulta(lTexto(lRaiz, "cStat") & " - " & lTexto(lRaiz, "xMotivo"), lControle, True, True, If(lProtocolos.Count > 0, 3, 0), True)
        Catch ex As Exception
            ' Any failure from the URL lookup onward ends here, with the key and the exception
            ' text, and the row gets status 2.
            ImprimeNFEConsulta("Erro na consulta da contabilidade. Chave: [" & bytblConsulta.Fields("Chave") & "]. Erro: " & ex.Message, lControle, True, True, 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sends consGTIN for each pending ConsultaGTIN row (Status 0) through the ccgConsGTIN service
    ''' with the certificate of the row's branch and writes the answer to the row: Status 1 with
    ''' the product when found, 2 with the reason otherwise.
    ''' </summary>
    Private Sub ConsultarGTIN()
        Dim lConsultas As New Recordset, lRegistro As New Recordset

        ' The inner join leaves out rows whose branch is missing, so those rows stay at Status 0.
        lConsultas.Open("SELECT ConsultaGTIN.Controle, ConsultaGTIN.GTIN, Filial.AmbienteNFE, Filial.Certificado, Filial.CertificadoBase64, Filial.CertificadoSenha, Filial.CertificadoA3, Filial.CertificadoA3Senha" &
                        " FROM ConsultaGTIN INNER JOIN CRP0001..Filial AS Filial ON ConsultaGTIN.Filial = Filial.Codigo WHERE ConsultaGTIN.Status = 0", dbNFE)
        Do While Not lConsultas.EOF
            ' Cleared per row so that fields from the previous answer are not written to this one.
            lRegistro.Clear()
            ' Each row has its own Try, so one failing GTIN does not stop the rest.
            Try
                ' The service is looked up per row because each row's branch may use a different
                ' environment.
                BuscarURL("", "ccgConsGTIN", "1.01", "55", lConsultas.Fields("AmbienteNFE"), True)
                Dim lCertificado = ObterCertificado(lConsultas.Fields("CertificadoBase64"), lConsultas.Fields("Certificado"), lConsultas.Fields("CertificadoSenha"), lConsultas.Fields("CertificadoA3"), lConsultas.Fields("CertificadoA3Senha"))
                ' Thrown so that the expired certificate ends in the Catch and is recorded on the
                ' row as Status 2.
                If lCertificado.NotAfter < Now Then Throw New Exception("CERTIFICADO VENCEU EM [" & lCertificado.NotAfter.ToString & "].")
                o_NFeRecepcao.ClientCertificates.Add(lCertificado)

                Dim lPedido As New XmlDocument
                lPedido.LoadXml("<consGTIN versao=""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfe""><GTIN/></consGTIN>")
                ' The GTIN is trimmed, and a null value is sent as an empty element.
                lPedido.DocumentElement.FirstChild.InnerText = Trim(lConsultas.Fields("GTIN") & "")
                Dim lResposta As XmlElement = o_NFeRecepcao.CallccgConsGTIN(lPedido)
                ' All nodes with the name are joined by commas. Two xProd nodes "A" and "B" give
                ' "A,B", and no node gives "".
                Dim lTexto = Function(byNome As String) String.Join(",", lResposta.GetElementsByTagName(byNome, lResposta.NamespaceURI).Cast(Of XmlNode).Select(Function(n) n.InnerText))

                lRegistro.Add("cStat", lTexto("cStat"), Recordset.TP.Numerico)
                lRegistro.Add("xMotivo", lTexto("xMotivo"), Recordset.TP.Texto)
                lRegistro.Add("MensagemConsulta", lTexto("cStat") & " - " & lTexto("xMotivo"), Recordset.TP.Texto)
                ' A non-empty xProd is what counts as found; the product fields are written only
                ' then.
                If lTexto("xProd") <> "" Then
                    lRegistro.Add("tpGTIN", lTexto("tpGTIN"), Recordset.TP.Numerico)
                    lRegistro.Add("xProd", lTexto("xProd"), Recordset.TP.Texto)
                    lRegistro.Add("NCM", lTexto("NCM"), Recordset.TP.Texto)
                    lRegistro.Add("CEST", lTexto("CEST"), Recordset.TP.Texto)
                End If
                lRegistro.Add("Status", If(lTexto("xProd") <> "", 1, 2), Recordset.TP.Numerico)
            Catch ex As Exception
                lRegistro.Add("Status", 2, Recordset.TP.Numerico)
                lRegistro.Add("MensagemConsulta", "Erro na consulta do GTIN: " & ex.Message, Recordset.TP.Texto)
            End Try
            ' The update runs after success and after failure alike, so a processed row always
            ' leaves Status 0 and is not picked up again on the next pass.
            fCommander.AtribuirDataOperador(lRegistro)
            dbNFE.Execute("UPDATE ConsultaGTIN " & lRegistro.Update() & " WHERE Controle = " & lConsultas.Fields("Controle"))
            lConsultas.MoveNext()
        Loop
    End Sub

End Class
