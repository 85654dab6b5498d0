Option Strict On
Option Explicit On

Imports System

Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.14.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
#End If
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizac"& _ 
            "ao.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFeRetAutorizacao_NfeRetAutorizacao() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFeRetAutorizacao_NfeRetAutorizacao"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NfeStatusServico2_NfeStatusServico2() As String
            Get
                Return CType(Me("CentralDranolix_Net_NfeStatusServico2_NfeStatusServico2"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NfeConsulta2_NfeConsulta2() As String
            Get
                Return CType(Me("CentralDranolix_Net_NfeConsulta2_NfeConsulta2"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_nfeinutilizacao2_NfeInutilizacao2() As String
            Get
                Return CType(Me("CentralDranolix_Net_nfeinutilizacao2_NfeInutilizacao2"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_recepcaoevento_RecepcaoEvento() As String
            Get
                Return CType(Me("CentralDranolix_Net_recepcaoevento_RecepcaoEvento"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/nfeDownloadNF/nfeDownloadNF.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_nfeDownloadNF_NfeDownloadNF() As String
            Get
                Return CType(Me("CentralDranolix_Net_nfeDownloadNF_NfeDownloadNF"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NfeAutorizacao_NfeAutorizacao() As String
            Get
                Return CType(Me("CentralDranolix_Net_NfeAutorizacao_NfeAutorizacao"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.pr.gov.br/nfe/NFeStatusServico3")>  _
        Public ReadOnly Property CentralDranolix_Net_PRNfeStatusServico_NfeStatusServico3() As String
            Get
                Return CType(Me("CentralDranolix_Net_PRNfeStatusServico_NfeStatusServico3"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.pr.gov.br/nfe/NFeInutilizacao3")>  _
        Public ReadOnly Property CentralDranolix_Net_PRNfeInutilizacao_NfeInutilizacao3() As String
            Get
                Return CType(Me("CentralDranolix_Net_PRNfeInutilizacao_NfeInutilizacao3"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.pr.gov.br/nfe/NFeConsulta3")>  _
        Public ReadOnly Property CentralDranolix_Net_PRNfeConsultaProtocolo_NfeConsulta3() As String
            Get
                Return CType(Me("CentralDranolix_Net_PRNfeConsultaProtocolo_NfeConsulta3"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.pr.gov.br/nfe/NFeRecepcaoEvento")>  _
        Public ReadOnly Property CentralDranolix_Net_PRRecepcaoEvento_RecepcaoEvento() As String
            Get
                Return CType(Me("CentralDranolix_Net_PRRecepcaoEvento_RecepcaoEvento"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.pr.gov.br/nfe/NFeAutorizacao3")>  _
        Public ReadOnly Property CentralDranolix_Net_PRNfeAutorizacao_NfeAutorizacao3() As String
            Get
                Return CType(Me("CentralDranolix_Net_PRNfeAutorizacao_NfeAutorizacao3"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.pr.gov.br/nfe/NFeRetAutorizacao3")>  _
        Public ReadOnly Property CentralDranolix_Net_PRNfeRetAutorizacao_NfeRetAutorizacao3() As String
            Get
                Return CType(Me("CentralDranolix_Net_PRNfeRetAutorizacao_NfeRetAutorizacao3"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/nfeConsultaDest/nfeConsultaDest.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_nfeConsultaDest_NfeConsultaDest() As String
            Get
                Return CType(Me("CentralDranolix_Net_nfeConsultaDest_NfeConsultaDest"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://www1.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_nfeDistDFeInteresse_NFeDistribuicaoDFe() As String
            Get
                Return CType(Me("CentralDranolix_Net_nfeDistDFeInteresse_NFeDistribuicaoDFe"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe-rs-integracao.sefazvirtual.rs.gov.br/ws/NfeIntegracao/NfeInte"& _ 
            "gracao.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_nfeIntegracaoContab_NFeIntegracao() As String
            Get
                Return CType(Me("CentralDranolix_Net_nfeIntegracaoContab_NFeIntegracao"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefa.pr.gov.br/nfe/CadConsultaCadastro4")>  _
        Public ReadOnly Property CentralDranolix_Net_consultaCadastroPR_CadConsultaCadastro4() As String
            Get
                Return CType(Me("CentralDranolix_Net_consultaCadastroPR_CadConsultaCadastro4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.mg.gov.br/nfe2/services/cadconsultacadastro2")>  _
        Public ReadOnly Property CentralDranolix_Net_consultaCadastroMG_CadConsultaCadastro2() As String
            Get
                Return CType(Me("CentralDranolix_Net_consultaCadastroMG_CadConsultaCadastro2"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.ms.gov.br:443/producao/services2/CadConsultaCadastro2")>  _
        Public ReadOnly Property CentralDranolix_Net_consultaCadastroMS_CadConsultaCadastro2() As String
            Get
                Return CType(Me("CentralDranolix_Net_consultaCadastroMS_CadConsultaCadastro2"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4_0Autorizacao_NFeAutorizacao4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4_0Autorizacao_NFeAutorizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4_0Inutilizacao_NFeInutilizacao4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4_0Inutilizacao_NFeInutilizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4_0Consulta_NFeConsultaProtocolo4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4_0Consulta_NFeConsultaProtocolo4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4_0StatusServico_NfeStatusServico4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4_0StatusServico_NfeStatusServico4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4_0RecepcaoEvento_NFeRecepcaoEvento4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4_0RecepcaoEvento_NFeRecepcaoEvento4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"& _ 
            "")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4_0RetAutorizacao_NFeRetAutorizacao4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4_0RetAutorizacao_NFeRetAutorizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4Inutilizacao_NFeInutilizacao4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4Inutilizacao_NFeInutilizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4RecepcaoEvento_NFeRecepcaoEvento4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4RecepcaoEvento_NFeRecepcaoEvento4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4Autorizacao_NFeAutorizacao4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4Autorizacao_NFeAutorizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao4.asmx"& _ 
            "")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4RetAutorizacao_NFeRetAutorizacao4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4RetAutorizacao_NFeRetAutorizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4ConsultaProtocolo_NFeConsultaProtocolo4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4ConsultaProtocolo_NFeConsultaProtocolo4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://www.nfe.fazenda.gov.br/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4RecepcaoEventoAN_NFeRecepcaoEvento4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4RecepcaoEventoAN_NFeRecepcaoEvento4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://cad.sefazrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.as"& _ 
            "mx")>  _
        Public ReadOnly Property CentralDranolix_Net_consultaCadastroRS_CadConsultaCadastro4() As String
            Get
                Return CType(Me("CentralDranolix_Net_consultaCadastroRS_CadConsultaCadastro4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_NFe4StatusServico_NFeStatusServico4() As String
            Get
                Return CType(Me("CentralDranolix_Net_NFe4StatusServico_NFeStatusServico4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefaz.ba.gov.br/webservices/NFeRecepcaoEvento4/NFeRecepcaoEvent"& _ 
            "o4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_BARecepcaoEvento_NFeRecepcaoEvento4() As String
            Get
                Return CType(Me("CentralDranolix_Net_BARecepcaoEvento_NFeRecepcaoEvento4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.sp.gov.br/ws/cadconsultacadastro4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_consultaCadastroSP_CadConsultaCadastro4() As String
            Get
                Return CType(Me("CentralDranolix_Net_consultaCadastroSP_CadConsultaCadastro4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://cad.svrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_consultaCadastroSVRS_CadConsultaCadastro4() As String
            Get
                Return CType(Me("CentralDranolix_Net_consultaCadastroSVRS_CadConsultaCadastro4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://homologacao.sefaz.mt.gov.br/nfews/v2/services/CadConsultaCadastro4")>  _
        Public ReadOnly Property CentralDranolix_Net_consultaCadastroMT_CadConsultaCadastro4() As String
            Get
                Return CType(Me("CentralDranolix_Net_consultaCadastroMT_CadConsultaCadastro4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://nfe.sefaz.go.gov.br:80/nfe/services/CadConsultaCadastro4")>  _
        Public ReadOnly Property CentralDranolix_Net_consultaCadastroGO_CadConsultaCadastro4() As String
            Get
                Return CType(Me("CentralDranolix_Net_consultaCadastroGO_CadConsultaCadastro4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://nfe.sefaz.ce.gov.br:80/nfe4/services/CadConsultaCadastro4")>  _
        Public ReadOnly Property CentralDranolix_Net_consultaCadastroCE_CadConsultaCadastro4() As String
            Get
                Return CType(Me("CentralDranolix_Net_consultaCadastroCE_CadConsultaCadastro4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefaz.ba.gov.br/webservices/CadConsultaCadastro4/CadConsultaCad"& _ 
            "astro4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_consultaCadastroBA_CadConsultaCadastro4() As String
            Get
                Return CType(Me("CentralDranolix_Net_consultaCadastroBA_CadConsultaCadastro4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.sp.gov.br/ws/nfestatusservico4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_SPnfestatusservico4_NFeStatusServico4() As String
            Get
                Return CType(Me("CentralDranolix_Net_SPnfestatusservico4_NFeStatusServico4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.sp.gov.br/ws/nfeinutilizacao4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_SPnfeinutilizacao4_NFeInutilizacao4() As String
            Get
                Return CType(Me("CentralDranolix_Net_SPnfeinutilizacao4_NFeInutilizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.sp.gov.br/ws/nfeconsultaprotocolo4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_SPnfeconsultaprotocolo4_NFeConsultaProtocolo4() As String
            Get
                Return CType(Me("CentralDranolix_Net_SPnfeconsultaprotocolo4_NFeConsultaProtocolo4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.sp.gov.br/ws/cadconsultacadastro4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_SPcadconsultacadastro4_CadConsultaCadastro4() As String
            Get
                Return CType(Me("CentralDranolix_Net_SPcadconsultacadastro4_CadConsultaCadastro4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.sp.gov.br/ws/nferecepcaoevento4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_SPnferecepcaoevento4_NFeRecepcaoEvento4() As String
            Get
                Return CType(Me("CentralDranolix_Net_SPnferecepcaoevento4_NFeRecepcaoEvento4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.sp.gov.br/ws/nferetautorizacao4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_SPnferetautorizacao4_NFeRetAutorizacao4() As String
            Get
                Return CType(Me("CentralDranolix_Net_SPnferetautorizacao4_NFeRetAutorizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.sp.gov.br/ws/nfeautorizacao4.asmx")>  _
        Public ReadOnly Property CentralDranolix_Net_SPnfeautorizacao4_NFeAutorizacao4() As String
            Get
                Return CType(Me("CentralDranolix_Net_SPnfeautorizacao4_NFeAutorizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://webserver.averba.com.br/20/index.soap")>  _
        Public ReadOnly Property CentralDranolix_Net_AverbacaoATeM_ATMWebSvr() As String
            Get
                Return CType(Me("CentralDranolix_Net_AverbacaoATeM_ATMWebSvr"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://dfe-servico.svrs.rs.gov.br/ws/CTeIntegracao/CTeIntegracao.asmx")>  _
        Public ReadOnly Property CentralNFe_Net_cteIntegracaoContab_CTeIntegracao() As String
            Get
                Return CType(Me("CentralNFe_Net_cteIntegracaoContab_CTeIntegracao"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://dfe-servico.svrs.rs.gov.br/ws/ccgConsGTIN/ccgConsGTIN.asmx")>  _
        Public ReadOnly Property CentralNFe_Net_ccgConsGTIN_ccgConsGTIN() As String
            Get
                Return CType(Me("CentralNFe_Net_ccgConsGTIN_ccgConsGTIN"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.mg.gov.br:443/nfe2/services/NFeConsultaProtocolo4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFeConsultaProtocolo4_NFeConsultaProtocolo4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFeConsultaProtocolo4_NFeConsultaProtocolo4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.mg.gov.br:443/nfe2/services/NFeAutorizacao4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFeAutorizacao4_NFeAutorizacao4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFeAutorizacao4_NFeAutorizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.mg.gov.br:443/nfe2/services/NFeRecepcaoEvento4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFeRecepcaoEvento4_NFeRecepcaoEvento4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFeRecepcaoEvento4_NFeRecepcaoEvento4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.mg.gov.br:443/nfe2/services/NFeInutilizacao4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFeInutilizacao4_NFeInutilizacao4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFeInutilizacao4_NFeInutilizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.mg.gov.br:443/nfe2/services/NFeStatusServico4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFeStatusServico4_NFeStatusServico4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFeStatusServico4_NFeStatusServico4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.mg.gov.br:443/nfe2/services/NFeRetAutorizacao4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFeRetAutorizacao4_NFeRetAutorizacao4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFeRetAutorizacao4_NFeRetAutorizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.fazenda.mg.gov.br:443/nfe2/services/CadConsultaCadastro4")>  _
        Public ReadOnly Property CentralNFe_Net_MGCadConsultaCadastro4_CadConsultaCadastro4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGCadConsultaCadastro4_CadConsultaCadastro4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://nfe.sefaz.go.gov.br:80/nfe/services/NFeStatusServico4")>  _
        Public ReadOnly Property CentralNFe_Net_GONFeStatusServico4_NFeStatusServico4() As String
            Get
                Return CType(Me("CentralNFe_Net_GONFeStatusServico4_NFeStatusServico4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeRetAutorizacao4")>  _
        Public ReadOnly Property CentralNFe_Net_GONFe4RetAutorizacao_NfeRetAutorizacao4() As String
            Get
                Return CType(Me("CentralNFe_Net_GONFe4RetAutorizacao_NfeRetAutorizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfcom.svrs.rs.gov.br/WS/NFComConsulta/NFComConsulta.asmx")>  _
        Public ReadOnly Property CentralNFe_Net_NFComConsulta_NFComConsulta() As String
            Get
                Return CType(Me("CentralNFe_Net_NFComConsulta_NFComConsulta"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfcom.svrs.rs.gov.br/WS/NFComRecepcao/NFComRecepcao.asmx")>  _
        Public ReadOnly Property CentralNFe_Net_NFComRecepcao_NFComRecepcao() As String
            Get
                Return CType(Me("CentralNFe_Net_NFComRecepcao_NFComRecepcao"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfcom.svrs.rs.gov.br/WS/NFComRecepcaoEvento/NFComRecepcaoEvento.asm"& _ 
            "x")>  _
        Public ReadOnly Property CentralNFe_Net_NFComRecepcaoEvento_NFComRecepcaoEvento() As String
            Get
                Return CType(Me("CentralNFe_Net_NFComRecepcaoEvento_NFComRecepcaoEvento"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfcom.svrs.rs.gov.br/WS/NFComStatusServico/NFComStatusServico.asmx")>  _
        Public ReadOnly Property CentralNFe_Net_NFComStatusServico_NFComStatusServico() As String
            Get
                Return CType(Me("CentralNFe_Net_NFComStatusServico_NFComStatusServico"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://nfe.sefaz.go.gov.br:80/nfe/services/NFeAutorizacao4")>  _
        Public ReadOnly Property CentralNFe_Net_GONFe4Autorizacao_NFeAutorizacao4() As String
            Get
                Return CType(Me("CentralNFe_Net_GONFe4Autorizacao_NFeAutorizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://nfe.sefaz.go.gov.br:80/nfe/services/NFeRecepcaoEvento4")>  _
        Public ReadOnly Property CentralNFe_Net_GONFe4RecepcaoEvento_NFeRecepcaoEvento4() As String
            Get
                Return CType(Me("CentralNFe_Net_GONFe4RecepcaoEvento_NFeRecepcaoEvento4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://nfe.sefaz.go.gov.br:80/nfe/services/NFeInutilizacao4")>  _
        Public ReadOnly Property CentralNFe_Net_GONF4Inutilizacao_NFeInutilizacao4() As String
            Get
                Return CType(Me("CentralNFe_Net_GONF4Inutilizacao_NFeInutilizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://nfe.sefaz.go.gov.br:80/nfe/services/NFeConsultaProtocolo4")>  _
        Public ReadOnly Property CentralNFe_Net_GONFe4ConsultaProtocolo_NFeConsultaProtocolo4() As String
            Get
                Return CType(Me("CentralNFe_Net_GONFe4ConsultaProtocolo_NFeConsultaProtocolo4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfce.fazenda.mg.gov.br:443/nfce/services/NFeAutorizacao4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFeAutorizacao41_NFeAutorizacao4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFeAutorizacao41_NFeAutorizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfce.fazenda.mg.gov.br:443/nfce/services/NFeConsultaProtocolo4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFCeConsultaProtocolo4_NFeConsultaProtocolo4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFCeConsultaProtocolo4_NFeConsultaProtocolo4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfce.fazenda.mg.gov.br:443/nfce/services/NFeStatusServico4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFCeStatusServico4_NFeStatusServico4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFCeStatusServico4_NFeStatusServico4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfce.fazenda.mg.gov.br:443/nfce/services/NFeInutilizacao4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFCeInutilizacao4_NFeInutilizacao4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFCeInutilizacao4_NFeInutilizacao4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfce.fazenda.mg.gov.br:443/nfce/services/NFeRecepcaoEvento4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFCeRecepcaoEvento4_NFeRecepcaoEvento4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFCeRecepcaoEvento4_NFeRecepcaoEvento4"),String)
            End Get
        End Property
        
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://nfce.fazenda.mg.gov.br:443/nfce/services/NFeRetAutorizacao4")>  _
        Public ReadOnly Property CentralNFe_Net_MGNFCeRetAutorizacao4_NFeRetAutorizacao4() As String
            Get
                Return CType(Me("CentralNFe_Net_MGNFCeRetAutorizacao4_NFeRetAutorizacao4"),String)
            End Get
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.CentralNFe.Net.My.MySettings
            Get
                Return Global.CentralNFe.Net.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
