' STUB: stand-in for the Infragistics report sections, pages, text and shapes (Infragistics.Documents.Reports.Report.*), drawn with PDFsharp.
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports PdfSharp.Pdf
Imports Infragistics.Documents.Reports.Report.Shapes
Imports Infragistics.Documents.Reports.Report.Text

Namespace Infragistics.Documents.Reports.Report.Section

    ''' <summary>
    ''' Pages of one size and margins (Letter, no margins, until set).
    ''' </summary>
    Public Interface ISection
        Property PageSize As PageSize
        Property PageMargins As Margins
        Function AddPage() As ISectionPage
        Function AddCanvas() As ICanvas
    End Interface

    ''' <summary>
    ''' One page: text, images and shapes, drawn in the order added, at points from the top-left margin.
    ''' </summary>
    Public Interface ISectionPage
        ReadOnly Property Shapes As IShapes
        Function AddText(x As Single, y As Single) As IText
        Sub AddImage(image As Graphics.Image, x As Single, y As Single)
    End Interface

    Friend Class ReportSection
        Implements ISection

        Private ReadOnly m_Pages As New List(Of SectionPage)

        Public Property PageSize As PageSize = PageSizes.Letter Implements ISection.PageSize
        Public Property PageMargins As Margins = New Margins(0, 0, 0, 0) Implements ISection.PageMargins

        Public Function AddPage() As ISectionPage Implements ISection.AddPage
            Dim page As New SectionPage()
            m_Pages.Add(page)
            Return page
        End Function

        Public Function AddCanvas() As ICanvas Implements ISection.AddCanvas
            Return New Canvas()
        End Function

        ''' <summary>
        ''' Adds a PDF page for each page of the section and draws its elements on it.
        ''' </summary>
        Friend Sub Render(document As PdfDocument)
            Dim area As New XSize(PageSize.Width - PageMargins.Left - PageMargins.Right, PageSize.Height - PageMargins.Top - PageMargins.Bottom)
            For Each page As SectionPage In m_Pages
                Dim pdfPage As PdfPage = document.AddPage()
                pdfPage.Width = XUnit.FromPoint(PageSize.Width)
                pdfPage.Height = XUnit.FromPoint(PageSize.Height)
                Using g As XGraphics = XGraphics.FromPdfPage(pdfPage)
                    g.TranslateTransform(PageMargins.Left, PageMargins.Top)
                    For Each element As PageElement In page.Elements
                        element.Draw(g, area)
                    Next
                End Using
            Next
        End Sub
    End Class

    Friend Class SectionPage
        Implements ISectionPage, IShapes

        Friend ReadOnly Elements As New List(Of PageElement)

        Public ReadOnly Property Shapes As IShapes Implements ISectionPage.Shapes
            Get
                Return Me
            End Get
        End Property

        Public Function AddText(x As Single, y As Single) As IText Implements ISectionPage.AddText
            Return Add(New TextElement With {.X = x, .Y = y})
        End Function

        Public Sub AddImage(image As Graphics.Image, x As Single, y As Single) Implements ISectionPage.AddImage
            Add(New ImageElement With {.Image = image, .X = x, .Y = y})
        End Sub

        Public Function AddRectangle() As IRectangle Implements IShapes.AddRectangle
            Return Add(New RectangleShape())
        End Function

        Public Function AddPolygon() As IPolygon Implements IShapes.AddPolygon
            Return Add(New PolygonShape())
        End Function

        Public Function AddLine() As ILine Implements IShapes.AddLine
            Return Add(New LineShape())
        End Function

        Private Function Add(Of T As PageElement)(element As T) As T
            Elements.Add(element)
            Return element
        End Function
    End Class

    Friend MustInherit Class PageElement
        ''' <summary>
        ''' Draws on the page; area is the page's size within its margins.
        ''' </summary>
        Friend MustOverride Sub Draw(g As XGraphics, area As XSize)
    End Class

    Friend Class TextElement
        Inherits PageElement
        Implements IText

        Private ReadOnly m_Content As New System.Text.StringBuilder()
        Public X, Y As Single
        Public ReadOnly Property Style As New TextStyle() Implements IText.Style
        Public Property Width As FixedWidth Implements IText.Width

        Public Sub AddContent(text As String) Implements IText.AddContent
            m_Content.Append(text)
        End Sub

        ''' <summary>
        ''' Lines break at line feeds and wrap within Width, else within the rest of the page.
        ''' </summary>
        Friend Overrides Sub Draw(g As XGraphics, area As XSize)
            Dim boxWidth As Double = If(Width Is Nothing, area.Width - X, Width.Value)
            Dim box As New XRect(X, Y, Math.Max(boxWidth, 1), Math.Max(area.Height - Y, 1))
            Dim formatter As New XTextFormatter(g)
            formatter.DrawString(m_Content.ToString(), Style.Font.ToXFont(), XBrushes.Black, box)
        End Sub
    End Class

    Friend Class ImageElement
        Inherits PageElement

        Public Image As Graphics.Image
        Public X, Y As Single

        Friend Overrides Sub Draw(g As XGraphics, area As XSize)
            g.DrawImage(Image.ToXImage(), X, Y, Image.Width, Image.Height)
        End Sub
    End Class

    Friend Class RectangleShape
        Inherits PageElement
        Implements IRectangle

        Public Property X As Single Implements IRectangle.X
        Public Property Y As Single Implements IRectangle.Y
        Public Property Width As Single Implements IRectangle.Width
        Public Property Height As Single Implements IRectangle.Height
        Public Property Brush As Graphics.SolidColorBrush Implements IRectangle.Brush

        Friend Overrides Sub Draw(g As XGraphics, area As XSize)
            If Brush IsNot Nothing Then g.DrawRectangle(Brush.ToXBrush(), X, Y, Width, Height)
        End Sub
    End Class

    Friend Class PolygonShape
        Inherits PageElement
        Implements IPolygon

        Public Property Pen As Graphics.Pen Implements IPolygon.Pen
        Public Property Points As Graphics.Point() Implements IPolygon.Points

        Friend Overrides Sub Draw(g As XGraphics, area As XSize)
            g.DrawPolygon(Pen.ToXPen(), Array.ConvertAll(Points, Function(p) New XPoint(p.X, p.Y)))
        End Sub
    End Class

    Friend Class LineShape
        Inherits PageElement
        Implements ILine

        Public Property X1 As Single Implements ILine.X1
        Public Property Y1 As Single Implements ILine.Y1
        Public Property X2 As Single Implements ILine.X2
        Public Property Y2 As Single Implements ILine.Y2
        Public Property Pen As Graphics.Pen Implements ILine.Pen

        Friend Overrides Sub Draw(g As XGraphics, area As XSize)
            g.DrawLine(Pen.ToXPen(), X1, Y1, X2, Y2)
        End Sub
    End Class

End Namespace

Namespace Infragistics.Documents.Reports.Report.Text

    ''' <summary>
    ''' A text block placed on a page; AddContent appends to it.
    ''' </summary>
    Public Interface IText
        ReadOnly Property Style As TextStyle
        Property Width As FixedWidth
        Sub AddContent(text As String)
    End Interface

    ''' <summary>
    ''' A text's font, Arial 8 pt regular until changed.
    ''' </summary>
    Public Class TextStyle
        Public ReadOnly Property Font As New Graphics.Font("Arial", 8, False)
    End Class

End Namespace

Namespace Infragistics.Documents.Reports.Report.Shapes

    ''' <summary>
    ''' Adds shapes to a page.
    ''' </summary>
    Public Interface IShapes
        Function AddRectangle() As IRectangle
        Function AddPolygon() As IPolygon
        Function AddLine() As ILine
    End Interface

    ''' <summary>
    ''' A rectangle filled with Brush.
    ''' </summary>
    Public Interface IRectangle
        Property X As Single
        Property Y As Single
        Property Width As Single
        Property Height As Single
        Property Brush As Graphics.SolidColorBrush
    End Interface

    ''' <summary>
    ''' A closed outline through Points, drawn with Pen.
    ''' </summary>
    Public Interface IPolygon
        Property Pen As Graphics.Pen
        Property Points As Graphics.Point()
    End Interface

    Public Interface ILine
        Property X1 As Single
        Property Y1 As Single
        Property X2 As Single
        Property Y2 As Single
        Property Pen As Graphics.Pen
    End Interface

End Namespace
