' STUB: stand-in for the Infragistics report graphics (Infragistics.Documents.Reports.Graphics and .Utils), over PDFsharp.
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts

Namespace Infragistics.Documents.Reports.Graphics

    ''' <summary>
    ''' A font by family name, size in points and weight.
    ''' </summary>
    Public Class Font
        Public Sub New(font As System.Drawing.Font)
            Me.New(font.Name, font.SizeInPoints, font.Bold)
        End Sub

        Friend Sub New(name As String, size As Single, bold As Boolean)
            Me.Name = name
            Me.Size = size
            Me.Bold = bold
        End Sub

        Public Property Name As String
        Public Property Size As Single
        Public Property Bold As Boolean

        Friend Function ToXFont() As XFont
            ReportFonts.Use()
            Return New XFont(Name, Size, If(Bold, XFontStyleEx.Bold, XFontStyleEx.Regular))
        End Function
    End Class

    ''' <summary>
    ''' The colours the callers name.
    ''' </summary>
    Public NotInheritable Class Colors
        Public Shared ReadOnly Property Black As System.Drawing.Color = System.Drawing.Color.Black
    End Class

    ''' <summary>
    ''' A line colour and width (points).
    ''' </summary>
    Public Class Pen
        Private ReadOnly m_Color As System.Drawing.Color
        Private ReadOnly m_Width As Single

        Public Sub New(color As System.Drawing.Color)
            m_Color = color
            m_Width = 1
        End Sub

        Public Sub New(pen As System.Drawing.Pen)
            m_Color = pen.Color
            m_Width = pen.Width
        End Sub

        Friend Function ToXPen() As XPen
            Return New XPen(XColor.FromArgb(m_Color.ToArgb()), m_Width)
        End Function
    End Class

    ''' <summary>
    ''' A fill of one colour.
    ''' </summary>
    Public Class SolidColorBrush
        Private ReadOnly m_Color As System.Drawing.Color

        Public Sub New(brush As System.Drawing.SolidBrush)
            m_Color = brush.Color
        End Sub

        Friend Function ToXBrush() As XBrush
            Return New XSolidBrush(XColor.FromArgb(m_Color.ToArgb()))
        End Function
    End Class

    ''' <summary>
    ''' A point on the page, in points.
    ''' </summary>
    Public Structure Point
        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Single
        Public ReadOnly Property Y As Single
    End Structure

    ''' <summary>
    ''' A picture kept as PNG; Width and Height are its size in points at 96 pixels per inch.
    ''' </summary>
    Public Class Image
        Private ReadOnly m_Png As Byte()

        Public Sub New(image As System.Drawing.Image)
            Using stream As New MemoryStream()
                image.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                m_Png = stream.ToArray()
            End Using
            Width = image.Width * 0.75F
            Height = image.Height * 0.75F
        End Sub

        Public ReadOnly Property Width As Single
        Public ReadOnly Property Height As Single

        Friend Function ToXImage() As XImage
            Return XImage.FromStream(New MemoryStream(m_Png))
        End Function
    End Class

    ''' <summary>
    ''' Gives PDFsharp its font files: Arial from the Windows font folder where there is one, else DejaVu Sans
    ''' (Debian's fonts-dejavu-core). Every family asked for maps to that one sans face, bold or regular;
    ''' italic is simulated.
    ''' </summary>
    Friend NotInheritable Class ReportFonts
        Implements IFontResolver

        Private Shared ReadOnly s_Instance As New ReportFonts()

        ''' <summary>
        ''' Installs the resolver once, before PDFsharp's first font operation.
        ''' </summary>
        Shared Sub Use()
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = s_Instance
        End Sub

        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo(If(bold, "bold", "regular"), False, italic)
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Dim windows As String = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
            Dim candidates As String() = If(faceName = "bold",
                {Path.Combine(windows, "arialbd.ttf"), "/usr/share/fonts/truetype/dejavu/DejaVuSans-Bold.ttf"},
                {Path.Combine(windows, "arial.ttf"), "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"})
            For Each file As String In candidates
                If System.IO.File.Exists(file) Then Return System.IO.File.ReadAllBytes(file)
            Next
            Throw New FileNotFoundException("No font file for the PDF: " + String.Join(", ", candidates))
        End Function
    End Class

End Namespace

Namespace Infragistics.Documents.Reports.Utils

    ''' <summary>
    ''' Unit conversions from points (1/72 inch).
    ''' </summary>
    Public NotInheritable Class Converter
        Public Shared Function PointsToMillimeters(points As Single) As Single
            Return points * 25.4F / 72
        End Function

        ''' <summary>
        ''' Pixels at 96 per inch.
        ''' </summary>
        Public Shared Function PointsToPixels(points As Single) As Single
            Return points * 96 / 72
        End Function
    End Class

End Namespace
