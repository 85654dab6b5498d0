Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace NfeConsultaProtocolo
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeConsultaNF2CompletedEventHandler(ByVal sender As Object, ByVal e As nfeConsultaNF2CompletedEventArgs)
    
End Namespace
