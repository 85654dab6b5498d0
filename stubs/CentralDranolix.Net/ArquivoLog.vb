' Stand-in for the maker's CentralDranolix.Net (not available): the log-file type the NFCom log
' routine declares a variable of; it uses no member of it.
Public Class ArquivoLog
End Class
