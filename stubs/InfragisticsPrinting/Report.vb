' STUB: stand-in for the Infragistics report writer (Infragistics.Documents.Reports.Report), publishing through PDFsharp.
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace Infragistics.Documents.Reports.Report

    Public Enum FileFormat
        PDF
    End Enum

    ''' <summary>
    ''' A report of sections, each of pages; Publish writes every page to a PDF file.
    ''' </summary>
    Public Class Report
        Private ReadOnly m_Sections As New List(Of Section.ReportSection)

        Public Function AddSection() As Section.ISection
            Dim section As New Section.ReportSection()
            m_Sections.Add(section)
            Return section
        End Function

        Public Sub Publish(fileName As String, format As FileFormat)
            Using document As New PdfDocument()
                For Each section As Section.ReportSection In m_Sections
                    section.Render(document)
                Next
                If document.PageCount = 0 Then document.AddPage()
                document.Save(fileName)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' A page size in points.
    ''' </summary>
    Public Class PageSize
        Public Sub New(width As Single, height As Single)
            Me.Width = width
            Me.Height = height
        End Sub

        Public ReadOnly Property Width As Single
        Public ReadOnly Property Height As Single
    End Class

    Public NotInheritable Class PageSizes
        ''' <summary>8.5 x 11 inches.</summary>
        Public Shared ReadOnly Property Letter As New PageSize(612, 792)
    End Class

    ''' <summary>
    ''' Page margins in points; a page's drawing coordinates start at its top-left margin.
    ''' </summary>
    Public Class Margins
        Public Sub New(left As Single, top As Single, right As Single, bottom As Single)
            Me.Left = left
            Me.Top = top
            Me.Right = right
            Me.Bottom = bottom
        End Sub

        Public ReadOnly Property Left As Single
        Public ReadOnly Property Top As Single
        Public ReadOnly Property Right As Single
        Public ReadOnly Property Bottom As Single
    End Class

    Public Class PageMargins
        Inherits Margins

        Private Sub New(all As Single)
            MyBase.New(all, all, all, all)
        End Sub

        ''' <summary>Half an inch on every side.</summary>
        Public Shared ReadOnly Property Narrow As New PageMargins(36)
    End Class

    ''' <summary>
    ''' A text width in points; the text wraps within it.
    ''' </summary>
    Public Class FixedWidth
        Public Sub New(value As Single)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Single
    End Class

    ''' <summary>
    ''' A drawing surface; here it measures text in its font.
    ''' </summary>
    Public Interface ICanvas
        Property Font As Graphics.Font
        Function GetStringWidth(text As String) As Single
    End Interface

    Friend Class Canvas
        Implements ICanvas

        Public Property Font As Graphics.Font = New Graphics.Font("Arial", 8, False) Implements ICanvas.Font

        ''' <summary>
        ''' The width of the text in points.
        ''' </summary>
        Public Function GetStringWidth(text As String) As Single Implements ICanvas.GetStringWidth
            Dim font As XFont = Me.Font.ToXFont()
            Using measure As XGraphics = XGraphics.CreateMeasureContext(New XSize(1000, 1000), XGraphicsUnit.Point, XPageDirection.Downwards)
                Return CSng(measure.MeasureString(text, font).Width)
            End Using
        End Function
    End Class

End Namespace
