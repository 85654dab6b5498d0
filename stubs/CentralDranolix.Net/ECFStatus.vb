' Stand-in for the maker's CentralDranolix.Net (not available): the fiscal-printer states the
' library compares with. Only the value the callers read is known.
Public Enum ECFStatus
    Fechada = 12
End Enum
