' Declares the handler signature for the nfeStatusServicoNF completion event, which receives the
' sender and the nfeStatusServicoNFCompletedEventArgs instance.
Option Strict On
Option Explicit On


Namespace SPnfestatusservico4
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeStatusServicoNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeStatusServicoNFCompletedEventArgs)
    
End Namespace
