Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace NFComConsulta
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfcomConsultaNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfcomConsultaNFCompletedEventArgs)
    
End Namespace
