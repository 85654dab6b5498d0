''' <summary>
''' Holds three values (a Nome string and the Decimal amounts Valor and Troco) as plain read-write
''' properties over private fields, storing whatever is assigned with no checks or derived values.
''' </summary>
Public Class PDFNFCeCondicaoPgto

    Private _Nome As String
    Private _Valor As Decimal
    Private _Troco As Decimal

    ''' <summary>
    ''' Troco is stored on its own and is never calculated from Valor, so callers must set it
    ''' themselves.
    ''' </summary>
    Public Property Troco As Decimal
        Get
            Return _Troco
        End Get
        Set(value As Decimal)
            _Troco = value
        End Set
    End Property

    Public Property Valor As Decimal
        Get
            Return _Valor
        End Get
        Set(value As Decimal)
            _Valor = value
        End Set
    End Property

    Public Property Nome As String
        Get
            Return _Nome
        End Get
        Set(value As String)
            _Nome = value
        End Set
    End Property

End Class
