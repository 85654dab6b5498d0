' Declares the handler signature for the cteIntegracaoContab completion event, which receives the
' sender and the cteIntegracaoContabCompletedEventArgs instance.
Option Strict On
Option Explicit On


Namespace cteIntegracaoContab
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub cteIntegracaoContabCompletedEventHandler(ByVal sender As Object, ByVal e As cteIntegracaoContabCompletedEventArgs)
    
End Namespace
