Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace PRNfeInutilizacao
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeInutilizacaoNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeInutilizacaoNFCompletedEventArgs)
    
End Namespace
