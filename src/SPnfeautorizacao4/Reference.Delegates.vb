' Declares the handler signature for the nfeAutorizacaoLoteZip completion event, which receives
' the sender and the nfeAutorizacaoLoteZipCompletedEventArgs instance.
Option Strict On
Option Explicit On


Namespace SPnfeautorizacao4
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeAutorizacaoLoteZipCompletedEventHandler(ByVal sender As Object, ByVal e As nfeAutorizacaoLoteZipCompletedEventArgs)
    
End Namespace
