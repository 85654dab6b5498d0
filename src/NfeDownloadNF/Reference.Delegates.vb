Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace NfeDownloadNF
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9221.0")>  _
    Public Delegate Sub nfeDownloadNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeDownloadNFCompletedEventArgs)
    
End Namespace
