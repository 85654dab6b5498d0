' Declares the handler signature for the nfeInutilizacaoNF completion event, which receives the
' sender and its nfeInutilizacaoNFCompletedEventArgs.
Option Strict On
Option Explicit On


Namespace SPnfeinutilizacao4
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeInutilizacaoNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeInutilizacaoNFCompletedEventArgs)
    
End Namespace
