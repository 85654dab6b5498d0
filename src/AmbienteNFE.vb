''' <summary>
''' Environment codes for NF-e: 1 for production and 2 for homologation.
''' </summary>
Public Enum AmbienteNFE As Integer
    Producao = 1
    Homologacao = 2
End Enum
