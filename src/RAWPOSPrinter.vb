' Sends raw ESC/POS bytes to a printer; written by issue 7.
Public Class RAWPOSPrinter

    Public Shared Function SendBytesToPrinter(byImpressora As String, byBytes As Byte()) As Boolean
        Throw New NotImplementedException("RAWPOSPrinter: issue 7")
    End Function

End Class
