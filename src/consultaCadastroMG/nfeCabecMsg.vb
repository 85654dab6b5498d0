Namespace consultaCadastroMG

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
        ''' Written exactly as assigned; XmlSerializer omits the element when Nothing.
        ''' </summary>
        Public Property cUF() As String

        ''' <summary>
        ''' Like cUF: an element in the CadConsultaCadastro2 namespace, left out when Nothing.
        ''' </summary>
        Public Property versaoDados() As String

        ''' <summary>
        ''' Keeps header attributes that match no member across a read and a write.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
    End Class

    ''' <summary>
    ''' Outcome of an asynchronous call: its output values beside the error, cancel flag and user
    ''' state of the base class.
    ''' </summary>
    <System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class consultaCadastro2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Keeps the caller's array itself, not a copy.
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Object()
            Get
                ' Throws if the call failed (TargetInvocationException wrapping the error) or was
                ' cancelled (InvalidOperationException), so a value is read only from a finished
                ' call.
                Me.RaiseExceptionIfNecessary
                ' The first output is itself an array; any other value there raises
                ' InvalidCastException.
                Return CType(Me.results(0),Object())
            End Get
        End Property
    End Class

End Namespace
