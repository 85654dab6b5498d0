Namespace nfeIntegracaoContab

    ''' <summary>
    ''' Outcome of an asynchronous call: its outputs beside the error, cancel flag and user state of
    ''' the base class.
    ''' </summary>
    <System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeIntegracaoOrgaoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Output values in order; Result reads only the first.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Keeps the caller's array itself, not a copy.
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed or was cancelled, so Result is read only from a
                ' finished call.
                Me.RaiseExceptionIfNecessary
                ' The first output must be an XmlNode (or Nothing); another type raises
                ' InvalidCastException.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same shape as nfeIntegracaoOrgaoCompletedEventArgs; only the class differs.
    ''' </summary>
    <System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeIntegracaoSEAPACompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws on a failed or cancelled call before any output is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class

End Namespace
