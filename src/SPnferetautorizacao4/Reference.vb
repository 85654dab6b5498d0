' Declares the handler signature for the nfeRetAutorizacaoLote completion event, which receives
' the sender and the nfeRetAutorizacaoLoteCompletedEventArgs instance.
Option Strict On
Option Explicit On


Namespace SPnferetautorizacao4
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeRetAutorizacaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRetAutorizacaoLoteCompletedEventArgs)
    
End Namespace
