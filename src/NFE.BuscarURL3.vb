Option Compare Text

Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services.Protocols
Imports System.Windows.Forms

Partial Public Class NFE


    ''' <summary>
    ''' Resolves the web service URL for a state, service, layout version, invoice model and
    ''' environment. It then creates the matching SOAP proxy in o_NFeRecepcao and, for most
    ''' services, the nfeCabecMsg header in o_NFeCabecMsg, and sets the proxy's url. The tables
    ''' below hold environment "1" on production hosts and "2" on homologation hosts. The invoice
    ''' models used are "55", "65" and "57". byNacional sends the URL lookup to the national (AN)
    ''' table whatever state is passed.
    ''' </summary>
    Public Sub BuscarURL3(byUF As String, byClasse As String, byVersao As String, byModelo As String, byAmbiente As String, Optional byNacional As Boolean = False)

        ' Each variable holds one authority's table as CRLF-separated rows of five comma-separated
        ' fields: service, version, model, environment, URL. A new row must keep that field order,
        ' or it will not share its leading text with the key built in fServicoVersao.
        Dim fAMvar_txtSefaz As String = ""
        ' All fourteen tables are locals that are rebuilt by string concatenation on every call,
        ' even though only one of them is searched. Nothing built here carries over between calls,
        ' so a row added to a table takes effect on the next call without any cache to clear.
        Dim fBAvar_txtSefaz As String = ""
        Dim fCEvar_txtSefaz As String = ""
        Dim fGOvar_txtSefaz As String = ""
        Dim fMGvar_txtSefaz As String = ""
        Dim fMSvar_txtSefaz As String = ""
        Dim fMTvar_txtSefaz As String = ""
        Dim fPEvar_txtSefaz As String = ""
        Dim fPRvar_txtSefaz As String = ""
        Dim fRSvar_txtSefaz As String = ""
        Dim fSPvar_txtSefaz As String = ""
        Dim fSVANvar_txtSefaz As String = ""
        Dim fSVRSvar_txtSefaz As String = ""
        Dim fANvar_txtSefaz As String = ""
        ' Every branch of the state Select assigns fURL. What it holds when a table has no row for
        ' the key depends on the value ProcurarURL returns.
        Dim fURL As String = ""
        ' Lookup key in the same field order as the table rows (service, version, model,
        ' environment), with a trailing comma so that the URL is the next field. For example,
        ' "SP", "NfeStatusServico", "3.10", "55", "2" gives "NfeStatusServico,3.10,55,2,", which
        ' is the start of the row that points at
        ' homologacao.nfe.fazenda.sp.gov.br/ws/nfestatusservico2.asmx.
        Dim fServicoVersao As String = If(byClasse = "nfeDistDFeInteresse", "NFeDistribuicaoDFe", byClasse) & "," & byVersao & "," & byModelo & "," & byAmbiente & ","

        ' In this table the homologation rows (environment 2) come first and the production rows
        ' (1) follow, with the same services in the same order. RecepcaoEvento is keyed at version
        ' 1.00 while the other services here use 3.10, so an event lookup must pass byVersao
        ' "1.00" to form a key that begins one of these rows.
        fAMvar_txtSefaz = fAMvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://homnfe.sefaz.am.gov.br/services2/services/RecepcaoEvento?wsdl" & vbCrLf
        fAMvar_txtSefaz = fAMvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://homnfe.sefaz.am.gov.br/services2/services/NfeInutilizacao2?wsdl" & vbCrLf
        fAMvar_txtSefaz = fAMvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://homnfe.sefaz.am.gov.br/services2/services/NfeConsulta2?wsdl" & vbCrLf
        fAMvar_txtSefaz = fAMvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://homnfe.sefaz.am.gov.br/services2/services/NfeStatusServico2?wsdl" & vbCrLf
        ' consultaCadastro rows leave version and model empty. The caller therefore has to pass
        ' empty byVersao and byModelo to produce the same leading text, for example
        ' "consultaCadastro,,,2,".
        fAMvar_txtSefaz = fAMvar_txtSefaz & "consultaCadastro,,,2,https://homnfe.sefaz.am.gov.br/services2/services/cadconsultacadastro2?wsdl" & vbCrLf
        ' Authorization rows spell the service NFeAutorizacao. The key is built from byClasse
        ' exactly as the caller passed it, so whether a caller's NfeAutorizacao finds this row
        ' depends on how ProcurarURL compares the two texts.
        fAMvar_txtSefaz = fAMvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://homnfe.sefaz.am.gov.br/services2/services/NfeAutorizacao?wsdl" & vbCrLf
        fAMvar_txtSefaz = fAMvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://homnfe.sefaz.am.gov.br/services2/services/NfeRetAutorizacao?wsdl" & vbCrLf
        fAMvar_txtSefaz = fAMvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.sefaz.am.gov.br/services2/services/RecepcaoEvento?wsdl" & vbCrLf
        fAMvar_txtSefaz = fAMvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.sefaz.am.gov.br/services2/services/NfeInutilizacao2?wsdl" & vbCrLf
        fAMvar_txtSefaz = fAMvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.sefaz.am.gov.br/services2/services/NfeConsulta2?wsdl" & vbCrLf
        fAMvar_txtSefaz = fAMvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.sefaz.am.gov.br/services2/services/NfeStatusServico2?wsdl" & vbCrLf
        fAMvar_txtSefaz = fAMvar_txtSefaz & "consultaCadastro,,,1,https://nfe.sefaz.am.gov.br/services2/services/cadconsultacadastro2?wsdl" & vbCrLf
        fAMvar_txtSefaz = fAMvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.sefaz.am.gov.br/services2/services/NfeAutorizacao?wsdl" & vbCrLf
        fAMvar_txtSefaz = fAMvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.sefaz.am.gov.br/services2/services/NfeRetAutorizacao?wsdl" & vbCrLf

        ' The BA rows, like most tables below, end in .asmx with no ?wsdl query, whereas the AM
        ' rows carry ?wsdl. Each address is written out in full in its row, with no shared pattern
        ' applied.
        fBAvar_txtSefaz = fBAvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://hnfe.sefaz.ba.gov.br/webservices/sre/recepcaoevento.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://hnfe.sefaz.ba.gov.br/webservices/NfeInutilizacao/NfeInutilizacao.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://hnfe.sefaz.ba.gov.br/webservices/NfeConsulta/NfeConsulta.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://hnfe.sefaz.ba.gov.br/webservices/NfeStatusServico/NfeStatusServico.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "consultaCadastro,,,2,https://hnfe.sefaz.ba.gov.br/webservices/nfenw/CadConsultaCadastro2.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://hnfe.sefaz.ba.gov.br/webservices/NfeAutorizacao/NfeAutorizacao.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://hnfe.sefaz.ba.gov.br/webservices/NfeRetAutorizacao/NfeRetAutorizacao.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.sefaz.ba.gov.br/webservices/sre/recepcaoevento.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.sefaz.ba.gov.br/webservices/NfeInutilizacao/NfeInutilizacao.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.sefaz.ba.gov.br/webservices/NfeConsulta/NfeConsulta.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.sefaz.ba.gov.br/webservices/NfeStatusServico/NfeStatusServico.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "consultaCadastro,,,1,https://nfe.sefaz.ba.gov.br/webservices/nfenw/CadConsultaCadastro2.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.sefaz.ba.gov.br/webservices/NfeAutorizacao/NfeAutorizacao.asmx" & vbCrLf
        fBAvar_txtSefaz = fBAvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.sefaz.ba.gov.br/webservices/NfeRetAutorizacao/NfeRetAutorizacao.asmx" & vbCrLf

        ' The CE homologation and production rows share the same /nfe2/services/ paths and differ
        ' in the host, nfeh for homologation and nfe for production.
        fCEvar_txtSefaz = fCEvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://nfeh.sefaz.ce.gov.br/nfe2/services/RecepcaoEvento?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeInutilizacao2?wsdl " & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeConsulta2?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeStatusServico2?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "consultaCadastro,,,2,https://nfeh.sefaz.ce.gov.br/nfe2/services/CadConsultaCadastro2?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeAutorizacao?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeRetAutorizacao?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.sefaz.ce.gov.br/nfe2/services/RecepcaoEvento?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.sefaz.ce.gov.br/nfe2/services/NfeInutilizacao2?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.sefaz.ce.gov.br/nfe2/services/NfeConsulta2?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.sefaz.ce.gov.br/nfe2/services/NfeStatusServico2?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "consultaCadastro,,,1,https://nfe.sefaz.ce.gov.br/nfe2/services/CadConsultaCadastro2?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.sefaz.ce.gov.br/nfe2/services/NfeAutorizacao?wsdl" & vbCrLf
        fCEvar_txtSefaz = fCEvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.sefaz.ce.gov.br/nfe2/services/NfeRetAutorizacao?wsdl" & vbCrLf

        ' GO uses the homolog host for environment 2 and the nfe host for environment 1, both
        ' under /nfe/services/v2/.
        fGOvar_txtSefaz = fGOvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://homolog.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeInutilizacao2?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeConsulta2?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeStatusServico2?wsdl " & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "consultaCadastro,,,2,https://homolog.sefaz.go.gov.br/nfe/services/v2/CadConsultaCadastro2?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeAutorizacao?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeRetAutorizacao?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeInutilizacao2?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeConsulta2?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeStatusServico2?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "consultaCadastro,,,1,https://nfe.sefaz.go.gov.br/nfe/services/v2/CadConsultaCadastro2?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeAutorizacao?wsdl" & vbCrLf
        fGOvar_txtSefaz = fGOvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeRetAutorizacao?wsdl" & vbCrLf

        ' MG uses the hnfe host for homologation and the nfe host for production, both under
        ' /nfe2/services/.
        fMGvar_txtSefaz = fMGvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://hnfe.fazenda.mg.gov.br/nfe2/services/RecepcaoEvento?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeInutilizacao2?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeConsulta2?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeStatusServico2?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "consultaCadastro,,,2,https://hnfe.fazenda.mg.gov.br/nfe2/services/cadconsultacadastro2?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeAutorizacao?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeRetAutorizacao?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.fazenda.mg.gov.br/nfe2/services/RecepcaoEvento?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.fazenda.mg.gov.br/nfe2/services/NfeInutilizacao2?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.fazenda.mg.gov.br/nfe2/services/NfeConsulta2?wsdl" & vbCrLf
        ' The production status row's path ends in NfeStatus2, while the homologation status row
        ' ends in NfeStatusServico2. A production MG row therefore cannot be derived from its
        ' homologation row just by swapping the host.
        fMGvar_txtSefaz = fMGvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.fazenda.mg.gov.br/nfe2/services/NfeStatus2?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "consultaCadastro,,,1,https://nfe.fazenda.mg.gov.br/nfe2/services/cadconsultacadastro2?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.fazenda.mg.gov.br/nfe2/services/NfeAutorizacao?wsdl" & vbCrLf
        fMGvar_txtSefaz = fMGvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.fazenda.mg.gov.br/nfe2/services/NfeRetAutorizacao?wsdl" & vbCrLf

        ' MS uses different domains per environment, homologacao.nfe.ms.gov.br and
        ' nfe.fazenda.ms.gov.br, with a /homologacao/ or /producao/ path segment and no extension
        ' or query on the service name.
        fMSvar_txtSefaz = fMSvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://homologacao.nfe.ms.gov.br/homologacao/services2/RecepcaoEvento" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeInutilizacao2" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeConsulta2" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeStatusServico2" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "consultaCadastro,,,2,https://homologacao.nfe.ms.gov.br/homologacao/services2/CadConsultaCadastro2" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeAutorizacao" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeRetAutorizacao" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.fazenda.ms.gov.br/producao/services2/RecepcaoEvento" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.fazenda.ms.gov.br/producao/services2/NfeInutilizacao2" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.fazenda.ms.gov.br/producao/services2/NfeConsulta2" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.fazenda.ms.gov.br/producao/services2/NfeStatusServico2" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "consultaCadastro,,,1,https://nfe.fazenda.ms.gov.br/producao/services2/CadConsultaCadastro2" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.fazenda.ms.gov.br/producao/services2/NfeAutorizacao" & vbCrLf
        fMSvar_txtSefaz = fMSvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.fazenda.ms.gov.br/producao/services2/NfeRetAutorizacao" & vbCrLf

        ' The MT homologation rows have no ?wsdl query, while the production rows from
        ' RecepcaoEvento onward do.
        fMTvar_txtSefaz = fMTvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://homologacao.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeInutilizacao2" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeConsulta2" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeStatusServico2" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "consultaCadastro,,,2,https://homologacao.sefaz.mt.gov.br/nfews/v2/services/CadConsultaCadastro2" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeAutorizacao" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeRetAutorizacao" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento?wsdl" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeInutilizacao2?wsdl" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeConsulta2?wsdl" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeStatusServico2?wsdl" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "consultaCadastro,,,1,https://nfe.sefaz.mt.gov.br/nfews/v2/services/CadConsultaCadastro2?wsdl" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeAutorizacao?wsdl" & vbCrLf
        fMTvar_txtSefaz = fMTvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeRetAutorizacao?wsdl" & vbCrLf

        ' The PE paths carry no extension, except the two authorization services, which add ?wsdl
        ' in both environments.
        fPEvar_txtSefaz = fPEvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/RecepcaoEvento" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeInutilizacao2" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeConsulta2" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeStatusServico2" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "consultaCadastro,,,2,https://nfe.sefaz.pe.gov.br/nfe-service/services/CadConsultaCadastro2" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeAutorizacao?wsdl" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeRetAutorizacao?wsdl" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.sefaz.pe.gov.br/nfe-service/services/RecepcaoEvento" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeInutilizacao2" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeConsulta2" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeStatusServico2 " & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "consultaCadastro,,,1,https://nfe.sefaz.pe.gov.br/nfe-service/services/CadConsultaCadastro2" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeAutorizacao?wsdl" & vbCrLf
        fPEvar_txtSefaz = fPEvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeRetAutorizacao?wsdl" & vbCrLf

        ' The PR endpoint names carry a 3 (NFeStatusServico3, NFeConsulta3, NFeInutilizacao3,
        ' NFeAutorizacao3, NFeRetAutorizacao3), matching the ...3 proxy classes created for PR
        ' further down. The lookup key still uses version 3.10.
        fPRvar_txtSefaz = fPRvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeRecepcaoEvento?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeInutilizacao3?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeConsulta3?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeStatusServico3?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "consultaCadastro,,,2,https://homologacao.nfe.fazenda.pr.gov.br/nfe/CadConsultaCadastro2?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeAutorizacao3?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeRetAutorizacao3?wsdl" & vbCrLf
        ' PR production rows sit on nfe.fazenda.pr.gov.br under the same /nfe/ path as the
        ' homologation rows.
        fPRvar_txtSefaz = fPRvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.fazenda.pr.gov.br/nfe/NFeRecepcaoEvento?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.fazenda.pr.gov.br/nfe/NFeInutilizacao3?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.fazenda.pr.gov.br/nfe/NFeConsulta3?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.fazenda.pr.gov.br/nfe/NFeStatusServico3?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "consultaCadastro,,,1,https://nfe.sefa.pr.gov.br/nfe/CadConsultaCadastro4?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.fazenda.pr.gov.br/nfe/NFeAutorizacao3?wsdl" & vbCrLf
        fPRvar_txtSefaz = fPRvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.fazenda.pr.gov.br/nfe/NFeRetAutorizacao3?wsdl" & vbCrLf

        ' RS keeps its own hosts under sefazrs.rs.gov.br. consultaCadastro for both environments
        ' goes to the cad host, not the nfe host.
        fRSvar_txtSefaz = fRSvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://nfe-homologacao.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://nfe-homologacao.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "consultaCadastro,,,2,https://cad.sefazrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx" & vbCrLf
        ' Only the RS table carries the accounting integration services. The cteIntegracaoContab
        ' rows use model 57 and hosts of the svrs domain.
        fRSvar_txtSefaz = fRSvar_txtSefaz & "nfeIntegracaoContab,3.10,55,2,https://nfe-rs-integracao-hmle.sefazvirtual.rs.gov.br/ws/NfeIntegracao/NfeIntegracao.asmx" & vbCrLf
        ' A cteIntegracaoContab key can only begin one of these rows when byModelo is "57"; with
        ' "55" no RS row begins with it.
        fRSvar_txtSefaz = fRSvar_txtSefaz & "cteIntegracaoContab,3.10,57,2,https://dfe-servico-homologacao.svrs.rs.gov.br/ws/CTeIntegracao/CTeIntegracao.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "consultaCadastro,,,1,https://cad.sefazrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "nfeIntegracaoContab,3.10,55,1,https://nfe-rs-integracao.sefazvirtual.rs.gov.br/ws/NfeIntegracao/NfeIntegracao.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "cteIntegracaoContab,3.10,57,1,https://dfe-servico.svrs.rs.gov.br/ws/CTeIntegracao/CTeIntegracao.asmx" & vbCrLf
        ' Model 65 rows point at nfce hosts. There are no model 65 rows for consultaCadastro, so
        ' that service has no model 65 key in this table.
        fRSvar_txtSefaz = fRSvar_txtSefaz & "RecepcaoEvento,1.00,65,2,https://nfce-homologacao.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx" & vbCrLf
        ' Model 65 keys use the same service and version text as model 55, so only byModelo
        ' decides between the nfe and nfce hosts for the same service.
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeInutilizacao,3.10,65,2,https://nfce-homologacao.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeConsultaProtocolo,3.10,65,2,https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeStatusServico,3.10,65,2,https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NFeAutorizacao,3.10,65,2,https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NFeRetAutorizacao,3.10,65,2,https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "RecepcaoEvento,1.00,65,1,https://nfce.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeInutilizacao,3.10,65,1,https://nfce.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeConsultaProtocolo,3.10,65,1,https://nfce.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NfeStatusServico,3.10,65,1,https://nfce.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NFeAutorizacao,3.10,65,1,https://nfce.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx" & vbCrLf
        fRSvar_txtSefaz = fRSvar_txtSefaz & "NFeRetAutorizacao,3.10,65,1,https://nfce.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx" & vbCrLf

        ' SP rows are flat .asmx names under /ws/, on the homologacao.nfe.fazenda.sp.gov.br host
        ' for environment 2 and on nfe.fazenda.sp.gov.br for environment 1.
        fSPvar_txtSefaz = fSPvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://homologacao.nfe.fazenda.sp.gov.br/ws/recepcaoevento.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://homologacao.nfe.fazenda.sp.gov.br/ws/nfeinutilizacao2.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://homologacao.nfe.fazenda.sp.gov.br/ws/nfeconsulta2.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://homologacao.nfe.fazenda.sp.gov.br/ws/nfestatusservico2.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "consultaCadastro,,,2,https://homologacao.nfe.fazenda.sp.gov.br/ws/cadconsultacadastro2.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://homologacao.nfe.fazenda.sp.gov.br/ws/nfeautorizacao.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://homologacao.nfe.fazenda.sp.gov.br/ws/nferetautorizacao.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.fazenda.sp.gov.br/ws/recepcaoevento.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.fazenda.sp.gov.br/ws/nfeinutilizacao2.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.fazenda.sp.gov.br/ws/nfeconsulta2.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.fazenda.sp.gov.br/ws/nfestatusservico2.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "consultaCadastro,,,1,https://nfe.fazenda.sp.gov.br/ws/cadconsultacadastro2.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.fazenda.sp.gov.br/ws/nfeautorizacao.asmx" & vbCrLf
        fSPvar_txtSefaz = fSPvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.fazenda.sp.gov.br/ws/nferetautorizacao.asmx" & vbCrLf

        ' The SVAN table has no consultaCadastro rows. A consultaCadastro lookup for MA or PA has
        ' no matching row here.
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx" & vbCrLf
        ' SVAN homologation uses the hom host and production the www host, with the same paths in
        ' both.
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://hom.sefazvirtual.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx" & vbCrLf
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://hom.sefazvirtual.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx" & vbCrLf
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://hom.sefazvirtual.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx" & vbCrLf
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://hom.sefazvirtual.fazenda.gov.br/NfeAutorizacao/NfeAutorizacao.asmx" & vbCrLf
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://hom.sefazvirtual.fazenda.gov.br/NfeRetAutorizacao/NfeRetAutorizacao.asmx" & vbCrLf
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://www.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx" & vbCrLf
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://www.sefazvirtual.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx" & vbCrLf
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://www.sefazvirtual.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx" & vbCrLf
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://www.sefazvirtual.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx" & vbCrLf
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://www.sefazvirtual.fazenda.gov.br/NfeAutorizacao/NfeAutorizacao.asmx" & vbCrLf
        fSVANvar_txtSefaz = fSVANvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://www.sefazvirtual.fazenda.gov.br/NfeRetAutorizacao/NfeRetAutorizacao.asmx" & vbCrLf

        ' The SVRS model 55 rows follow the RS layout on svrs.rs.gov.br hosts, and
        ' consultaCadastro goes to the cad host in both environments.
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeInutilizacao,3.10,55,2,https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,2,https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeStatusServico,3.10,55,2,https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "consultaCadastro,,,2,https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NFeAutorizacao,3.10,55,2,https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NFeRetAutorizacao,3.10,55,2,https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeInutilizacao,3.10,55,1,https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeConsultaProtocolo,3.10,55,1,https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeStatusServico,3.10,55,1,https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "consultaCadastro,,,1,https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NFeAutorizacao,3.10,55,1,https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NFeRetAutorizacao,3.10,55,1,https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx" & vbCrLf
        ' Model 65 rows for the SVRS states on nfce hosts, in the same order as the model 55 block
        ' above.
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "RecepcaoEvento,1.00,65,2,https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeInutilizacao,3.10,65,2,https://nfce-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeConsultaProtocolo,3.10,65,2,https://nfce-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeStatusServico,3.10,65,2,https://nfce-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NFeAutorizacao,3.10,65,2,https://nfce-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NFeRetAutorizacao,3.10,65,2,https://nfce-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "RecepcaoEvento,1.00,65,1,https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeInutilizacao,3.10,65,1,https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeConsultaProtocolo,3.10,65,1,https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NfeStatusServico,3.10,65,1,https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NFeAutorizacao,3.10,65,1,https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx" & vbCrLf
        fSVRSvar_txtSefaz = fSVRSvar_txtSefaz & "NFeRetAutorizacao,3.10,65,1,https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx" & vbCrLf

        ' The national table holds only the services served centrally: event reception, DFe
        ' distribution, recipient query and download. A byNacional call for any other service has
        ' no matching row.
        fANvar_txtSefaz = fANvar_txtSefaz & "RecepcaoEvento,1.00,55,2,https://hom.nfe.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx" & vbCrLf
        ' fServicoVersao renames nfeDistDFeInteresse to NFeDistribuicaoDFe, so a caller passing
        ' nfeDistDFeInteresse lands on this row. NFeDistribuicaoDFe appears only in this AN table,
        ' so the caller must also set byNacional for a state to find it.
        fANvar_txtSefaz = fANvar_txtSefaz & "NFeDistribuicaoDFe,1.00,55,2,https://hom.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx" & vbCrLf
        ' NfeConsultaDest and NfeDownloadNF are keyed at version 3.10, while RecepcaoEvento and
        ' NFeDistribuicaoDFe here use 1.00.
        fANvar_txtSefaz = fANvar_txtSefaz & "NfeConsultaDest,3.10,55,2,https://hom.nfe.fazenda.gov.br/NFeConsultaDest/NFeConsultaDest.asmx" & vbCrLf
        fANvar_txtSefaz = fANvar_txtSefaz & "NfeDownloadNF,3.10,55,2,https://hom.nfe.fazenda.gov.br/NfeDownloadNF/NfeDownloadNF.asmx" & vbCrLf
        ' Because byNacional sends every state to this table, a national event call from any state
        ' resolves to this same RecepcaoEvento row for its environment.
        fANvar_txtSefaz = fANvar_txtSefaz & "RecepcaoEvento,1.00,55,1,https://www.nfe.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx" & vbCrLf
        fANvar_txtSefaz = fANvar_txtSefaz & "NFeDistribuicaoDFe,1.00,55,1,https://www1.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx" & vbCrLf
        fANvar_txtSefaz = fANvar_txtSefaz & "NfeConsultaDest,3.10,55,1,https://www.nfe.fazenda.gov.br/NFeConsultaDest/NFeConsultaDest.asmx" & vbCrLf
        fANvar_txtSefaz = fANvar_txtSefaz & "NfeDownloadNF,3.10,55,1,https://www.nfe.fazenda.gov.br/NfeDownloadNF/NfeDownloadNF.asmx" & vbCrLf

        ' The copy keeps byUF unchanged. Only the URL lookup switches to the national table. Proxy
        ' and header class selection below still branch on the real state, so a PR call with
        ' byNacional reaches the PR-specific branches.
        Dim byUF2 As String = byUF

        ' With byNacional set, "AN" replaces any state code, including one the Select would
        ' otherwise send to Case Else.
        If byNacional Then
            byUF2 = "AN"
        End If

        ' Option Compare Text makes this Select Case, and every other = or <> on strings in this
        ' file, case-insensitive. So "sp" selects the SP table, and "NfeAutorizacao" below matches
        ' a caller's "NFeAutorizacao". fServidorSefaz is only assigned when a table is chosen.
        Select Case byUF2
            ' Each state case passes its own table with the same key. Own-table states record
            ' their code in fServidorSefaz, while the shared cases record SVAN, SVRS or AN
            ' instead.
            Case "AM"
                fURL = Me.ProcurarURL(fAMvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "AM"
            Case "BA"
                fURL = Me.ProcurarURL(fBAvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "BA"
            Case "CE"
                fURL = Me.ProcurarURL(fCEvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "CE"
            Case "GO"
                fURL = Me.ProcurarURL(fGOvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "GO"
            Case "MG"
                fURL = Me.ProcurarURL(fMGvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "MG"
            Case "MS"
                fURL = Me.ProcurarURL(fMSvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "MS"
            Case "MT"
                fURL = Me.ProcurarURL(fMTvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "MT"
            Case "PE"
                fURL = Me.ProcurarURL(fPEvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "PE"
            ' The PR table's ...3 endpoints pair with the ...3 proxy classes that the byUF = "PR"
            ' branches create below.
            Case "PR"
                fURL = Me.ProcurarURL(fPRvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "PR"
            ' A cteIntegracaoContab or nfeIntegracaoContab key finds rows only when this case is
            ' taken.
            Case "RS"
                fURL = Me.ProcurarURL(fRSvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "RS"
            Case "SP"
                fURL = Me.ProcurarURL(fSPvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "SP"
            ' MA and PA have no table of their own and share the SVAN rows.
            Case "MA", "PA"
                ' For MA and PA, fServidorSefaz becomes "SVAN", not the state code.
                fURL = Me.ProcurarURL(fSVANvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "SVAN"
            ' These states share the SVRS table, which is the only shared table with model 65
            ' rows.
            Case "AC", "AL", "AP", "DF", "ES", "PB", "PI", "RJ", "RN", "RO", "RR", "SC", "SE", "TO"
                ' All these states get the same URL for a given key. fServidorSefaz records "SVRS"
                ' rather than the state, so only byUF still tells them apart.
                fURL = Me.ProcurarURL(fSVRSvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "SVRS"
            ' Reached through byNacional, or when "AN" is passed directly as the state. In the
            ' direct case the class selection below takes the non-PR branches.
            Case "AN"
                ' The AN table answers only its four services. Any other byClasse reaching here
                ' has no row that begins with its key.
                fURL = Me.ProcurarURL(fANvar_txtSefaz, fServicoVersao)
                fServidorSefaz = "AN"
            Case Else
                ' An unlisted code, such as an empty state, gets the bare scheme as its URL. The
                ' proxy is still created below and is handed this value.
                fURL = "http://"
        End Select

        ' The URL is resolved before the client is created so that the error message in the Catch
        ' can report which address the failed class was meant for.
        Try
            ' Selection runs on byClasse as passed, not on the renamed text in fServicoVersao. So
            ' nfeDistDFeInteresse has its own case here even though its URL row is keyed
            ' NFeDistribuicaoDFe.
            Select Case byClasse
                Case "NfeStatusServico"

                    ' Type.GetType with a name only qualified by namespace looks in the calling
                    ' assembly and mscorlib, and matches case-sensitively by default. The name is
                    ' built from the caller's spelling of byClasse, so it must match the proxy
                    ' namespace exactly, even though Select Case ignores case. For PR the
                    ' namespace gets the "PR" prefix: "PR" and "NfeStatusServico" give
                    ' "CentralNFe.Net.PRNfeStatusServico.NfeStatusServico3".
                    If byUF = "PR" Then
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byUF + byClasse & ".NfeStatusServico3"))
                    Else
                        ' Outside PR, the namespace is byClasse itself and the class name has a
                        ' fixed version suffix, for example
                        ' "CentralNFe.Net.NfeStatusServico.NfeStatusServico2".
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byClasse & ".NfeStatusServico2"))
                    End If
                ' The table service NfeConsultaProtocolo maps to proxy classes named NfeConsulta3
                ' for PR and NfeConsulta2 elsewhere, in line with the NFeConsulta3 and
                ' NfeConsulta2 endpoints in the tables.
                Case "NfeConsultaProtocolo"
                    If byUF = "PR" Then
                        ' Both operands are Strings, so + concatenates like &. "PR" and
                        ' "NfeConsultaProtocolo" give
                        ' "CentralNFe.Net.PRNfeConsultaProtocolo.NfeConsulta3".
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byUF + byClasse & ".NfeConsulta3"))
                    Else
                        ' "NfeConsultaProtocolo" gives
                        ' "CentralNFe.Net.NfeConsultaProtocolo.NfeConsulta2". The namespace takes
                        ' the caller's spelling, and the class name is fixed.
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byClasse & ".NfeConsulta2"))
                    End If
                ' Same pattern as the status and query services: a fixed class name with suffix 3
                ' for PR and 2 elsewhere, and a namespace built from byClasse.
                Case "NfeInutilizacao"
                    If byUF = "PR" Then
                        ' "PR" and "NfeInutilizacao" give
                        ' "CentralNFe.Net.PRNfeInutilizacao.NfeInutilizacao3".
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byUF + byClasse & ".NfeInutilizacao3"))
                    Else
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byClasse & ".NfeInutilizacao2"))
                    End If
                ' Under Option Compare Text both "NfeAutorizacao" and "NFeAutorizacao" reach this
                ' case. For PR the class name is fixed as NfeAutorizacao3, but the namespace still
                ' carries byClasse as passed.
                Case "NfeAutorizacao"
                    If byUF = "PR" Then
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byUF + byClasse & ".NfeAutorizacao3"))
                    Else
                        ' The class name repeats byClasse, so the caller's spelling decides the
                        ' type. "NFeAutorizacao" gives
                        ' "CentralNFe.Net.NFeAutorizacao.NFeAutorizacao".
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byClasse & "." & byClasse))
                    End If
                ' Same split as authorization: PR gets the fixed NfeRetAutorizacao3 class, and
                ' other states get byClasse.byClasse.
                Case "NfeRetAutorizacao"
                    If byUF = "PR" Then
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byUF + byClasse & ".NfeRetAutorizacao3"))
                    Else
                        ' "NFeRetAutorizacao" gives
                        ' "CentralNFe.Net.NFeRetAutorizacao.NFeRetAutorizacao", so the caller's
                        ' casing must match the proxy's namespace and class.
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byClasse & "." & byClasse))
                    End If
                ' byNacional is not consulted in this case. A national call from PR still takes
                ' the PR-prefixed type, while its URL comes from the AN table.
                Case "nfeDistDFeInteresse"
                    If byUF = "PR" Then
                        ' "PR" and "nfeDistDFeInteresse" give
                        ' "CentralNFe.Net.PRnfeDistDFeInteresse.nfeDistDFeInteresse", a class name
                        ' that differs from the NFeDistribuicaoDFe class used for other states.
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byUF + byClasse & ".nfeDistDFeInteresse"))
                    Else
                        ' Outside PR the type name is fixed, so it does not depend on the caller's
                        ' casing of byClasse.
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net.nfeDistDFeInteresse.NFeDistribuicaoDFe"))
                    End If
                ' These two integration proxies are created only when the state is not PR. For PR
                ' this block creates nothing.
                Case "nfeIntegracaoContab"
                    ' The test uses byUF, not byUF2, so a national call from PR also skips
                    ' creation here.
                    If byUF <> "PR" Then
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net.nfeIntegracaoContab.NFeIntegracao"))
                    End If
                Case "cteIntegracaoContab"
                    ' Outside PR the type name is fixed, so the caller's casing of byClasse does
                    ' not matter for this service.
                    If byUF <> "PR" Then
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net.cteIntegracaoContab.CTeIntegracao"))
                    End If
                ' Covers every service not named above, such as RecepcaoEvento and
                ' consultaCadastro. The proxy type is byClasse.byClasse, with a "PR" namespace
                ' prefix only for a PR call that is not national.
                Case Else
                    ' Among the proxy choices, only this branch reads byNacional. The named
                    ' services above decide on byUF alone.
                    If byUF = "PR" Then
                        If byNacional = False Then
                            ' "PR" and "RecepcaoEvento" give
                            ' "CentralNFe.Net.PRRecepcaoEvento.RecepcaoEvento".
                            o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byUF + byClasse & "." & byClasse))
                        Else
                            ' A national call from PR uses the shared namespace, matching the AN
                            ' table the URL was taken from.
                            o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byClasse + "." & byClasse))
                        End If
                    Else
                        ' "consultaCadastro" gives
                        ' "CentralNFe.Net.consultaCadastro.consultaCadastro", so the caller's
                        ' spelling must match both the namespace and the class.
                        o_NFeRecepcao = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byClasse & "." & byClasse))
                    End If

            End Select
        Catch ex As Exception
            ' A missing type makes Type.GetType return Nothing, and CreateInstance then throws.
            ' That exception is logged here and then passed on to the caller, so header creation
            ' and the URL assignment are not reached.
            Imprime("Erro carregando CLASSE: " & byClasse & " UF: " & byUF & " URL: " & fURL & " Erro: " & ex.Message, fControle, 0, False, True, False, 0)
            ' Throw with no argument rethrows the same exception with its original stack trace, so
            ' the caller sees the activation failure itself and not a new error from here.
            Throw
        End Try

        ' Header creation sits outside the Try, so a header type that cannot be resolved throws
        ' out of the method before the URL is set. The classes listed get no nfeCabecMsg
        ' here, and o_NFeCabecMsg keeps whatever it held before.
        If byClasse <> "NFeDistribuicaoDFe" And byClasse <> "nfeDistDFeInteresse" And byClasse <> "nfeIntegracaoContab" And byClasse <> "cteIntegracaoContab" Then
            ' The exclusion list above also names NFeDistribuicaoDFe, which has no proxy case of
            ' its own. Passed directly, it gets its proxy in Case Else as
            ' CentralNFe.Net.NFeDistribuicaoDFe.NFeDistribuicaoDFe and still gets no header.
            If byUF = "PR" Then
                ' As with the Case Else proxies, byNacional only changes the header namespace for
                ' PR. Other states always use the shared namespace.
                If byNacional = False Then
                    ' Same PR prefix rule as for the proxies: "PR" and "RecepcaoEvento" give
                    ' "CentralNFe.Net.PRRecepcaoEvento.nfeCabecMsg".
                    o_NFeCabecMsg = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byUF + byClasse + ".nfeCabecMsg"))
                Else
                    ' A national call from PR takes the header from the shared namespace, in line
                    ' with the proxy chosen above.
                    o_NFeCabecMsg = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byClasse & ".nfeCabecMsg"))
                End If
            Else
                ' "NfeStatusServico" gives "CentralNFe.Net.NfeStatusServico.nfeCabecMsg". The
                ' class name is always nfeCabecMsg, and only the namespace varies with byClasse.
                o_NFeCabecMsg = Activator.CreateInstance(Type.GetType("CentralNFe.Net." & byClasse & ".nfeCabecMsg"))
            End If
        End If

        ' The URL is assigned last, onto whatever object the Try left in o_NFeRecepcao. That is
        ' either the client just created, or its earlier value when creation was skipped.
        o_NFeRecepcao.url = fURL
    End Sub


End Class
