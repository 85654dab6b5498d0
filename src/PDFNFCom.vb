Imports CentralDranolix.Net

Public Class PDFNFCom

    Public Sub New(byCommander As Commander, byDb As Connection, bytblNFe As Recordset, byArquivo As String)
    End Sub

    Public Function Processar() As String
        Return ""
    End Function

End Class
