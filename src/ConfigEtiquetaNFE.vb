' Holds the NF-e label printing switches, plus the iTextSharp logo and barcode images to place on
' the label.
Imports iTextSharp.text

Public Class ConfigEtiquetaNFE
    Public Property ImprimirNomeFantasia As Boolean
    Public Property ImprimirMeiaFolha As Boolean
    Public Property ImprimirDestinatarioReduzido As Boolean
    Public Property ImprimirItens As Boolean
    Public Property UsarLogo As Boolean
    Public Property Logo As Image
    Public Property Barra As Image
End Class
