' Holds the state passed between steps that write a report section: the target section, the page
' currently being filled, and whether more pages follow. It also lazily supplies a fallback canvas
' that uses an 8-point Arial font.
Imports System.Drawing
Public Class PDFGeneratingArgs
    Sub New(ByVal sel As Infragistics.Documents.Reports.Report.Section.ISection)
        m_ISelection = sel
    End Sub
    Public ReadOnly Property DefaultCanvas() As Infragistics.Documents.Reports.Report.ICanvas
        Get
            ' The canvas is created on first access and cached. It belongs to a new standalone
            ' Report, not to the section passed to the constructor.
            If m_Canvas Is Nothing Then
                Dim report As New Infragistics.Documents.Reports.Report.Report
                m_Canvas = report.AddSection.AddCanvas
                m_Canvas.Font = New Infragistics.Documents.Reports.Graphics.Font(DefaultPrintingFont)
            End If
            Return m_Canvas
        End Get
    End Property
    Private m_Canvas As Infragistics.Documents.Reports.Report.ICanvas
    Public ReadOnly Property ISelection() As Infragistics.Documents.Reports.Report.Section.ISection
        Get
            Return m_ISelection
        End Get
    End Property
    Public Property CurrentPage() As Infragistics.Documents.Reports.Report.Section.ISectionPage
        Get
            Return m_ISectionPage
        End Get
        Set(ByVal value As Infragistics.Documents.Reports.Report.Section.ISectionPage)
            m_ISectionPage = value
        End Set
    End Property
    Public Property HasMorePages() As Boolean
        Get
            Return m_HasMorePages
        End Get
        Set(ByVal value As Boolean)
            m_HasMorePages = value
        End Set
    End Property
#Region "private properties"
    Private m_ISectionPage As Infragistics.Documents.Reports.Report.Section.ISectionPage
    ''' <summary>
    ''' Starts as False; callers set it to ask for another page.
    ''' </summary>
    Private m_HasMorePages As Boolean = False
    Private m_ISelection As Infragistics.Documents.Reports.Report.Section.ISection
#End Region
#Region "Default Printing Setting"
    ''' <summary>
    ''' Declared without a type, so it is an Object. It is created by the field initializer, before
    ''' any DefaultCanvas call can read it.
    ''' </summary>
    Private DefaultPrintingFont = New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)
#End Region
End Class
