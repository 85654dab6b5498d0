Imports CentralDranolix.Net

' What the NFCom jobs (J21-J24) need and the first commit does not hold; written by the NFCom issue.
Partial Public Class NFCom

    Private fAguardarMovtoBancoParaGerarNFCom As Integer

    Public Sub New(byCommander As Commander, byDB As Connection)
        Throw New NotImplementedException("NFCom: NFCom issue (J21-J24)")
    End Sub

End Class

' The NFCom DANFE that NFCom.4 calls; written by the NFCom issue.
Public Class PDFNFCom

    Public Sub New(byCommander As Commander, byDb As Connection, bytblNFe As Recordset, byArquivo As String)
        Throw New NotImplementedException("PDFNFCom: NFCom issue (J21-J24)")
    End Sub

    Public Function Processar() As String
        Throw New NotImplementedException("PDFNFCom.Processar: NFCom issue (J21-J24)")
    End Function

End Class
