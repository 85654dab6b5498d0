Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace NFComStatusServico
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfcomStatusServicoNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfcomStatusServicoNFCompletedEventArgs)
    
End Namespace
