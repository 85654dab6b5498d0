' Declares the handler signature for this namespace's consultaCadastro2 completion event, with the
' sender and its consultaCadastro2CompletedEventArgs.
Option Strict On
Option Explicit On


Namespace consultaCadastroMS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub consultaCadastro2CompletedEventHandler(ByVal sender As Object, ByVal e As consultaCadastro2CompletedEventArgs)
    
End Namespace
