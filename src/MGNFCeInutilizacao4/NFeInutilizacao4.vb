Namespace MGNFCeInutilizacao4

    ''' <summary>
    ''' SOAP 1.2 client of the NF-e 4.00 NFC-e number voiding (MG, typed messages) service. The message goes in nfeDadosMsg and the
    ''' answer comes back in nfeResultMsg, both placed straight in the SOAP body.
    ''' </summary>
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeInutilizacao4Soap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")>  _
    Public Class NFeInutilizacao4
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Apart from the version, nothing is configured. Url is set by the caller before
        ''' nfeInutilizacaoNF is invoked.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Switches from the SOAP 1.1 default to SOAP 1.2, which the binding name declares.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
        End Sub

        ''' <summary>
        ''' The message element is the body itself (Bare), written as literal XML. The attribute
        ''' also fixes the action URI of the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4/nfeInutilizacaoNF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeInutilizacaoNF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")> ByVal nfeDadosMsg As nfeDadosMsg) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")> nfeResultMsg
            ' Index 0 of Invoke's result is the deserialized answer. A fault is raised as an
            ' exception instead of being returned.
            Dim results() As Object = Me.Invoke("nfeInutilizacaoNF", New Object() {nfeDadosMsg})
            Return CType(results(0),nfeResultMsg)
        End Function
    End Class

    ''' <summary>
    ''' Anonymous, so the parameter attribute gives the element its name.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")>  _
    Public Class nfeDadosMsg

        ''' <summary>
        ''' The voiding request is handed over as ready-made nodes, and they are copied unchanged
        ''' into the body.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute(),  _
         System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlNode()
    End Class

    <System.SerializableAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4")>  _
    Public Class nfeResultMsg

        ''' <summary>
        ''' All content of the returned element is kept as nodes for the caller.
        ''' </summary>
        <System.Xml.Serialization.XmlTextAttribute(),  _
         System.Xml.Serialization.XmlAnyElementAttribute()>  _
        Public Property Any() As System.Xml.XmlNode()
    End Class


End Namespace
