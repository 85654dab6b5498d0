' Declares the handler signature for the nfeConsultaNF completion event, which receives the sender
' and its nfeConsultaNFCompletedEventArgs.
Option Strict On
Option Explicit On


Namespace SPnfeconsultaprotocolo4
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeConsultaNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeConsultaNFCompletedEventArgs)
    
End Namespace
