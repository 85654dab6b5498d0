Imports CentralDranolix.Net

' Members the DF-e jobs (J12-J16) call that the first commit does not hold; written by the DF-e
' issue. Until then each stops its job with that name.
Partial Public Class NFeDistDFe

    ''' <summary>Base64 of a gzip stream back to its text, which is what Unzip does.</summary>
    Public Function DescomprimirXML(byConteudo As String) As String
        Return Unzip(byConteudo)
    End Function

    Private Sub BaixarNotaAutomaticamente(byChave As String, byFilial As Integer)
        Throw New NotImplementedException("BaixarNotaAutomaticamente: DF-e issue (J12-J16)")
    End Sub

    Private Sub TransmiteContabilidadeConsultaNFe(bytblFilial As Recordset, bytblConsulta As Recordset)
        Throw New NotImplementedException("TransmiteContabilidadeConsultaNFe: DF-e issue (J12-J16)")
    End Sub

    Private Sub TransmiteContabilidadeConsultaCTe(bytblFilial As Recordset, bytblConsulta As Recordset)
        Throw New NotImplementedException("TransmiteContabilidadeConsultaCTe: DF-e issue (J12-J16)")
    End Sub

    Private Sub ManifestoAutomatico()
        Throw New NotImplementedException("ManifestoAutomatico: DF-e issue (J12-J16)")
    End Sub

    Private Sub ConsultarGTIN()
        Throw New NotImplementedException("ConsultarGTIN: DF-e issue (J12-J16)")
    End Sub

End Class
