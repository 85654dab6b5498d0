''' <summary>
''' Two builder contracts for PDF output. The first assembles a label step by step from the access
''' key, protocol, title, issuer with an optional logo, recipient and items, and returns the result
''' from Build. The second lays out header, body and footer elements around a main table.
''' </summary>
Public Interface IDanfeEtiquetaBuilder
    Sub AddChaveDeAcesso(chave As String)
    Sub AddProtocolo(tipoNF As String, numeroNF As String, serieNF As String, protocolo As String, protDataHora As String)
    Sub AddTitulo()
    Sub AddEmitente(usarLogo As Boolean, logo As iTextSharp.text.Image, emitente As DadosEmitenteNFE)
    Sub AddDestinatario(reduzido As Boolean, itens As Boolean, destinatario As DadosDestinatarioNFE, valorTotal As Double)
    Sub AddItens()
    Function Build() As Etiqueta
End Interface

''' <summary>
''' Page width, height and margins are read-only, while the Main table can be replaced by the
''' caller.
''' </summary>
Public Interface IDranolixPDF
    Sub AddCabecalho(header As iTextSharp.text.IElement)
    Sub AddCorpo(body As iTextSharp.text.IElement)
    Sub AddRodape(footer As iTextSharp.text.IElement)
    Property Main As iTextSharp.text.pdf.PdfPTable
    ReadOnly Property Largura As Single
    ReadOnly Property Altura As Single
    ReadOnly Property MargemHorizontal As Single
    ReadOnly Property MargemVertical As Single
End Interface
