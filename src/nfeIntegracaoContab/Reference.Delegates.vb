' Declares three completion-event handler signatures, one each for nfeIntegracaoContab,
' nfeIntegracaoOrgao and nfeIntegracaoSEAPA, each taking the sender and that operation's own
' event-args type.
Option Strict On
Option Explicit On


Namespace nfeIntegracaoContab
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeIntegracaoContabCompletedEventHandler(ByVal sender As Object, ByVal e As nfeIntegracaoContabCompletedEventArgs)
    
    ''' <summary>
    ''' A separate delegate is needed here because its second parameter is
    ''' nfeIntegracaoOrgaoCompletedEventArgs, not the Contab type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeIntegracaoOrgaoCompletedEventHandler(ByVal sender As Object, ByVal e As nfeIntegracaoOrgaoCompletedEventArgs)
    
    ''' <summary>
    ''' Handlers for the SEAPA operation must accept nfeIntegracaoSEAPACompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeIntegracaoSEAPACompletedEventHandler(ByVal sender As Object, ByVal e As nfeIntegracaoSEAPACompletedEventArgs)
    
End Namespace
