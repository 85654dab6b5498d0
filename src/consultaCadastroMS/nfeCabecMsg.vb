Namespace consultaCadastroMS

    ''' <summary>
    ''' SOAP header of the service: the issuer's state code and the layout version.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro2"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro2", IsNullable:=false)>  _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader

        ''' <summary>
        ''' Written as assigned; no element when Nothing.
        ''' </summary>
        Public Property cUF() As String

        ''' <summary>
        ''' Like cUF, omitted from the header when Nothing.
        ''' </summary>
        Public Property versaoDados() As String

        ''' <summary>
        ''' Keeps unmatched header attributes through a read and a write.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
    End Class

    ''' <summary>
    ''' Anonymous in the schema: the type is declared inline in its element, with no type name of
    ''' its own in the XML.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro2")>  _
    Public Class consultaCadastro2Result

        ''' <summary>
        ''' XmlText with XmlAnyElement takes the element's text and every child element, in document
        ''' order, as raw nodes, so the reply is read without typed members.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute(),  _
         System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlNode()
    End Class

End Namespace
