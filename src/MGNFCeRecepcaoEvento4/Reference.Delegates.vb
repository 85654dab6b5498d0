Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace MGNFCeRecepcaoEvento4
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeRecepcaoEventoCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRecepcaoEventoCompletedEventArgs)
    
End Namespace
