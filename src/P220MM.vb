' Lays out label sheets for PDF output with iTextSharp. The base class holds the page size and
' margins, and each subclass sets an element width and wraps the body given to AddCorpo in a
' table, Main. Callers read Main after AddCorpo, and each call replaces it. The header and footer
' hooks do nothing unless overridden.
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Public MustInherit Class Etiqueta
    Implements IDranolixPDF

    Private _margemHorizontal As Single
    Private _margemVertical As Single

    Public MustOverride Sub AddCorpo(body As IElement) Implements IDranolixPDF.AddCorpo

    Public Property MargemHorizontal As Single Implements IDranolixPDF.MargemHorizontal
        Get
            Return _margemHorizontal
        End Get
        Protected Set(value As Single)
            _margemHorizontal = value
        End Set
    End Property

    Public Property MargemVertical As Single Implements IDranolixPDF.MargemVertical
        Get
            Return _margemVertical
        End Get
        Protected Set(value As Single)
            _margemVertical = value
        End Set
    End Property

    Public Property Largura As Single Implements IDranolixPDF.Largura
    Public Property Altura As Single Implements IDranolixPDF.Altura
    Public Property LarguraMaximaElemento As Single
    ''' <summary>
    ''' Elementos finais
    ''' </summary>
    Public Property Main As PdfPTable Implements IDranolixPDF.Main


    ''' <summary>
    ''' Width and height are taken as points, while both margins arrive in millimeters and are
    ''' converted; the first margin argument becomes MargemVertical and the second MargemHorizontal.
    ''' </summary>
    Public Sub New(byLargura As Single, byAltura As Single, byMargemX As Single, byMargemY As Single)
        Me.Largura = byLargura
        Me.Altura = byAltura
        Me.MargemVertical = Utilities.MillimetersToPoints(byMargemX)
        Me.MargemHorizontal = Utilities.MillimetersToPoints(byMargemY)
    End Sub

    Public Overridable Sub AddCabecalho(header As IElement) Implements IDranolixPDF.AddCabecalho

    End Sub
    Public Overridable Sub AddRodape(footer As IElement) Implements IDranolixPDF.AddRodape

    End Sub
End Class
''' <summary>
''' Qualquer item da A6
''' </summary>
Public Class EtiquetaA6
    Inherits Etiqueta
    Public Sub New()
        MyBase.New(PageSize.A6.Width, PageSize.A6.Height, 5, 6)
        ' A6 is 297 points wide and a 6 mm margin is about 17.0 points, so an element may be about
        ' 297 - 34.0 = 263.0 points wide.
        Me.LarguraMaximaElemento = Largura - MargemHorizontal * 2
    End Sub

    ''' <summary>
    ''' One label per sheet: the body fills the single cell, as wide as the area inside the margins.
    ''' </summary>
    Public Overrides Sub AddCorpo(body As IElement)
        Main = New PdfPTable(1)
        Main.TotalWidth = LarguraMaximaElemento
        Main.DefaultCell.Border = 0
        Main.LockedWidth = True

        Dim oCelulaEtiqueta As New PdfPCell()
        oCelulaEtiqueta.Border = Rectangle.NO_BORDER
        oCelulaEtiqueta.Padding = 0
        oCelulaEtiqueta.AddElement(body)
        Main.AddCell(oCelulaEtiqueta)
    End Sub
End Class
Public Class EtiquetaMeiaFolhaRetratoA4
    Inherits Etiqueta

    Public Sub New()
        ' Height and width are swapped, giving an 842 by 595 point landscape sheet; with an 8 mm
        ' margin of about 22.7 points, each half allows about 421 - 45.4 = 375.6 points.
        MyBase.New(PageSize.A4.Height, PageSize.A4.Width, 6, 8)
        LarguraMaximaElemento = Largura / 2 - MargemHorizontal * 2
    End Sub

    Public Overrides Sub AddCorpo(body As IElement)
        Main = New PdfPTable(2)
        ' The area inside the margins; the whole sheet width would run past the right margin.
        Main.TotalWidth = Largura - MargemHorizontal * 2
        Main.DefaultCell.Border = 0
        Main.LockedWidth = True

        Dim oCelulaEtiqueta As New PdfPCell()
        oCelulaEtiqueta.Border = Rectangle.LEFT_BORDER
        oCelulaEtiqueta.AddElement(body)
        oCelulaEtiqueta.PaddingLeft = 10
        Main.AddCell(oCelulaEtiqueta)
        ' The same cell fills both columns, so the body prints twice side by side, each copy with
        ' a left rule and 10 points of padding.
        Main.AddCell(oCelulaEtiqueta)
    End Sub
End Class
