Namespace PRRecepcaoEvento

    ''' <summary>
    ''' SOAP header of the service: the issuer's state code and the layout version.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento", IsNullable:=false)>  _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader

        ''' <summary>
        ''' Text written verbatim; when Nothing, XmlSerializer leaves the element out of the header.
        ''' </summary>
        Public Property cUF() As String

        ''' <summary>
        ''' Serialized like cUF, in the RecepcaoEvento namespace, and omitted when Nothing.
        ''' </summary>
        Public Property versaoDados() As String

        ''' <summary>
        ''' Gathers header attributes with no matching member so that a read and write keeps them.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
    End Class

End Namespace
