Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace NFComRecepcaoEvento
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfcomRecepcaoEventoCompletedEventHandler(ByVal sender As Object, ByVal e As nfcomRecepcaoEventoCompletedEventArgs)
    
End Namespace
