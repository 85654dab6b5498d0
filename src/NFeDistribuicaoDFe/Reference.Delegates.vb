Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace NFeDistribuicaoDFe
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeDistDFeInteresseCompletedEventHandler(ByVal sender As Object, ByVal e As nfeDistDFeInteresseCompletedEventArgs)
    
End Namespace
