' Stand-in for the tax authorities' web services (written for tests and runs on this machine):
' sends the library's hard-coded service addresses to the local stand-in instead.

''' <summary>
''' After Ativar, every https://host/path (and the plain-http authority hosts below) that goes
''' through WebRequest.Create is sent to byBase + host + path. SOAP proxies, HttpWebRequest and
''' RestSharp 106 all create their requests that way, so the library needs no change.
''' </summary>
Public Class Redirecionamento

    ' The plain-http hosts of the library's addresses (webservices.md 2.1). "http:" itself is never
    ' registered: the loopback request below is plain http and would come back here.
    Public Shared ReadOnly HostsHttp As String() = {"nfe.sefaz.go.gov.br", "nfe.sefaz.ce.gov.br"}

    Private Shared ReadOnly fTrava As New Object
    Private Shared fBase As String
    Private Shared fRegistrado As Boolean

    ''' <summary>
    ''' byBase is the stand-in's address, e.g. "http://127.0.0.1:18080/". Calling it again only
    ''' changes the base: WebRequest keeps a prefix once registered.
    ''' </summary>
    Public Shared Sub Ativar(byBase As String)
        If Not byBase.EndsWith("/") Then byBase &= "/"
        Dim lUri As New Uri(byBase)
        ' An https base or one of the hosts below would hand the request back to this creator.
        If lUri.Scheme <> Uri.UriSchemeHttp OrElse HostsHttp.Contains(lUri.Host.ToLowerInvariant()) Then
            Throw New ArgumentException("A base do redirecionamento deve ser http local: " & byBase)
        End If
        SyncLock fTrava
            fBase = byBase
            If fRegistrado Then Return
            ' The built-in prefixes are "http" and "https"; the longer "https:" wins the lookup.
            WebRequest.RegisterPrefix("https:", New Criador)
            For Each lHost In HostsHttp
                WebRequest.RegisterPrefix("http://" & lHost & "/", New Criador)
            Next
            fRegistrado = True
        End SyncLock
    End Sub

    ''' <summary>Base in use, or Nothing before Ativar.</summary>
    Public Shared ReadOnly Property Base As String
        Get
            Return fBase
        End Get
    End Property

    Private Class Criador
        Implements IWebRequestCreate

        Public Function Create(byUri As Uri) As WebRequest Implements IWebRequestCreate.Create
            ' The original host becomes the first path segment so the stand-in can tell them apart.
            Return WebRequest.CreateHttp(fBase & byUri.Host & byUri.PathAndQuery)
        End Function
    End Class

End Class
