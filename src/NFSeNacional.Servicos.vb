Imports CentralDranolix.Net

' Members the NFS-e jobs (J17-J20) call that the first commit does not hold; written by the NFS-e
' issue. Until then each stops its job with that name.
Partial Public Class NFSeNacional

    Private Function GerarNFSe(bytblFilial As Recordset, bytblMovimentoNFE As Recordset) As String
        Throw New NotImplementedException("GerarNFSe: NFS-e issue (J17-J20)")
    End Function

    Private Sub CancelarNFSe(bytblFilial As Recordset)
        Throw New NotImplementedException("CancelarNFSe: NFS-e issue (J17-J20)")
    End Sub

End Class

' The RSA-SHA256 signature description the NFS-e signature registers; written by the NFS-e issue.
Public Class RSAPKCS1SHA256SignatureDescription
    Inherits System.Security.Cryptography.SignatureDescription

    Public Sub New()
        Throw New NotImplementedException("RSAPKCS1SHA256SignatureDescription: NFS-e issue (J17-J20)")
    End Sub

End Class
