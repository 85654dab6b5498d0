' Declares the handler signature for this namespace's consultaCadastro completion event, with the
' sender and its consultaCadastroCompletedEventArgs.
Option Strict On
Option Explicit On


Namespace consultaCadastroGO
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub consultaCadastroCompletedEventHandler(ByVal sender As Object, ByVal e As consultaCadastroCompletedEventArgs)
    
End Namespace
