' Declares the handler signature for the CallccgConsGTIN completion event, which receives the
' sender and its CallccgConsGTINCompletedEventArgs.
Option Strict On
Option Explicit On


Namespace ccgConsGTIN
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub CallccgConsGTINCompletedEventHandler(ByVal sender As Object, ByVal e As CallccgConsGTINCompletedEventArgs)
    
End Namespace
