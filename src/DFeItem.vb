Imports Newtonsoft.Json

''' <summary>
''' Classe que representa o objeto retornado pela API.
''' Contem um arquivo XML de uma NF-e identificada como denegada, sem autorização, ou uma versão "procNFe" de uma NF-e autorizada, ou um evento pela NF-e.
''' </summary>
Public Class DFeItem

    ''' <summary>
    ''' Número Sequencial Único - Composto por um número sequencial não repetitivo, somente no forma SVRSNNNNNNNNNNNN (SVRS+12 dígitos), não podem ser utilizados dígitos que não sejam "numéricos", ou seja, não podem ser letras, caracteres especiais, nem virgula, ponto e traços.
    ''' </summary>
    ''' <returns>Inteiro de 64bits</returns>
    Public Property NSU As Long

    ''' <summary>
    ''' Chave de acesso da NF-e.
    ''' </summary>
    ''' <returns>String de 44 caracteres numericos (0 a 9).</returns>
    Public Property ChaveAcesso As String

    ''' <summary>
    ''' Tipo do Documento Fiscal.
    ''' </summary>
    ''' <returns>
    ''' NFe: NFe, 
    ''' NFeD: NFe, 
    ''' NFeE: NFe, 
    ''' NFeC: NFe, 
    ''' CTe: CTe, 
    ''' CTeE: CTe, 
    ''' CTeC: CTe, 
    ''' ProcCTe: CTe, 
    ''' ProcCTeE: CTe, 
    ''' ProcCTeC: CTe, 
    ''' NFSe: NFSe, 
    ''' NFSeC: NFSe
    ''' </returns>
    Public Property TipoDocumento As String

    ''' <summary>
    ''' Tipo do Evento.
    ''' <see cref="http://www.ajuda.nfe.fazenda.gov.br/portal/artigo.aspx?conteudo=28462">Códigos de Eventos da NF-e</see>
    ''' </summary>
    ''' <returns>String que representa o código de eventos. String de 6 dígitos numericos.</returns>
    Public Property TipoEvento As String

    ''' <summary>
    ''' Grupo de Arquivo XML convertido para string em Base64
    ''' </summary>
    ''' <returns>String com o conteúdo do XML em Base64</returns>
    <JsonProperty("arquivoXml")>
    Public Property ArquivoXml As String

    ''' <summary>
    ''' Data e Hora de geração do arquivo XML
    ''' </summary>
    ''' <returns>Data e Hora no formato "yyyy-MM-ddTHH:mm:ss.SSS"</returns>
    Public Property DataHoraGeracao As DateTime?

End Class
