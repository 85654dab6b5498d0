Imports System.IO

' Plain stand-in for the raw printer spool (the original hands the bytes to a Windows printer queue,
' a device that is not here): SendBytesToPrinter appends the ESC/POS bytes, unchanged, to the named
' printer's spool file, <installation folder>\spool\<printer>.prn, where a print server or a test
' picks them up.
Public Class RAWPOSPrinter

    ''' <summary>
    ''' False without a printer name or bytes, as the spooler refuses an unnamed queue.
    ''' </summary>
    Public Shared Function SendBytesToPrinter(byImpressora As String, byBytes As Byte()) As Boolean
        If Trim(byImpressora) = "" OrElse byBytes Is Nothing OrElse byBytes.Length = 0 Then Return False

        Dim lPasta As String = Path.Combine(New CentralDranolix.Net.Commander().Caminho, "spool")
        Directory.CreateDirectory(lPasta)
        ' A printer name may carry a server path ("\\servidor\EPSON"); it becomes one file name.
        Dim lNome As String = String.Join("_", byImpressora.Split(Path.GetInvalidFileNameChars().Concat({"\"c, "/"c}).ToArray()))
        Using lSpool As New FileStream(Path.Combine(lPasta, lNome & ".prn"), FileMode.Append, FileAccess.Write)
            lSpool.Write(byBytes, 0, byBytes.Length)
        End Using
        Return True
    End Function

End Class
