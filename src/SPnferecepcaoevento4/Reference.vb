' Declares the handler signature for the nfeRecepcaoEvento completion event, which receives the
' sender and its nfeRecepcaoEventoCompletedEventArgs.
Option Strict On
Option Explicit On


Namespace SPnferecepcaoevento4
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeRecepcaoEventoCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRecepcaoEventoCompletedEventArgs)
    
End Namespace
