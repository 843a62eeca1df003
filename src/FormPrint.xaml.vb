' Collects the case and database tables picked with the dialog's check boxes and sends them to one
' of three outputs: a print preview drawn with GDI+ on an Infragistics print document, a PDF
' report built with Infragistics Documents, or a text file. Each path fills a DataSet in the same
' fixed order: case objects, databases, messages, then per-scenario results. Each table is then
' paged. GetTotalPageCount estimates horizontal and vertical page counts, a header routine and a
' row routine draw one page from InitialColumnIndex and InitialRowIndex, and OnePagePrintFinished
' moves those indices to the next page. The page-size and margin fields must be set by
' InitializePrintingConstants or InitializePDFConstants before pages are counted. Check box
' choices are saved as captions on closing and restored on construction.
Imports FlarenetFramework
Imports FnetUtilities
Imports FnetResources
Imports FlarenetFramework.Common

Imports System.Drawing
Imports System.Drawing.Design
Imports System.Globalization
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Forms

Imports Infragistics.Win.Printing

''' <summary>
''' The preview and PDF paths share one set of paging fields (page indices, start row and column,
''' page counts, margins), so one output must finish before another starts on the same instance.
''' </summary>
Public Class FormPrint
    Inherits DialogBase

    ''' <summary>
    ''' Replaced with a new instance whenever the user confirms page setup, so its
    ''' PageSetupDialogDisplaying handler is attached again each time the field is reassigned.
    ''' </summary>
    Friend WithEvents UltraPrintPreviewDialog1 As UltraPrintPreviewDialog
    Friend WithEvents UltraPrintDocument1 As UltraPrintDocument
    ''' <summary>
    ''' Despite its name this is a plain printer-selection dialog, shown by the Setup button to
    ''' choose the printer for the preview.
    ''' </summary>
    Friend WithEvents DotNetPrintPreviewDialog1 As System.Windows.Forms.PrintDialog

    ''' <summary>
    ''' Builds the print objects and restores the last saved check box state. The phase-property
    ''' boxes are enabled only when the ViewPhaseProperties preference is on.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' The compositions, composition-type and physical-properties boxes are enabled or disabled
        ' together. Their saved values are still restored below and still read by the output
        ' routines when disabled.
        If FlarenetApplication.Instance.GetPreferences().ViewPhaseProperties Then
            Me.FlarenetEditBoxCompositions.IsEnabled = True
            Me.FlarenetEditBoxCompositionType.IsEnabled = True
            Me.FlarenetEditBoxPhysicalProperties.IsEnabled = True
        Else
            Me.FlarenetEditBoxCompositions.IsEnabled = False
            Me.FlarenetEditBoxCompositionType.IsEnabled = False
            Me.FlarenetEditBoxPhysicalProperties.IsEnabled = False
        End If
        UltraPrintPreviewDialog1 = New UltraPrintPreviewDialog()
        ' Routes the preview's page-setup button through ResetPageOrietation, which cancels the
        ' built-in dialog and rebuilds the preview itself.
        AddHandler UltraPrintPreviewDialog1.PageSetupDialogDisplaying, AddressOf ResetPageOrietation
        UltraPrintDocument1 = New UltraPrintDocument()
        DotNetPrintPreviewDialog1 = New System.Windows.Forms.PrintDialog()
        ' Runs after the print objects exist. The composition-type step in InitializePrintOptions
        ' reads that box's DataSource, so it restores a value only if the two-entry list is
        ' already bound at this point.
        InitializePrintOptions()

    End Sub

    ''' <summary>
    ''' Saved options are a list of captions. A box is switched on when its caption is present, and
    ''' boxes whose captions are absent keep the value set by the designer, since nothing is
    ''' switched off. A Nothing list leaves every box untouched.
    ''' </summary>
    Private Sub InitializePrintOptions()
        Dim options As List(Of String) = FlarenetApplication.Instance.GetPrintOptions()
        If options IsNot Nothing Then
            If options.Contains(FlarenetEditBoxComponent.Caption) Then
                FlarenetEditBoxComponent.Value = True
            End If
            If options.Contains(FlarenetEditBoxScenario.Caption) Then
                FlarenetEditBoxScenario.Value = True
            End If
            If options.Contains(FlarenetEditBoxPipe.Caption) Then
                FlarenetEditBoxPipe.Value = True
            End If
            If options.Contains(FlarenetEditBoxFitting.Caption) Then
                FlarenetEditBoxFitting.Value = True
            End If
            If options.Contains(FlarenetEditBoxSource.Caption) Then
                FlarenetEditBoxSource.Value = True
            End If
            If options.Contains(FlarenetEditBoxNode.Caption) Then
                FlarenetEditBoxNode.Value = True
            End If
            If options.Contains(FlarenetEditBoxMessages.Caption) Then
                FlarenetEditBoxMessages.Value = True
            End If
            If options.Contains(FlarenetEditBoxPressureFlowSummary.Caption) Then
                FlarenetEditBoxPressureFlowSummary.Value = True
            End If
            If options.Contains(FlarenetEditBoxCompositions.Caption) Then
                FlarenetEditBoxCompositions.Value = True
            End If
            If options.Contains(FlarenetEditBoxPhysicalProperties.Caption) Then
                FlarenetEditBoxPhysicalProperties.Value = True
            End If
            If options.Contains(FlarenetEditBoxComponentDatabase.Caption) Then
                FlarenetEditBoxComponentDatabase.Value = True
            End If
            If options.Contains(FlarenetEditBoxPipeFittingDatabase.Caption) Then
                FlarenetEditBoxPipeFittingDatabase.Value = True
            End If
            If options.Contains(FlarenetEditBoxPipeScheduleDatabase.Caption) Then
                FlarenetEditBoxPipeScheduleDatabase.Value = True
            End If
            If options.Contains(FlarenetEditBoxAllScenarios.Caption) Then
                FlarenetEditBoxAllScenarios.Value = True
            End If
            ' The composition type is saved by display text rather than value and is restored only
            ' when the box holds exactly two entries. The first entry is tested first, so if both
            ' texts were saved the box gets 0. If only the second entry's text is found, the Value
            ' becomes 1.
            Dim selections As IList(Of TextValuePair) = DirectCast(FlarenetEditBoxCompositionType.DataSource, IList(Of TextValuePair))
            If selections IsNot Nothing Then
                If selections.Count = 2 Then
                    If options.Contains(selections(0).Text) Then
                        FlarenetEditBoxCompositionType.Value = 0
                    ElseIf options.Contains(selections(1).Text) Then
                        FlarenetEditBoxCompositionType.Value = 1

                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Takes margins and paper size from the print document's default page settings, which
    ''' System.Drawing.Printing reports in hundredths of an inch. It then derives the content area
    ''' and the fixed heights used by paging. With no installed printer it returns at once, and
    ''' every field keeps its previous value (zero on first use).
    ''' </summary>
    Private Sub InitializePrintingConstants()
        '*******************************************************************************
        'Now Thses Constants are defined in mm(800 dpi)
        'the real printer unit is hundredths of an inch(or 254 "dpi"). When 
        ' a page-related function, such as PageUnit,  is not set when the 
        ' output devices to which the PrintDocument will be sent is the printer, 
        'then the "PageUnit*Printer unit (the conversion ratio is 3.937007874015748)
        'otherwise:
        'the PageUnit*External printer unit (the conversion ratio is 8 )
        '*******************************************************************************
        If Not PrinterSettings.InstalledPrinters.Count > 0 Then Return
        ' The margins are halved so more of the sheet is usable. For example, default 100 margins
        ' (one inch) become 50, so a portrait Letter sheet of 850 wide gives PageContentWidth 850
        ' - 50 - 50 = 750.
        TopMargin = UltraPrintDocument1.DefaultPageSettings.Margins.Top
        BottomMargin = UltraPrintDocument1.DefaultPageSettings.Margins.Bottom
        LeftMargin = UltraPrintDocument1.DefaultPageSettings.Margins.Left
        RightMargin = UltraPrintDocument1.DefaultPageSettings.Margins.Right
        TopMargin /= 2
        LeftMargin /= 2
        RightMargin /= 2
        BottomMargin /= 2
        ' PaperSize is always reported in portrait terms, so in landscape its width and height are
        ' swapped to give the page's actual drawing width and height.
        If UltraPrintDocument1.DefaultPageSettings.Landscape Then
            TotalPageHeight = UltraPrintDocument1.DefaultPageSettings.PaperSize.Width
            TotalPageWidth = UltraPrintDocument1.DefaultPageSettings.PaperSize.Height
        Else
            TotalPageHeight = UltraPrintDocument1.DefaultPageSettings.PaperSize.Height
            TotalPageWidth = UltraPrintDocument1.DefaultPageSettings.PaperSize.Width
        End If
        PageContentWidth = TotalPageWidth - LeftMargin - RightMargin
        PageContentHeight = TotalPageHeight - TopMargin - BottomMargin
        ' One 8 point Arial font is shared by the GDI drawing, the row-height calculation and the
        ' text measuring in this class.
        retrieveData.DefaultPrintingFont = New Font("Arial", 8, System.Drawing.FontStyle.Regular, GraphicsUnit.Point)
        ' Each text line's height is 8 × 0.72 = 5.76 plus VerticalCellLeeway, truncated by CInt.
        ' Every row, header and footer height below is a multiple of this value.
        retrieveData.DefaultRowHeight = CInt(retrieveData.DefaultPrintingFont.Size * 0.72 + retrieveData.VerticalCellLeeway)
        DefaultCellformat.Trimming = StringTrimming.EllipsisCharacter
        ' With the header preference on, the page header reserves 11 rows, because the title block
        ' is drawn on row offsets 0 through 10. Without it, one row holds only the table title.
        If FlarenetApplication.Instance.GetPreferences().PrintHeader Then
            DefaultPageHeaderHeight = retrieveData.DefaultRowHeight * 11
        Else
            DefaultPageHeaderHeight = retrieveData.DefaultRowHeight
        End If
        'hard-code the size of the height of the grid header -3 liness higher
        DefaultGridHeaderHeight = retrieveData.DefaultRowHeight * 3


        'hard-code the size of the height of the page bottom -3 lines higher
        DefaultPageBottomHeight = retrieveData.DefaultRowHeight * 3


    End Sub

    ''' <summary>
    ''' Sets the same fields as InitializePrintingConstants, but for a fixed Letter page with the
    ''' library's Narrow margins rather than the selected printer. Points are converted to
    ''' millimetres and then × 100 / 25.4 to hundredths of an inch. For an 8.5 × 11 inch Letter page
    ''' this gives 850 × 1100. Only the orientation is still taken from the print document.
    ''' </summary>
    Private Sub InitializePDFConstants()
        '*******************************************************************************
        'Same definition
        '*******************************************************************************
        Dim defaultMargins As Infragistics.Documents.Reports.Report.PageMargins = Infragistics.Documents.Reports.Report.PageMargins.Narrow
        Dim letter As Infragistics.Documents.Reports.Report.PageSize = Infragistics.Documents.Reports.Report.PageSizes.Letter
        TopMargin = CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToPixels(defaultMargins.Top))
        BottomMargin = CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToMillimeters(defaultMargins.Bottom) * 100 / 25.4)
        LeftMargin = CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToMillimeters(defaultMargins.Left) * 100 / 25.4)
        RightMargin = CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToMillimeters(defaultMargins.Right) * 100 / 25.4)
        ' The top margin is forced to 0, and left and right are halved, while the bottom margin
        ' keeps its converted value.
        TopMargin = 0
        LeftMargin /= 2
        RightMargin /= 2
        If UltraPrintDocument1.DefaultPageSettings.Landscape Then
            TotalPageHeight = CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToMillimeters(letter.Width) * 100 / 25.4)
            TotalPageWidth = CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToMillimeters(letter.Height) * 100 / 25.4)
        Else
            TotalPageHeight = CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToMillimeters(letter.Height) * 100 / 25.4)
            TotalPageWidth = CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToMillimeters(letter.Width) * 100 / 25.4)
        End If
        ' The content area is what remains after the margins, so it is computed after all four
        ' margins and both page dimensions have been set.
        PageContentWidth = TotalPageWidth - LeftMargin - RightMargin
        PageContentHeight = TotalPageHeight - TopMargin - BottomMargin
        retrieveData.DefaultPrintingFont = New Font("Arial", 8, System.Drawing.FontStyle.Regular, GraphicsUnit.Point)
        retrieveData.DefaultRowHeight = CInt(retrieveData.DefaultPrintingFont.Size * 0.72 + retrieveData.VerticalCellLeeway)
        DefaultCellformat.Trimming = StringTrimming.EllipsisCharacter
        If FlarenetApplication.Instance.GetPreferences().PrintHeader Then
            DefaultPageHeaderHeight = retrieveData.DefaultRowHeight * 11
        Else
            DefaultPageHeaderHeight = retrieveData.DefaultRowHeight
        End If
        'hard-code the size of the height of the grid header -3 liness higher
        DefaultGridHeaderHeight = retrieveData.DefaultRowHeight * 3


        'hard-code the size of the height of the page bottom -3 lines higher
        DefaultPageBottomHeight = retrieveData.DefaultRowHeight * 3


    End Sub

    ''' <summary>
    ''' Previews a single database table set chosen by name: "PipeFitting", "PipeSchedule" or
    ''' "Component". Any other name leaves the DataSet empty with a count of 0, and the first
    ''' PrintPage then ends the document. The schedule case adds two tables, so it adds 2 to the
    ''' count. The count must equal the number of tables, because DrawPage compares it with the
    ''' running table index.
    ''' </summary>
    Public Sub PrintDatabase(ByVal databaseName As String)
        PrintingObjectTotalData = New DataSet()
        PrintingObjectTypeCount = 0
        Dim dataSet As DataSet
        Select Case databaseName
            Case "PipeFitting"
                PrintingObjectTypeCount += 1
                PrintingObjectTotalData.Tables.Add(retrieveData.GetDbFittingDataTable(DataServices.FittingsDataService.GetFittingTable()))
            Case "PipeSchedule"
                PrintingObjectTypeCount += 2
                dataSet = retrieveData.GetDbScheduleDataSet(DataServices.PipeDataService.GetScheduleDataset())
                ConvertToDisplayUnit(dataSet)
                PrintingObjectTotalData.Tables.Add(dataSet.Tables(0).DeepClone())
                PrintingObjectTotalData.Tables.Add(dataSet.Tables(1).DeepClone())
            Case "Component"
                PrintingObjectTypeCount += 1
                PrintingObjectTotalData.Tables.Add(retrieveData.GetDbComponentDataTable(DataServices.ComponentDataService.GetComponentTable(), DataServices.ComponentDataService.GetPropertyTable(), DataServices.ComponentDataService.GetPropertyValueTable()))
        End Select
        InitializePrintingConstants()
        UltraPrintPreviewDialog1.Document = UltraPrintDocument1
        UltraPrintPreviewDialog1.ShowDialog()
    End Sub

    ''' <summary>
    ''' True for either of the two British unit settings. Every other unit setting counts as metric.
    ''' </summary>
    Private Function isBritish(unit As en_Units) As Boolean

        If unit = en_Units.BritishStandard Or unit = en_Units.British Then
            Return True

        Else
            Return False

        End If
    End Function

    ''' <summary>
    ''' Converts the schedule tables in place only when the preferred units are British. Otherwise
    ''' the stored values are left unchanged.
    ''' </summary>
    Private Sub ConvertToDisplayUnit(ByRef scheduleSet As DataSet)

        Dim unit As en_Units = FlarenetApplication.Instance.GetPreferences().Units
        If isBritish(unit) Then
            ConvertMetric2BritishUnit(scheduleSet)

        End If

    End Sub

    ''' <summary>
    ''' Rewrites columns 2 and 3 of the first two tables from millimetres to inches, rounded to two
    ''' decimals by formatting and parsing back. For example, 114.3 mm × 0.0393700787 = 4.4999 gives
    ''' "4.50" and then 4.5. Each of those cells must hold a number, because a DBNull cell prints as
    ''' an empty string, which Double.Parse rejects.
    ''' </summary>
    Private Sub ConvertMetric2BritishUnit(ByRef scheduleSet As DataSet)
        Dim value As Double
        Dim curTable As DataTable
        For i As Integer = 0 To 1
            curTable = scheduleSet.Tables(i)
            For Each row As DataRow In curTable.Rows
                For j As Integer = 2 To 3
                    value = CDbl(String.Format("{0:f2}", Double.Parse(row.Item(j).ToString()) * mm2inch()))
                    row.Item(j) = value
                Next
            Next
        Next

    End Sub
    ''' <summary>
    ''' 1 / 25.4, the number of inches in one millimetre.
    ''' </summary>
    Private Function mm2inch() As Double
        Return 0.03937007874015748
    End Function

    ''' <summary>
    ''' Opens the printer dialog pre-loaded with the shared Printer settings, so it shows the last
    ''' choice. Only on OK is the choice copied to both the print document and the shared Printer.
    ''' Printer is Shared, so the choice carries over to later instances of this form.
    ''' </summary>
    Private Sub UltraButtonSetup_Click(sender As Object, e As System.EventArgs) Handles UltraButtonSetup.Click
        DotNetPrintPreviewDialog1.AllowSomePages = False
        DotNetPrintPreviewDialog1.ShowHelp = True
        DotNetPrintPreviewDialog1.AllowCurrentPage = True
        'reset system printer
        DotNetPrintPreviewDialog1.PrinterSettings = Printer.PrinterSettings
        If DotNetPrintPreviewDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            UltraPrintDocument1.PrinterSettings = DotNetPrintPreviewDialog1.PrinterSettings
            Printer.PrinterSettings = DotNetPrintPreviewDialog1.PrinterSettings
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole table set from the current check boxes each time and clears the earlier
    ''' validation tables. After each addition PrintingObjectTypeCount must equal the number of
    ''' tables, since DrawPage stops when the table index reaches that count. Tables already held by
    ''' another DataSet go through DeepClone before Add, because a DataTable can belong to only one
    ''' DataSet at a time.
    ''' </summary>
    Private Sub UltraButtonPrintPreview_Click(sender As Object, e As EventArgs) Handles UltraButtonPrintPreview.Click
        UltraPrintDocument1.PrinterSettings = Printer.PrinterSettings
        PrintingObjectTotalData = New DataSet()
        DataValidationResult.Reset()
        PrintingObjectTypeCount = 0
        If Me.FlarenetEditBoxPipe.Value.Equals(True) Then
            PrintingObjectTypeCount += 1
            PrintingObjectTotalData.Tables.Add(retrieveData.GetPipeDataTable())
        End If
        If Me.FlarenetEditBoxNode.Value.Equals(True) Then
            PrintingObjectTypeCount += 1
            PrintingObjectTotalData.Tables.Add(retrieveData.GetNodeDataTable())
        End If
        If Me.FlarenetEditBoxComponent.Value.Equals(True) Then
            PrintingObjectTypeCount += 1
            PrintingObjectTotalData.Tables.Add(retrieveData.GetComponentDataTable())
        End If
        If Me.FlarenetEditBoxScenario.Value.Equals(True) Then
            PrintingObjectTypeCount += 1
            PrintingObjectTotalData.Tables.Add(retrieveData.GetScenarioDataTable())
        End If
        If Me.FlarenetEditBoxFitting.Value.Equals(True) Then
            PrintingObjectTypeCount += 1
            PrintingObjectTotalData.Tables.Add(retrieveData.GetFittingDataTable())
        End If
        If Me.FlarenetEditBoxPipeFittingDatabase.Value.Equals(True) Then
            PrintingObjectTypeCount += 1
            PrintingObjectTotalData.Tables.Add(retrieveData.GetDbFittingDataTable(DataServices.FittingsDataService.GetFittingTable()))
        End If
        Dim dataSet As DataSet
        If Me.FlarenetEditBoxPipeScheduleDatabase.Value.Equals(True) Then
            ' The pipe schedule data set contributes two tables, both converted to display units
            ' before cloning, so the count grows by 2.
            PrintingObjectTypeCount += 2
            dataSet = retrieveData.GetDbScheduleDataSet(DataServices.PipeDataService.GetScheduleDataset())
            ConvertToDisplayUnit(dataSet)
            PrintingObjectTotalData.Tables.Add(dataSet.Tables(0).DeepClone())
            PrintingObjectTotalData.Tables.Add(dataSet.Tables(1).DeepClone())
        End If
        If Me.FlarenetEditBoxComponentDatabase.Value.Equals(True) Then
            PrintingObjectTypeCount += 1
            PrintingObjectTotalData.Tables.Add(retrieveData.GetDbComponentDataTable(DataServices.ComponentDataService.GetComponentTable(), DataServices.ComponentDataService.GetPropertyTable(), DataServices.ComponentDataService.GetPropertyValueTable()))
        End If
        If FlarenetEditBoxMessages.Value.Equals(True) Then
            ' The message data set contributes five tables, added in index order, so the count
            ' grows by 5.
            PrintingObjectTypeCount += 5
            Dim messageData As DataSet = retrieveData.GetMessageDataSet()
            PrintingObjectTotalData.Tables.Add(messageData.Tables(0).DeepClone())
            PrintingObjectTotalData.Tables.Add(messageData.Tables(1).DeepClone())
            PrintingObjectTotalData.Tables.Add(messageData.Tables(2).DeepClone())
            PrintingObjectTotalData.Tables.Add(messageData.Tables(3).DeepClone())
            PrintingObjectTotalData.Tables.Add(messageData.Tables(4).DeepClone())
        End If
        If FlarenetEditBoxAllScenarios.Value.Equals(True) Then
            ' For each scenario index i, that scenario's tables are appended in the order source,
            ' result, composition, properties. Tables are therefore grouped by scenario, not by
            ' kind. Each all-scenarios data set is fetched again on every pass, and table i must
            ' exist in it for each scenario.
            For i As Integer = 0 To FlarenetApplication.Instance.GetScenarios().Count - 1
                If FlarenetEditBoxSource.Value.Equals(True) Then
                    Dim sourceData As DataSet = retrieveData.GetSourceDataForAllScenarios()
                    PrintingObjectTotalData.Tables.Add(sourceData.Tables(i).DeepClone())
                    PrintingObjectTypeCount += 1
                End If
                If FlarenetEditBoxPressureFlowSummary.Value.Equals(True) Then
                    Dim resultData As DataSet = retrieveData.GetResultDataForAllScenarios()
                    PrintingObjectTotalData.Tables.Add(resultData.Tables(i).DeepClone())
                    ' The validation copy is taken from the table just added, the last one in the
                    ' set. It keeps that table's name, which is how DrawGridRows later finds it to
                    ' colour flagged cells red.
                    DataValidationResult.Tables.Add(ValidatePressureFlowData(PrintingObjectTotalData.Tables(PrintingObjectTotalData.Tables.Count - 1)))
                    PrintingObjectTypeCount += 1
                End If
                If FlarenetEditBoxCompositions.Value.Equals(True) Then
                    ' Composition type 0 selects mole fractions and any other value selects mass
                    ' fractions, matching the Value column built in OnInitialized.
                    If FlarenetEditBoxCompositionType.Value = 0 Then
                        Dim compositionData As DataSet = retrieveData.GetMoleFractionsDataForAllScenarios()
                        PrintingObjectTotalData.Tables.Add(compositionData.Tables(i).DeepClone())
                        PrintingObjectTypeCount += 1
                    Else
                        Dim compositionData As DataSet = retrieveData.GetMassFractionsDataForAllScenarios()
                        PrintingObjectTotalData.Tables.Add(compositionData.Tables(i).DeepClone())
                        PrintingObjectTypeCount += 1
                    End If
                End If
                If FlarenetEditBoxPhysicalProperties.Value.Equals(True) Then
                    Dim propertyData As DataSet = retrieveData.GetPhysicalPropertiesDataForAllScenarios()
                    PrintingObjectTotalData.Tables.Add(propertyData.Tables(i).DeepClone())
                    PrintingObjectTypeCount += 1
                End If

            Next
        Else
            If FlarenetEditBoxSource.Value.Equals(True) Then
                PrintingObjectTypeCount += 1
                PrintingObjectTotalData.Tables.Add(retrieveData.GetSourceDataTable(Nothing))
            End If
            If FlarenetEditBoxPressureFlowSummary.Value.Equals(True) Then
                PrintingObjectTypeCount += 1
                PrintingObjectTotalData.Tables.Add(retrieveData.GetResultDataTable())
                ' The single-scenario result table is validated the same way as each per-scenario
                ' result table above.
                DataValidationResult.Tables.Add(ValidatePressureFlowData(PrintingObjectTotalData.Tables(PrintingObjectTotalData.Tables.Count - 1)))
            End If

            If FlarenetEditBoxCompositions.Value.Equals(True) Then
                PrintingObjectTypeCount += 1
                If FlarenetEditBoxCompositionType.Value = 0 Then
                    PrintingObjectTotalData.Tables.Add(retrieveData.GetMoleFractionsDataTable())
                Else
                    PrintingObjectTotalData.Tables.Add(retrieveData.GetMassFractionsDataTable())
                End If
            End If
            If FlarenetEditBoxPhysicalProperties.Value.Equals(True) Then
                PrintingObjectTypeCount += 1
                PrintingObjectTotalData.Tables.Add(retrieveData.GetPhysicalPropertiesDataTable())
            End If
        End If

        ' The constants are computed only now, after the tables are collected, so they reflect the
        ' page settings most recently placed on UltraPrintDocument1. Showing the preview raises
        ' BeginPrint and then PrintPage for each page.
        InitializePrintingConstants()
        UltraPrintPreviewDialog1.Document = UltraPrintDocument1
        UltraPrintPreviewDialog1.PrintDialogButtonVisible = True
        UltraPrintPreviewDialog1.ShowDialog()

    End Sub
    ''' <summary>
    ''' Takes over the preview's page-setup request. It shows the dialog itself, and on OK it
    ''' disposes the preview and replaces it with a new one, re-attaching this handler. It then
    ''' applies the chosen page settings to the document and runs the preview click again, so the
    ''' tables, page constants and page counts are rebuilt for the new paper and orientation.
    ''' Setting e.Cancel always stops the preview's own page-setup dialog, whether or not the user
    ''' confirmed.
    ''' </summary>
    Private Sub ResetPageOrietation(sender As Object, e As PageSetupDialogDisplayingEventArgs)

        Dim dlg As PageSetupDialog = e.Dialog
        dlg.PageSettings = e.Dialog.PageSettings
        If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            UltraPrintPreviewDialog1.Dispose()
            UltraPrintPreviewDialog1 = New UltraPrintPreviewDialog()
            AddHandler UltraPrintPreviewDialog1.PageSetupDialogDisplaying, AddressOf ResetPageOrietation

            ' Must be set before the preview click runs again, because InitializePrintingConstants
            ' reads orientation, margins and paper size from these default page settings.
            UltraPrintDocument1.DefaultPageSettings = dlg.PageSettings
            UltraButtonPrintPreview_Click(sender, New EventArgs())
        End If
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Writes the same selection of tables as the preview to a text file, one table after another,
    ''' without validation highlighting. The format index picks the writer: 1 uses comma-delimited
    ''' text, 2 uses tab-delimited text, and any other index uses fixed-length fields built with
    ''' lineLength.
    ''' </summary>
    Private Sub PrintToText()
        Dim lineLength As Integer = 20
        Dim printTables As New DataSet()
        Dim printingObjectTypeCount As Integer = 0
        If Me.FlarenetEditBoxPipe.Value.Equals(True) = True Then
            printingObjectTypeCount += 1
            printTables.Tables.Add(retrieveData.GetPipeDataTable())
        End If
        If Me.FlarenetEditBoxNode.Value.Equals(True) = True Then
            printingObjectTypeCount += 1
            printTables.Tables.Add(retrieveData.GetNodeDataTable())
        End If
        If Me.FlarenetEditBoxComponent.Value.Equals(True) = True Then
            printingObjectTypeCount += 1
            printTables.Tables.Add(retrieveData.GetComponentDataTable())
        End If
        If Me.FlarenetEditBoxScenario.Value.Equals(True) = True Then
            printingObjectTypeCount += 1
            printTables.Tables.Add(retrieveData.GetScenarioDataTable())
        End If
        If Me.FlarenetEditBoxFitting.Value.Equals(True) = True Then
            printingObjectTypeCount += 1
            printTables.Tables.Add(retrieveData.GetFittingDataTable())
        End If
        If Me.FlarenetEditBoxPipeFittingDatabase.Value.Equals(True) = True Then
            printingObjectTypeCount += 1
            printTables.Tables.Add(retrieveData.GetDbFittingDataTable(DataServices.FittingsDataService.GetFittingTable()))
        End If
        If Me.FlarenetEditBoxPipeScheduleDatabase.Value.Equals(True) Then
            printingObjectTypeCount += 2
            Dim scheduleData As DataSet = retrieveData.GetDbScheduleDataSet(DataServices.PipeDataService.GetScheduleDataset())
            ConvertToDisplayUnit(scheduleData)
            printTables.Tables.Add(scheduleData.Tables(0).DeepClone())
            printTables.Tables.Add(scheduleData.Tables(1).DeepClone())

        End If
        If Me.FlarenetEditBoxComponentDatabase.Value.Equals(True) Then
            printingObjectTypeCount += 1
            printTables.Tables.Add(retrieveData.GetDbComponentDataTable(DataServices.ComponentDataService.GetComponentTable(), DataServices.ComponentDataService.GetPropertyTable(), DataServices.ComponentDataService.GetPropertyValueTable()))
        End If
        If FlarenetEditBoxMessages.Value.Equals(True) Then
            printingObjectTypeCount += 5
            Dim messageData As DataSet = retrieveData.GetMessageDataSet()
            printTables.Tables.Add(messageData.Tables(0).DeepClone())
            printTables.Tables.Add(messageData.Tables(1).DeepClone())
            printTables.Tables.Add(messageData.Tables(2).DeepClone())
            printTables.Tables.Add(messageData.Tables(3).DeepClone())
            printTables.Tables.Add(messageData.Tables(4).DeepClone())
        End If
        If FlarenetEditBoxAllScenarios.Value.Equals(True) Then
            For i As Integer = 0 To FlarenetApplication.Instance.GetScenarios().Count - 1
                If FlarenetEditBoxSource.Value.Equals(True) Then
                    Dim sourceData As DataSet = retrieveData.GetSourceDataForAllScenarios()
                    printTables.Tables.Add(sourceData.Tables(i).DeepClone())
                    printingObjectTypeCount += 1
                End If
                If FlarenetEditBoxPressureFlowSummary.Value.Equals(True) Then
                    Dim resultData As DataSet = retrieveData.GetResultDataForAllScenarios()
                    printTables.Tables.Add(resultData.Tables(i).DeepClone())
                    printingObjectTypeCount += 1
                End If
                If FlarenetEditBoxCompositions.Value.Equals(True) Then
                    If FlarenetEditBoxCompositionType.Value = 0 Then
                        Dim compositionData As DataSet = retrieveData.GetMoleFractionsDataForAllScenarios()
                        printTables.Tables.Add(compositionData.Tables(i).DeepClone())
                        printingObjectTypeCount += 1
                    Else
                        Dim compositionData As DataSet = retrieveData.GetMassFractionsDataForAllScenarios()
                        printTables.Tables.Add(compositionData.Tables(i).DeepClone())
                        printingObjectTypeCount += 1
                    End If
                End If
                If FlarenetEditBoxPhysicalProperties.Value.Equals(True) Then
                    Dim propertyData As DataSet = retrieveData.GetPhysicalPropertiesDataForAllScenarios()
                    printTables.Tables.Add(propertyData.Tables(i).DeepClone())
                    printingObjectTypeCount += 1
                End If
            Next
        Else
            If FlarenetEditBoxSource.Value.Equals(True) Then
                printingObjectTypeCount += 1
                printTables.Tables.Add(retrieveData.GetSourceDataTable(Nothing))
            End If
            If FlarenetEditBoxPressureFlowSummary.Value.Equals(True) Then
                printingObjectTypeCount += 1
                printTables.Tables.Add(retrieveData.GetResultDataTable())
            End If
            If FlarenetEditBoxCompositions.Value.Equals(True) Then
                printingObjectTypeCount += 1
                If FlarenetEditBoxCompositionType.Value = 0 Then
                    printTables.Tables.Add(retrieveData.GetMoleFractionsDataTable())
                Else
                    printTables.Tables.Add(retrieveData.GetMassFractionsDataTable())
                End If
            End If
            If FlarenetEditBoxPhysicalProperties.Value.Equals(True) Then
                printingObjectTypeCount += 1
                printTables.Tables.Add(retrieveData.GetPhysicalPropertiesDataTable())
            End If
        End If
        Dim saveFileDialog As New System.Windows.Forms.SaveFileDialog()
        saveFileDialog.Title = "Save"
        saveFileDialog.InitialDirectory = AppDomain.CurrentDomain.BaseDirectory
        saveFileDialog.Filter = String.Format(CultureInfo.InvariantCulture, "{0}(*.prn)|*.prn", "prn files")
        saveFileDialog.RestoreDirectory = True
        ' Overwrite prompting is off because an existing file is appended to rather than replaced.
        ' New files are created with File.CreateText, and existing ones are opened with a
        ' StreamWriter in append mode.
        saveFileDialog.OverwritePrompt = False
        If saveFileDialog.ShowDialog() <> Windows.Forms.DialogResult.Cancel Then
            'Instantiate StreamWriter and assign to the created file object

            Dim sw As StreamWriter
            Dim name As String = saveFileDialog.FileName
            If Not File.Exists(name) Then
                sw = File.CreateText(name)
            Else
                sw = New StreamWriter(name, True)
            End If
            Dim selectedIndex As Integer = cmbFormat.SelectedIndex
            Dim strPrinter As ITextPrinter = New FixedLengthTextPrinter(lineLength)
            If selectedIndex = 1 Then
                strPrinter = New DelimitedTextPrinter(",")
            End If
            If selectedIndex = 2 Then
                ' Keys.Tab has the value 9, so ChrW gives the tab character used as the delimiter.
                strPrinter = New DelimitedTextPrinter(ChrW(Keys.Tab))
            End If
            ' Each table gets an optional file header, controlled by the PrintHeader preference,
            ' then its column row and then its content. Finally closes the writer even if a text
            ' printer throws. In that case the exception propagates and the file is not opened.
            Try
                For Each table As DataTable In printTables.Tables
                    If FlarenetApplication.Instance.GetPreferences().PrintHeader Then
                        strPrinter.WriteFileHeader(sw, table)
                    End If
                    strPrinter.WriteTableColumn(sw, table)
                    strPrinter.WriteTableContent(sw, table)
                Next
            Finally
                'Make sure stream writer is closed when finished.
                sw.Close()
            End Try

            'Open the saved file with the dedicated application
            OpenFileHelp.OpenTextFile(saveFileDialog.FileName)
        End If
    End Sub
    ''' <summary>
    ''' Builds the same selection of tables as the preview, without validation, and draws every
    ''' table into one Infragistics report section. Only then does it ask for a file name. Paging
    ''' uses the Letter constants from InitializePDFConstants, whatever printer is selected.
    ''' </summary>
    Private Sub PrintToPDF()
        UltraPrintDocument1.PrinterSettings = Printer.PrinterSettings
        Dim printingTableCount As Integer = 0
        Dim exportTables As New DataSet()
        If Me.FlarenetEditBoxPipe.Value.Equals(True) = True Then
            printingTableCount += 1
            exportTables.Tables.Add(retrieveData.GetPipeDataTable())
        End If
        If Me.FlarenetEditBoxNode.Value.Equals(True) = True Then
            printingTableCount += 1
            exportTables.Tables.Add(retrieveData.GetNodeDataTable())
        End If
        If Me.FlarenetEditBoxComponent.Value.Equals(True) = True Then
            printingTableCount += 1
            exportTables.Tables.Add(retrieveData.GetComponentDataTable())
        End If
        If Me.FlarenetEditBoxScenario.Value.Equals(True) = True Then
            printingTableCount += 1
            exportTables.Tables.Add(retrieveData.GetScenarioDataTable())
        End If
        If Me.FlarenetEditBoxFitting.Value.Equals(True) = True Then
            printingTableCount += 1
            exportTables.Tables.Add(retrieveData.GetFittingDataTable())
        End If
        If Me.FlarenetEditBoxPipeFittingDatabase.Value.Equals(True) = True Then
            printingTableCount += 1
            exportTables.Tables.Add(retrieveData.GetDbFittingDataTable(DataServices.FittingsDataService.GetFittingTable()))
        End If
        If Me.FlarenetEditBoxPipeScheduleDatabase.Value.Equals(True) Then
            printingTableCount += 2
            Dim scheduleData As DataSet = retrieveData.GetDbScheduleDataSet(DataServices.PipeDataService.GetScheduleDataset())
            ConvertToDisplayUnit(scheduleData)
            exportTables.Tables.Add(scheduleData.Tables(0).DeepClone())
            exportTables.Tables.Add(scheduleData.Tables(1).DeepClone())
        End If
        If Me.FlarenetEditBoxComponentDatabase.Value.Equals(True) Then
            printingTableCount += 1
            exportTables.Tables.Add(retrieveData.GetDbComponentDataTable(DataServices.ComponentDataService.GetComponentTable(), DataServices.ComponentDataService.GetPropertyTable(), DataServices.ComponentDataService.GetPropertyValueTable()))
        End If
        If FlarenetEditBoxMessages.Value.Equals(True) Then
            printingTableCount += 5
            Dim messageData As DataSet = retrieveData.GetMessageDataSet()
            exportTables.Tables.Add(messageData.Tables(0).DeepClone())
            exportTables.Tables.Add(messageData.Tables(1).DeepClone())
            exportTables.Tables.Add(messageData.Tables(2).DeepClone())
            exportTables.Tables.Add(messageData.Tables(3).DeepClone())
            exportTables.Tables.Add(messageData.Tables(4).DeepClone())
        End If
        If FlarenetEditBoxAllScenarios.Value.Equals(True) Then
            For i As Integer = 0 To FlarenetApplication.Instance.GetScenarios().Count - 1
                If FlarenetEditBoxSource.Value.Equals(True) Then
                    Dim sourceData As DataSet = retrieveData.GetSourceDataForAllScenarios()
                    exportTables.Tables.Add(sourceData.Tables(i).DeepClone())
                    printingTableCount += 1
                End If
                If FlarenetEditBoxPressureFlowSummary.Value.Equals(True) Then
                    Dim resultData As DataSet = retrieveData.GetResultDataForAllScenarios()
                    exportTables.Tables.Add(resultData.Tables(i).DeepClone())
                    printingTableCount += 1
                End If
                If FlarenetEditBoxCompositions.Value.Equals(True) Then
                    If FlarenetEditBoxCompositionType.Value = 0 Then
                        Dim compositionData As DataSet = retrieveData.GetMoleFractionsDataForAllScenarios()
                        exportTables.Tables.Add(compositionData.Tables(i).DeepClone())
                        printingTableCount += 1
                    Else
                        Dim compositionData As DataSet = retrieveData.GetMassFractionsDataForAllScenarios()
                        exportTables.Tables.Add(compositionData.Tables(i).DeepClone())
                        printingTableCount += 1
                    End If
                End If
                If FlarenetEditBoxPhysicalProperties.Value.Equals(True) Then
                    Dim propertyData As DataSet = retrieveData.GetPhysicalPropertiesDataForAllScenarios()
                    exportTables.Tables.Add(propertyData.Tables(i).DeepClone())
                    printingTableCount += 1
                End If
            Next
        Else
            If FlarenetEditBoxSource.Value.Equals(True) Then
                printingTableCount += 1
                exportTables.Tables.Add(retrieveData.GetSourceDataTable(Nothing))
            End If
            If FlarenetEditBoxPressureFlowSummary.Value.Equals(True) Then
                printingTableCount += 1
                exportTables.Tables.Add(retrieveData.GetResultDataTable())
            End If
            If FlarenetEditBoxCompositions.Value.Equals(True) Then
                printingTableCount += 1
                If FlarenetEditBoxCompositionType.Value = 0 Then
                    exportTables.Tables.Add(retrieveData.GetMoleFractionsDataTable())
                Else
                    exportTables.Tables.Add(retrieveData.GetMassFractionsDataTable())
                End If
            End If
            If FlarenetEditBoxPhysicalProperties.Value.Equals(True) Then
                printingTableCount += 1
                exportTables.Tables.Add(retrieveData.GetPhysicalPropertiesDataTable())
            End If
        End If
        InitializePDFConstants()
        Dim report1 As New Infragistics.Documents.Reports.Report.Report()
        Dim section1 As Infragistics.Documents.Reports.Report.Section.ISection = report1.AddSection()
        ' The section size adds both margins to TotalPageWidth and TotalPageHeight, while the
        ' margins are also applied separately as section margins. Drawing coordinates below are
        ' offset by the same margin fields.
        section1.PageSize = New Infragistics.Documents.Reports.Report.PageSize(TotalPageWidth + LeftMargin + RightMargin, TotalPageHeight + TopMargin + BottomMargin)
        section1.PageMargins = New Infragistics.Documents.Reports.Report.Margins(LeftMargin, TopMargin, RightMargin, BottomMargin)


        Dim args As New PDFGeneratingArgs(section1)
        ' For each table, the paging state is reset before GetTotalPageCount so the extra-page
        ' flag is cleared. HasMorePages is forced on so at least one page is drawn, and the loop
        ' ends only when OnePagePrintFinished finds both the last horizontal and the last vertical
        ' page.
        For Each table As DataTable In exportTables.Tables
            Call ResetPrintingObjectIterator()
            Call GetTotalPageCount(table)
            args.HasMorePages = True
            While args.HasMorePages
                DrawOnePDFPage(table, args)
            End While
        Next

        Dim saveFileDialog1 As New System.Windows.Forms.SaveFileDialog()

        saveFileDialog1.Title = "Save"

        saveFileDialog1.InitialDirectory = AppDomain.CurrentDomain.BaseDirectory

        saveFileDialog1.Filter = String.Format(CultureInfo.InvariantCulture, "{0}(*.pdf)|*.pdf", FnetResources.Resources.PDF_Files)

        saveFileDialog1.RestoreDirectory = True

        ' The dialog result is not checked. A cancelled dialog leaves FileName empty, so the guard
        ' below skips publishing and opening.
        saveFileDialog1.ShowDialog()
        If Not String.IsNullOrEmpty(saveFileDialog1.FileName) Then
            report1.Publish(saveFileDialog1.FileName, Infragistics.Documents.Reports.Report.FileFormat.PDF)

            OpenFileHelp.OpenPDFFile(saveFileDialog1.FileName)
        End If
    End Sub
    ''' <summary>
    ''' Draws the title block and column headers of one PDF page as report text and shapes. It
    ''' mirrors DrawGridHeader, with the same row offsets (version at 2, labels at 3 to 7, title at
    ''' 10), which is why DefaultPageHeaderHeight is 11 rows. A table named "Case1_Pipes" shows
    ''' scenario "Case1" and title "Pipes". A name without an underscore shows no scenario line and
    ''' uses the whole name as the title.
    ''' </summary>
    Private Sub DrawPDFHeader(ByVal table As DataTable, ByVal args As PDFGeneratingArgs)
        '*******************************************************************************************
        'Print Header
        '*******************************************************************************************
        Dim myPage As Infragistics.Documents.Reports.Report.Section.ISectionPage = args.CurrentPage
        Dim titleText As Infragistics.Documents.Reports.Report.Text.IText
        If FlarenetApplication.Instance.GetPreferences().PrintHeader Then
            titleText = myPage.AddText(LeftMargin + (PageContentWidth / 3), TopMargin)
            titleText.Style.Font.Bold = True
            titleText.Style.Font.Size += 4
            titleText.AddContent(Application.ProductName)

            Dim logoImage As New Infragistics.Documents.Reports.Graphics.Image(FnetResources.Resources.ixrerio_white)
            ' The logo is right-aligned: its x position is the content area's right edge minus the
            ' image width.
            myPage.AddImage(logoImage, LeftMargin + PageContentWidth - logoImage.Width, TopMargin)

            myPage.AddText(LeftMargin + (PageContentWidth / 2), TopMargin + retrieveData.DefaultRowHeight * 2).AddContent("Version " + Application.ProductVersion)

            titleText = myPage.AddText(LeftMargin, TopMargin + retrieveData.DefaultRowHeight * 3)
            ' Labels get a fixed 100-unit width, and each value is placed at LeftMargin + 100 so
            ' the values line up in a second column.
            titleText.Width = New Infragistics.Documents.Reports.Report.FixedWidth(100)
            titleText.AddContent(FnetResources.Resources.Print_UserName)

            myPage.AddText(LeftMargin + 100, TopMargin + retrieveData.DefaultRowHeight * 3).AddContent(FlarenetApplication.Instance.DocumentationDescriptions.UserName.Trim)


            titleText = myPage.AddText(LeftMargin, TopMargin + retrieveData.DefaultRowHeight * 4)
            titleText.Width = New Infragistics.Documents.Reports.Report.FixedWidth(100)
            titleText.AddContent(FnetResources.Resources.Print_JobCode)
            myPage.AddText(LeftMargin + 100, TopMargin + retrieveData.DefaultRowHeight * 4).AddContent(FlarenetApplication.Instance.DocumentationDescriptions.JobCode.Trim)

            titleText = myPage.AddText(LeftMargin, TopMargin + retrieveData.DefaultRowHeight * 5)
            titleText.Width = New Infragistics.Documents.Reports.Report.FixedWidth(100)
            titleText.AddContent(FnetResources.Resources.Print_Project)

            myPage.AddText(LeftMargin + 100, TopMargin + retrieveData.DefaultRowHeight * 5).AddContent(FlarenetApplication.Instance.DocumentationDescriptions.Project.Trim)
            titleText = myPage.AddText(LeftMargin, TopMargin + retrieveData.DefaultRowHeight * 6)
            titleText.Width = New Infragistics.Documents.Reports.Report.FixedWidth(100)
            titleText.AddContent(FnetResources.Resources.Print_Description)

            ' Line breaks in the description are replaced with spaces so it stays on its single
            ' header row.
            myPage.AddText(LeftMargin + 100, TopMargin + retrieveData.DefaultRowHeight * 6).AddContent(FlarenetApplication.Instance.DocumentationDescriptions.Description.Replace(vbCrLf, " "))

            If table.TableName.IndexOf("_") > -1 Then
                titleText = myPage.AddText(LeftMargin, TopMargin + retrieveData.DefaultRowHeight * 7)
                titleText.Width = New Infragistics.Documents.Reports.Report.FixedWidth(100)
                titleText.AddContent(FnetResources.Resources.Print_Scenario)

                myPage.AddText(LeftMargin + 100, TopMargin + retrieveData.DefaultRowHeight * 7).AddContent(If(table.TableName.IndexOf("_") > -1, table.TableName.Split("_"c)(0).Trim(), String.Empty))
            End If
            titleText = myPage.AddText(LeftMargin + (PageContentWidth / 2), TopMargin + retrieveData.DefaultRowHeight * 10)
            titleText.Style.Font.Bold = True
            titleText.AddContent(If(table.TableName.IndexOf("_") > -1, table.TableName.Split("_"c)(1).Trim(), table.TableName.Trim()))
        Else
            titleText = myPage.AddText(LeftMargin + (PageContentWidth / 2), TopMargin)
            titleText.Style.Font.Bold = True
            titleText.AddContent(If(table.TableName.IndexOf("_") > -1, table.TableName.Split("_"c)(1).Trim(), table.TableName.Trim()))
        End If


        '*******************************************************************************************
        'Draw Col Header 
        '*******************************************************************************************
        Dim cellHeadBrush As New System.Drawing.SolidBrush(Color.LightGray)
        Dim cellForeBrush As New System.Drawing.SolidBrush(Color.Black)
        Dim cellHeadColor As New Font(retrieveData.DefaultPrintingFont, System.Drawing.FontStyle.Bold)
        Dim cellHeadFormat As New StringFormat(StringFormatFlags.MeasureTrailingSpaces)
        ' DrawOnePDFPage calls this before DrawPDFRows increments CurrentHorizontalPageIndex. On
        ' the first horizontal page of a band the index is therefore still 0 here, and repeat
        ' columns are drawn only on the later horizontal pages, where DrawPDFRows sees an index
        ' other than 1.
        Dim gridX As Single = LeftMargin
        If CurrentHorizontalPageIndex <> 0 Then
            For Each column As DataColumn In table.Columns
                If CBool(column.ExtendedProperties("Repeat")) Then
                    Dim ColumnText As String = ResourceHelper.GetString("Column_" + column.ColumnName)
                    If ColumnText.StartsWith("Column_") Then ColumnText = column.ColumnName
                    If String.IsNullOrEmpty(ColumnText) Then ColumnText = column.ColumnName
                    Dim ColumnWidth As Integer = CInt(column.ExtendedProperties("ColumnWidth"))
                    ' ColumnWidth is stored in millimetres and scaled to hundredths of an inch.
                    ' For example, 25 × 3.937 = 98.4, which becomes 98.
                    ColumnWidth = CInt(ColumnWidth * multipleFactor)
                    Dim rect As New Rectangle(gridX, TopMargin + DefaultPageHeaderHeight, ColumnWidth, DefaultGridHeaderHeight)
                    ' A column is drawn only if it fits entirely before the right margin. If a
                    ' repeat column does not fit, Return leaves the method, so none of the
                    ' remaining header columns are drawn on this page.
                    If gridX + ColumnWidth <= TotalPageWidth - RightMargin Then
                        Dim rect1 As Infragistics.Documents.Reports.Report.Shapes.IRectangle = myPage.Shapes.AddRectangle()
                        rect1.X = rect.X
                        rect1.Y = rect.Y
                        rect1.Brush = New Infragistics.Documents.Reports.Graphics.SolidColorBrush(cellHeadBrush)
                        rect1.Height = rect.Height
                        rect1.Width = rect.Width

                        ' The open four-point polygon outlines the grey cell filled just above.
                        ' The fill comes first so the border is not painted over.
                        Dim p As Infragistics.Documents.Reports.Report.Shapes.IPolygon = myPage.Shapes.AddPolygon()
                        p.Pen = New Infragistics.Documents.Reports.Graphics.Pen(Infragistics.Documents.Reports.Graphics.Colors.Black)
                        Dim np(3) As Infragistics.Documents.Reports.Graphics.Point
                        np(0) = New Infragistics.Documents.Reports.Graphics.Point(rect.X, rect.Y)
                        np(1) = New Infragistics.Documents.Reports.Graphics.Point(rect.X, rect.Y + rect.Height)
                        np(2) = New Infragistics.Documents.Reports.Graphics.Point(rect.X + rect.Width, rect.Y + rect.Height)
                        np(3) = New Infragistics.Documents.Reports.Graphics.Point(rect.X + rect.Width, rect.Y)
                        p.Points = np
                        If ColumnText.Contains(vbCrLf) Then
                            Dim temp As String() = ColumnText.Split(vbCr)
                            For Each c As String In temp
                                ' Centres each line by offsetting it half the free width, and
                                ' clamps the offset to 0 so text wider than the cell starts at its
                                ' left edge. For example, a 98-wide cell with a 40-wide line gives
                                ' an offset of 29.
                                Dim stringWidth As Integer = CInt((ColumnWidth - GetStringWidth(c, args)) / 2)
                                If stringWidth < 0 Then stringWidth = 0
                                Dim text As Infragistics.Documents.Reports.Report.Text.IText = myPage.AddText(rect.Left + stringWidth, rect.Top)
                                text.Style.Font.Bold = True
                                text.AddContent(c)
                            Next
                        Else
                            Dim stringWidth As Integer = CInt((ColumnWidth - GetStringWidth(ColumnText, args)) / 2)
                            If stringWidth < 0 Then stringWidth = 0
                            Dim text As Infragistics.Documents.Reports.Report.Text.IText = myPage.AddText(rect.Left + stringWidth, rect.Top)
                            text.Style.Font.Bold = True
                            text.AddContent(ColumnText)
                        End If


                        gridX += ColumnWidth
                    Else
                        Return
                    End If
                End If
            Next
        End If
        For i As Integer = InitialColumnIndex To table.Columns.Count - 1
            Dim ColumnText As String = ResourceHelper.GetString("Column_" + table.Columns(i).ColumnName)
            If ColumnText.StartsWith("Column_") Then ColumnText = table.Columns(i).ColumnName
            If String.IsNullOrEmpty(ColumnText) Then ColumnText = table.Columns(i).ColumnName
            Dim unit As String = CStr(table.Columns(i).ExtendedProperties("UnitType"))
            If Not String.IsNullOrEmpty(unit) Then
                ' Columns with a unit get a second header line holding the unit text in
                ' parentheses, which makes the header text multi-line.
                ColumnText = ColumnText & vbCrLf & "(" & FlarenetFramework.XmlUtility.GetUnitString(unit) & ")"
            End If
            Dim ColumnWidth As Integer = CInt(table.Columns(i).ExtendedProperties("ColumnWidth"))
            ColumnWidth = CInt(ColumnWidth * multipleFactor)

            Dim rect As New Rectangle(gridX, TopMargin + DefaultPageHeaderHeight, ColumnWidth, DefaultGridHeaderHeight)
            If gridX + ColumnWidth <= TotalPageWidth - RightMargin Then
                Dim rect1 As Infragistics.Documents.Reports.Report.Shapes.IRectangle = myPage.Shapes.AddRectangle()
                rect1.X = rect.X
                rect1.Y = rect.Y
                rect1.Brush = New Infragistics.Documents.Reports.Graphics.SolidColorBrush(cellHeadBrush)
                rect1.Height = rect.Height
                rect1.Width = rect.Width

                Dim p As Infragistics.Documents.Reports.Report.Shapes.IPolygon = myPage.Shapes.AddPolygon()
                p.Pen = New Infragistics.Documents.Reports.Graphics.Pen(Infragistics.Documents.Reports.Graphics.Colors.Black)
                Dim np(3) As Infragistics.Documents.Reports.Graphics.Point
                np(0) = New Infragistics.Documents.Reports.Graphics.Point(rect.X, rect.Y)
                np(1) = New Infragistics.Documents.Reports.Graphics.Point(rect.X, rect.Y + rect.Height)
                np(2) = New Infragistics.Documents.Reports.Graphics.Point(rect.X + rect.Width, rect.Y + rect.Height)
                np(3) = New Infragistics.Documents.Reports.Graphics.Point(rect.X + rect.Width, rect.Y)
                p.Points = np
                ' Splitting on CR leaves a leading LF on every later part, which is removed. Each
                ' part is then prefixed with one CRLF per earlier line and placed at the cell top,
                ' so it shows one line lower. For example, "Length" + CRLF + "(m)" is drawn as
                ' "Length" and then CRLF + "(m)".
                If ColumnText.Contains(vbCrLf) Then
                    Dim enterCount As Integer = 0
                    Dim temp As String() = ColumnText.Split(vbCr)
                    For Each c As String In temp
                        Dim stringWidth As Integer = CInt((ColumnWidth - GetStringWidth(c, args)) / 2)
                        If stringWidth < 0 Then stringWidth = 0
                        If enterCount > 0 Then
                            c = c.Substring(1)
                        End If
                        For ei As Integer = 0 To enterCount - 1 Step 1
                            c = vbCrLf + c
                        Next
                        Dim text As Infragistics.Documents.Reports.Report.Text.IText = myPage.AddText(rect.Left + stringWidth, rect.Top)
                        text.Style.Font.Bold = True
                        text.AddContent(c)
                        enterCount += 1
                    Next
                Else
                    Dim stringWidth As Integer = CInt((ColumnWidth - GetStringWidth(ColumnText, args)) / 2)
                    If stringWidth < 0 Then stringWidth = 0
                    Dim text As Infragistics.Documents.Reports.Report.Text.IText = myPage.AddText(rect.Left + stringWidth, rect.Top)
                    text.Style.Font.Bold = True
                    text.AddContent(ColumnText)
                End If
                gridX += ColumnWidth
            Else
                ' The first column that does not fit ends the header. DrawPDFRows stops at the
                ' same column and records it as the next page's InitialColumnIndex.
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Draws the rows of one PDF page, starting at InitialRowIndex, and moves the horizontal page
    ''' index forward before drawing. Each row gets the repeat columns first (except on the first
    ''' horizontal page) and then the columns from InitialColumnIndex onward until one no longer
    ''' fits. A row that does not fit vertically ends the page at that row.
    ''' </summary>
    Private Sub DrawPDFRows(ByVal table As DataTable, ByVal args As PDFGeneratingArgs)
        Dim myPage As Infragistics.Documents.Reports.Report.Section.ISectionPage = args.CurrentPage
        If CurrentHorizontalPageIndex < TotalHorizontalPageCount Then
            CurrentHorizontalPageIndex += 1
        End If

        Dim cellHeadBrush As New System.Drawing.SolidBrush(Color.LightGray)
        Dim cellBorderPen As New System.Drawing.Pen(Color.Black, 1)
        Dim printAll As Boolean = False
        ' The starting column is copied into a local variable, so recording a new
        ' InitialColumnIndex during this page does not change where later rows on the same page
        ' start.
        Dim gridColIdx As Integer = InitialColumnIndex
        Dim gridHeadHeight As Integer = DefaultGridHeaderHeight
        Dim pageHeadHeight As Integer = DefaultPageHeaderHeight
        Dim contentY As Integer = TopMargin + pageHeadHeight + gridHeadHeight
        Dim pageBottomHeight As Integer = DefaultPageBottomHeight
        Dim i As Integer
        For i = InitialRowIndex To table.Rows.Count - 1
            Dim row As DataRow = table.Rows(i)
            Dim gridX As Integer = LeftMargin
            ' Row heights are whole multiples of DefaultRowHeight. The next row's height is read
            ' ahead to tell whether this row is the last one to fit on the page.
            Dim rowHeight As Integer = retrieveData.GetRowHeightCount(row) * retrieveData.DefaultRowHeight
            Dim nextRowHeight As Integer = 0
            If i < table.Rows.Count - 1 Then
                nextRowHeight = retrieveData.GetRowHeightCount(table.Rows(i + 1)) * retrieveData.DefaultRowHeight
            End If
            'draw the repeat column content
            If CurrentHorizontalPageIndex <> 1 Then
                ' The bottom limit is TotalPageHeight - BottomMargin - pageBottomHeight. For
                ' example, 1100 - 50 - 48 = 1002 with a 16-unit row. If the row would cross it, no
                ' repeat cells are drawn, and the vertical check in the loop below ends the page.
                If contentY + rowHeight <= TotalPageHeight - BottomMargin - pageBottomHeight Then
                    For Each column As DataColumn In table.Columns
                        If CBool(column.ExtendedProperties("Repeat")) Then
                            Dim columnName As String = column.ColumnName
                            Dim columnWidth As Integer = CInt(column.ExtendedProperties("ColumnWidth"))
                            Dim alignType As Integer = CInt(column.ExtendedProperties("Alignment"))
                            columnWidth = CInt(columnWidth * multipleFactor)
                            Dim rect As New Rectangle(gridX, contentY, columnWidth, rowHeight)
                            Dim vline As Infragistics.Documents.Reports.Report.Shapes.ILine = myPage.Shapes.AddLine()
                            vline.X1 = rect.X
                            vline.Y1 = rect.Y
                            vline.X2 = rect.X
                            vline.Y2 = rect.Y + rect.Height
                            vline.Pen = New Infragistics.Documents.Reports.Graphics.Pen(cellBorderPen)
                            Dim vline1 As Infragistics.Documents.Reports.Report.Shapes.ILine = myPage.Shapes.AddLine()
                            vline1.X1 = rect.X + rect.Width
                            vline1.Y1 = rect.Y
                            vline1.X2 = rect.X + rect.Width
                            vline1.Y2 = rect.Y + rect.Height
                            vline1.Pen = New Infragistics.Documents.Reports.Graphics.Pen(cellBorderPen)
                            ' Cells draw only their left and right edges. The bottom edge is added
                            ' only for the last row on the page or in the table, and the top edge
                            ' comes from the header box above.
                            If (contentY + rowHeight + nextRowHeight > TotalPageHeight - BottomMargin - pageBottomHeight) OrElse (i = table.Rows.Count - 1) Then
                                Dim hline1 As Infragistics.Documents.Reports.Report.Shapes.ILine = myPage.Shapes.AddLine()
                                hline1.X1 = rect.X
                                hline1.Y1 = rect.Y + rect.Height
                                hline1.X2 = rect.X + rect.Width
                                hline1.Y2 = rect.Y + rect.Height
                                hline1.Pen = New Infragistics.Documents.Reports.Graphics.Pen(cellBorderPen)
                            End If
                            Dim value As String = table.Rows(i)(column.Ordinal).ToString()
                            Dim stringWidth As Integer = GetStringWidth(value, args)
                            Dim withRectLeft As Integer = rect.Left + 1
                            ' Alignment 2 right-aligns with a 10-unit gap, 1 centres, and anything
                            ' else left-aligns 1 unit in. For example, with left 200, width 98 and
                            ' text 40, right alignment gives 248 and centring gives 229.
                            If alignType = 2 Then
                                withRectLeft = rect.Left + columnWidth - stringWidth - 10
                            End If
                            If alignType = 1 Then
                                withRectLeft = CInt(rect.Left + (columnWidth - stringWidth) / 2)
                            End If
                            myPage.AddText(withRectLeft, rect.Top).AddContent(value)
                            gridX += columnWidth
                        End If
                    Next
                End If
            End If
            For j As Integer = gridColIdx To table.Columns.Count - 1
                Dim AlignType As Integer = CInt(table.Columns(j).ExtendedProperties("Alignment"))
                Dim columnWidth As Integer = CInt(table.Columns(j).ExtendedProperties("ColumnWidth"))
                columnWidth = CInt(columnWidth * multipleFactor)
                Dim rect As New Rectangle(gridX, contentY, columnWidth, rowHeight)
                ' The horizontal fit is tested before the vertical one, so a column past the right
                ' margin is skipped even on a row that would also overflow vertically.
                If gridX + columnWidth <= TotalPageWidth - RightMargin Then
                    If contentY + rowHeight <= TotalPageHeight - BottomMargin - pageBottomHeight Then
                        Dim vline As Infragistics.Documents.Reports.Report.Shapes.ILine = myPage.Shapes.AddLine()
                        vline.X1 = rect.X
                        vline.Y1 = rect.Y
                        vline.X2 = rect.X
                        vline.Y2 = rect.Y + rect.Height
                        vline.Pen = New Infragistics.Documents.Reports.Graphics.Pen(cellBorderPen)
                        Dim vline1 As Infragistics.Documents.Reports.Report.Shapes.ILine = myPage.Shapes.AddLine()
                        vline1.X1 = rect.X + rect.Width
                        vline1.Y1 = rect.Y
                        vline1.X2 = rect.X + rect.Width
                        vline1.Y2 = rect.Y + rect.Height
                        vline1.Pen = New Infragistics.Documents.Reports.Graphics.Pen(cellBorderPen)
                        If (contentY + rowHeight + nextRowHeight > TotalPageHeight - BottomMargin - pageBottomHeight) OrElse (i = table.Rows.Count - 1) Then
                            Dim hline1 As Infragistics.Documents.Reports.Report.Shapes.ILine = myPage.Shapes.AddLine()
                            hline1.X1 = rect.X
                            hline1.Y1 = rect.Y + rect.Height
                            hline1.X2 = rect.X + rect.Width
                            hline1.Y2 = rect.Y + rect.Height
                            hline1.Pen = New Infragistics.Documents.Reports.Graphics.Pen(cellBorderPen)
                        End If
                        ' DBNull cells print as empty strings, and other values are converted with
                        ' CStr and trimmed.
                        Dim value As String = If(IsDBNull(row(j)), String.Empty, CStr(row(j)).Trim())
                        Dim stringWidth As Integer = GetStringWidth(value, args)
                        Dim withRectLeft As Integer = rect.Left + 1
                        If AlignType = 2 Then
                            withRectLeft = rect.Left + columnWidth - stringWidth - 10
                        End If
                        If AlignType = 1 Then
                            withRectLeft = CInt(rect.Left + (columnWidth - stringWidth) / 2)
                        End If
                        myPage.AddText(withRectLeft, rect.Top).AddContent(value)
                    Else
                        ' Ends the page with row i as the candidate next start.
                        ' OnePagePrintFinished applies it only on the last horizontal page of the
                        ' band. Earlier horizontal pages start the band again at the same
                        ' InitialRowIndex with the next set of columns.
                        OnePagePrintFinished(args, i)
                        Return

                    End If
                Else
                    ' GetTotalPageCount divides total width by page width, but columns are
                    ' never split across pages, so whole-column packing can need one more page
                    ' than it predicts. HorizontalPageCountFixFlag is set here and cleared
                    ' when the next table's paging state is reset, so this extra page is added
                    ' at most once per table.
                    If Not HorizontalPageCountFixFlag AndAlso (CurrentHorizontalPageIndex = TotalHorizontalPageCount AndAlso j < table.Columns.Count - 1) Then
                        TotalHorizontalPageCount += 1
                        HorizontalPageCountFixFlag = True
                    End If
                    ' The first row that overflows horizontally records column j as the next
                    ' page's start column. printAll makes every later row on the page exit at its
                    ' overflow without recording again.
                    If printAll Then
                        Exit For
                    End If
                    printAll = True

                    InitialColumnIndex = j
                    Exit For
                End If
                gridX += columnWidth

            Next
            contentY += rowHeight
        Next
        ' Reached when every row from InitialRowIndex fitted. The For loop leaves i one past the
        ' last row (Rows.Count), so no rows remain for a later band.
        OnePagePrintFinished(args, i)
    End Sub
    ''' <summary>
    ''' Draws the optional footer, then advances the page position. The page number is (vertical -
    ''' 1) × horizontal total + horizontal index. For example, with 3 horizontal and 2 vertical
    ''' pages, vertical page 2 and horizontal page 1 print "Page 4 of 6".
    ''' </summary>
    Private Sub OnePagePrintFinished(ByVal args As PDFGeneratingArgs, ByVal nextRowIndex As Integer)
        If FlarenetApplication.Instance.GetPreferences().PrintFooter Then
            Dim myPage As Infragistics.Documents.Reports.Report.Section.ISectionPage = args.CurrentPage
            Dim line As Infragistics.Documents.Reports.Report.Shapes.ILine = myPage.Shapes.AddLine()
            line.Pen = New Infragistics.Documents.Reports.Graphics.Pen(New Pen(Color.Black, 1))
            line.X1 = LeftMargin
            line.Y1 = TotalPageHeight - DefaultPageBottomHeight - BottomMargin
            line.X2 = LeftMargin + PageContentWidth
            line.Y2 = TotalPageHeight - DefaultPageBottomHeight - BottomMargin

            Dim projectTitle As String = FlarenetApplication.Instance.CurrentCase.CaseFileName
            projectTitle = projectTitle + ChrW(Keys.Tab) + String.Format(CultureInfo.CurrentCulture, "Page {0} of {1}", (CurrentVerticalPageIndex - 1) * TotalHorizontalPageCount + CurrentHorizontalPageIndex, TotalHorizontalPageCount * TotalVerticalPageCount)
            myPage.AddText(LeftMargin, TotalPageHeight - DefaultPageBottomHeight - BottomMargin + retrieveData.DefaultRowHeight).AddContent(projectTitle)
            myPage.AddText(LeftMargin, TotalPageHeight - DefaultPageBottomHeight - BottomMargin + retrieveData.DefaultRowHeight * 2).AddContent("Printed At " + DateTime.Now.ToString(CultureInfo.CurrentCulture.DateTimeFormat))
        End If
        ' After the last horizontal page of a band, except the final band, the next band starts at
        ' horizontal index 0, column 0 and the first row that did not fit.
        If CurrentHorizontalPageIndex = TotalHorizontalPageCount AndAlso CurrentVerticalPageIndex <> TotalVerticalPageCount Then
            CurrentHorizontalPageIndex = 0
            If CurrentVerticalPageIndex < TotalVerticalPageCount Then
                CurrentVerticalPageIndex += 1
            End If
            InitialColumnIndex = 0
            InitialRowIndex = nextRowIndex
        End If

        ' The document for this table ends only on the last horizontal page of the last vertical
        ' band.
        If CurrentHorizontalPageIndex = TotalHorizontalPageCount AndAlso CurrentVerticalPageIndex = TotalVerticalPageCount Then
            args.HasMorePages = False
        Else
            args.HasMorePages = True
        End If
    End Sub

    ''' <summary>
    ''' Adds a fresh page for every call. The header must be drawn before the rows, because
    ''' DrawPDFRows increments CurrentHorizontalPageIndex and the header's repeat-column test relies
    ''' on the value from before that increment.
    ''' </summary>
    Private Sub DrawOnePDFPage(ByVal table As DataTable, ByRef e As PDFGeneratingArgs)
        e.CurrentPage = e.ISelection.AddPage()
        DrawPDFHeader(table, e)
        DrawPDFRows(table, e)
    End Sub
    ''' <summary>
    ''' Builds a flag table of the same shape as a pressure/flow result table. It copies the table,
    ''' sets every non-empty cell to 0, then sets a cell to 1 when the pipe's result object reports
    ''' a problem for that column's DataKey, and also sets column 0 to 1 so the whole row is marked.
    ''' The table's "UOs" extended property must map each row index to a Pipe, or the cast or lookup
    ''' throws. DrawGridRows paints cells holding "1" in red.
    ''' </summary>
    Private Function ValidatePressureFlowData(ByVal table As DataTable) As DataTable
        Dim dt As New DataTable()
        dt = table.Copy()
        InitializeTableData(dt)
        Dim Uos As Dictionary(Of Integer, UnitOperationBase) = DirectCast(table.ExtendedProperties("UOs"), Dictionary(Of Integer, UnitOperationBase))
        For Each dataRow As DataRow In table.Rows
            Dim pipe As New Pipe()
            pipe = DirectCast(Uos(table.Rows.IndexOf(dataRow)), Pipe)
            For Each col As DataColumn In table.Columns
                Dim datakey As String = CStr(col.ExtendedProperties("DataKey"))
                Dim type As String = CStr(col.ExtendedProperties("DataType"))
                Dim para As Boolean = False
                ' DataKey is matched case-sensitively, while DataType is matched ignoring case.
                ' "Property1" reads problem index 0 and "Property2" reads index 1.
                If (String.Compare(datakey, "MachNo") = 0) Then
                    If String.Compare(type, "Property1", True) = 0 Then
                        para = pipe.ResObj.ProbMachNo(0)
                    ElseIf String.Compare(type, "Property2", True) = 0 Then
                        para = pipe.ResObj.ProbMachNo(1)
                    End If

                ElseIf (String.Compare(datakey, "RhoV2") = 0) Then
                    If String.Compare(type, "Property1", True) = 0 Then
                        para = pipe.ResObj.ProbRhoV2(0)
                    ElseIf String.Compare(type, "Property2", True) = 0 Then
                        para = pipe.ResObj.ProbRhoV2(1)
                    End If

                ElseIf (String.Compare(datakey, "Temperature") = 0) Then
                    If String.Compare(type, "Property1", True) = 0 Then
                        para = pipe.ResObj.ProbTemp(0)
                    ElseIf String.Compare(type, "Property2", True) = 0 Then
                        para = pipe.ResObj.ProbTemp(1)
                    End If

                ElseIf (String.Compare(datakey, "Velocity") = 0) Then
                    ' Velocity columns are told apart by name. An "upstream…" column reads index
                    ' 0, a "downstream…" column reads index 1, and either a vapour or a liquid
                    ' flag marks the cell.
                    Dim columnName As String = col.ToString().ToLower()
                    If columnName.StartsWith("upstream") Then
                        para = CBool(IIf(pipe.ResObj.ProbVelVap(0) OrElse pipe.ResObj.ProbVelLiq(0), True, False))
                    ElseIf columnName.StartsWith("downstream") Then
                        para = CBool(IIf(pipe.ResObj.ProbVelVap(1) OrElse pipe.ResObj.ProbVelLiq(1), True, False))
                    End If

                ElseIf (String.Compare(datakey, "Noise") = 0) Then
                    para = pipe.ResObj.ProbNoise

                ElseIf (String.Compare(datakey, "FlowRegime") = 0) Then
                    para = pipe.ResObj.ProbSlugs

                ElseIf (String.Compare(datakey, "SourcePres") = 0) Then
                    para = pipe.ResObj.ProbSourcePres

                ElseIf (String.Compare(datakey, "SPL") = 0) Then
                    ' The SPL column is flagged when the AIV screening result is NA or Fail.
                    para = pipe.ResObj.ProbAIV = en_ScreeningResult.NA OrElse pipe.ResObj.ProbAIV = en_ScreeningResult.Fail

                End If

                ' The flag is written to the copy at the same row and column index as the source
                ' cell, so the flag table lines up cell for cell with the printed table.
                If para Then
                    dt.Rows(table.Rows.IndexOf(dataRow))(table.Columns.IndexOf(col)) = 1
                    dt.Rows(table.Rows.IndexOf(dataRow)).Item(0) = 1
                End If

            Next
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Sets every cell whose text is non-empty to 0. Empty and DBNull cells stay as they are, so
    ''' only cells with data can later be marked 1.
    ''' </summary>
    Private Sub InitializeTableData(ByVal table As DataTable)
        For i As Integer = 0 To table.Rows.Count - 1
            For j As Integer = 0 To table.Columns.Count - 1
                If table.Rows(i)(j).ToString().Length > 0 Then
                    table.Rows(i)(j) = 0
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Measures text on the report canvas in points and converts it to hundredths of an inch via
    ''' millimetres. For example, 36 points = 12.7 mm, which gives 50. For multi-line text it
    ''' returns the widest line.
    ''' </summary>
    Private Overloads Function GetStringWidth(ByVal cellText As String, ByVal args As PDFGeneratingArgs) As Integer
        Dim maxWidth As Integer = 0
        If cellText.Contains(vbCrLf) Then
            Dim words As String() = cellText.Split(vbCr)
            For Each word As String In words
                Dim stringWidth As Integer = CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToMillimeters(args.DefaultCanvas.GetStringWidth(word)) * 100 / 25.4)
                If stringWidth > maxWidth Then
                    maxWidth = stringWidth
                End If
            Next
            Return maxWidth
        Else

            Return CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToMillimeters(args.DefaultCanvas.GetStringWidth(cellText)) * 100 / 25.4)

        End If
    End Function
    Private Overloads Function GetStringWidth(ByVal cellText As String, ByVal args As Graphics) As Integer
        Dim canvasScale As Single = args.PageUnit
        Dim maxWidth As Integer = 0
        If cellText.Contains(vbCrLf) Then
            Dim words As String() = cellText.Split(vbCr)
            For Each word As String In words
                Dim stringWidth As Integer = CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToMillimeters(args.MeasureString(word, retrieveData.DefaultPrintingFont, New SizeF(10, 10)).Width) * 100 / 25.4)
                If stringWidth > maxWidth Then
                    maxWidth = stringWidth
                End If
            Next
            Return maxWidth
        Else

            Return CInt(Infragistics.Documents.Reports.Utils.Converter.PointsToMillimeters(args.MeasureString(cellText, retrieveData.DefaultPrintingFont, New SizeF(10, 10)).Width) * 100 / 25.4)

        End If
    End Function
    ''' <summary>
    ''' Each print or preview run starts at the first table. The index is 1-based and converted to
    ''' 0-based when a table is read.
    ''' </summary>
    Private Sub UltraPrintDocument1_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles UltraPrintDocument1.BeginPrint
        PrintingObjectTypeIndex = 1
    End Sub


    ''' <summary>
    ''' On the first page of each table, PrintingObjectTypeIndexChanged is True. The table is then
    ''' selected, its page counts are estimated and the paging position is reset before drawing.
    ''' With no tables at all the document ends at once with an empty page.
    ''' </summary>
    Private Sub UltraPrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles UltraPrintDocument1.PrintPage
        If PrintingObjectTypeIndexChanged Then
            If PrintingObjectTotalData.Tables.Count > 0 Then
                ObjectCurrentDataSource = PrintingObjectTotalData.Tables(PrintingObjectTypeIndex - 1)
                Call GetTotalPageCount(ObjectCurrentDataSource)
                Call ResetPrintingObjectIterator()
            Else
                e.HasMorePages = False
                Return

            End If
        End If
        Call DrawPage(ObjectCurrentDataSource, e)
    End Sub


    ''' <summary>
    ''' The horizontal index starts at 0 because the row routines increment it before drawing, so
    ''' the first page is horizontal page 1. The vertical index is 1-based. The flag clear allows
    ''' DrawPDFRows to add one extra horizontal page for the new table.
    ''' </summary>
    Private Sub ResetPrintingObjectIterator()
        CurrentHorizontalPageIndex = 0
        CurrentVerticalPageIndex = 1
        InitialColumnIndex = 0
        InitialRowIndex = 0
        HorizontalPageCountFixFlag = False
    End Sub
    ''' <summary>
    ''' Draws one GDI page: the header first, then the rows, which move the position. After the last
    ''' page of a table, printing continues only if more tables remain, and the table index is
    ''' advanced. For example, with a count of 3, reaching the end of table 3 sets HasMorePages to
    ''' False.
    ''' </summary>
    Private Sub DrawPage(ByVal table As DataTable, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        Call DrawGridHeader(table, e.Graphics)
        Call DrawGridRows(table, e.Graphics)
        If CurrentHorizontalPageIndex >= TotalHorizontalPageCount AndAlso CurrentVerticalPageIndex >= TotalVerticalPageCount Then
            If PrintingObjectTypeIndex >= PrintingObjectTypeCount Then
                e.HasMorePages = False
            Else
                e.HasMorePages = True
            End If
            PrintingObjectTypeIndex += 1
            PrintingObjectTypeIndexChanged = True
        Else
            e.HasMorePages = True
            PrintingObjectTypeIndexChanged = False
        End If
    End Sub


    ''' <summary>
    ''' Estimates page counts from the column widths and row heights. Horizontally, the scaled
    ''' non-repeat width is divided by the content width left after the repeat columns and rounded
    ''' up. For example, 300 mm total with 40 mm repeat gives 1024 and 750 - 157 = 593, so 2 pages.
    ''' Vertically, the content height is cut to whole rows. For example, 600 with 16-unit rows fits
    ''' 37 rows = 592, and 1000 of rows needs 2 pages.
    ''' </summary>
    Private Sub GetTotalPageCount(ByVal table As DataTable)
        Dim printObjectTotalWidth As Integer = 0
        Dim printObjectRepeatWidth As Integer = 0


        For Each column As DataColumn In table.Columns
            'Set The ColumnWidth
            Dim ColumnWidth As Integer = CInt(column.ExtendedProperties("ColumnWidth"))
            printObjectTotalWidth += ColumnWidth
            If CBool(column.ExtendedProperties("Repeat")) Then
                printObjectRepeatWidth += ColumnWidth
            End If
        Next
        'Staring the column-wide processing into multi pages
        Dim printObjectWidth As Integer = CInt((printObjectTotalWidth - printObjectRepeatWidth) * multipleFactor)
        Dim contentWidth As Integer = CInt((PageContentWidth - printObjectRepeatWidth * multipleFactor))
        ' A width that fits within one page's content area needs exactly one horizontal page.
        ' Otherwise the division is truncated and one page is added for any remainder.
        If printObjectWidth < contentWidth Then
            TotalHorizontalPageCount = 1
        Else
            TotalHorizontalPageCount = CInt(Fix(printObjectWidth / contentWidth))
            If (printObjectWidth Mod contentWidth) <> 0 Then
                TotalHorizontalPageCount += 1
            End If
        End If
        Dim totalHeight As Integer = 0
        For Each row As DataRow In table.Rows
            totalHeight += retrieveData.GetRowHeightCount(row) * retrieveData.DefaultRowHeight
        Next
        ' A table with no rows (or rows of zero height) still gets one vertical page, so its
        ' header is printed.
        If totalHeight = 0 Then
            TotalVerticalPageCount = 1
            Return
        End If

        'Staring the row-wide processing into multi pages
        Dim pageHeadHeight As Integer = DefaultPageHeaderHeight
        Dim gridHeadHeight As Integer = DefaultGridHeaderHeight
        Dim pageBottomHeight As Integer = DefaultPageBottomHeight
        Dim contentHeight As Integer = TotalPageHeight - (TopMargin + pageHeadHeight + gridHeadHeight + pageBottomHeight + BottomMargin)
        Dim pageRowHeadcount As Double = retrieveData.DefaultRowHeight * Math.Floor(contentHeight / retrieveData.DefaultRowHeight)
        TotalVerticalPageCount = CInt(Math.Ceiling(totalHeight / pageRowHeadcount))
    End Sub

    ''' <summary>
    ''' GDI version of the page header. It draws the optional title block at the same row offsets as
    ''' the PDF header, then the table title, then the column headers. Here DrawString centres and
    ''' wraps the header text inside each cell rectangle, so multi-line headers need no manual line
    ''' placement. The scenario and title come from GetScenarioName and GetTableTitle.
    ''' </summary>
    Private Sub DrawGridHeader(ByVal table As DataTable, ByVal g As System.Drawing.Graphics)
        If FlarenetApplication.Instance.GetPreferences().PrintHeader Then
            Dim titleFont As New Font(retrieveData.DefaultPrintingFont.FontFamily, retrieveData.DefaultPrintingFont.Size + 4, System.Drawing.FontStyle.Bold, retrieveData.DefaultPrintingFont.Unit)
            g.DrawString("Aspen Flare System Analyzer", titleFont, DefaultForeBrush, LeftMargin + (PageContentWidth / 3), TopMargin)
            Dim LogodBmp As New Bitmap(FnetResources.Resources.ixrerio_white)
            g.DrawImage(LogodBmp, LeftMargin + PageContentWidth - LogodBmp.Width, TopMargin)
            g.DrawString(FnetResources.Resources.Print_Version + "38.0.0.380", retrieveData.DefaultPrintingFont, DefaultForeBrush, LeftMargin + (PageContentWidth / 2), TopMargin + retrieveData.DefaultRowHeight * 2)
            g.DrawString(FnetResources.Resources.Print_UserName, retrieveData.DefaultPrintingFont, DefaultForeBrush, LeftMargin, TopMargin + retrieveData.DefaultRowHeight * 3)
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.UserName, retrieveData.DefaultPrintingFont, DefaultForeBrush, LeftMargin + 100, TopMargin + retrieveData.DefaultRowHeight * 3)
            g.DrawString(FnetResources.Resources.Print_JobCode, retrieveData.DefaultPrintingFont, DefaultForeBrush, LeftMargin, TopMargin + retrieveData.DefaultRowHeight * 4)
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.JobCode, retrieveData.DefaultPrintingFont, DefaultForeBrush, LeftMargin + 100, TopMargin + retrieveData.DefaultRowHeight * 4)
            g.DrawString(FnetResources.Resources.Print_Project, retrieveData.DefaultPrintingFont, DefaultForeBrush, LeftMargin, TopMargin + retrieveData.DefaultRowHeight * 5)
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.Project, retrieveData.DefaultPrintingFont, DefaultForeBrush, LeftMargin + 100, TopMargin + retrieveData.DefaultRowHeight * 5)
            g.DrawString(FnetResources.Resources.Print_Description, retrieveData.DefaultPrintingFont, DefaultForeBrush, LeftMargin, TopMargin + retrieveData.DefaultRowHeight * 6)
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.Description.Replace(vbCrLf, " "), retrieveData.DefaultPrintingFont, DefaultForeBrush, LeftMargin + 100, TopMargin + retrieveData.DefaultRowHeight * 6)
            If table.TableName.IndexOf("_") > -1 Then
                g.DrawString(FnetResources.Resources.Print_Scenario, retrieveData.DefaultPrintingFont, DefaultForeBrush, LeftMargin, TopMargin + retrieveData.DefaultRowHeight * 7)
                g.DrawString(Me.GetScenarioName(table), retrieveData.DefaultPrintingFont, DefaultForeBrush, LeftMargin + 100, TopMargin + retrieveData.DefaultRowHeight * 7)
            End If
            Dim titleTextFont As New Font(retrieveData.DefaultPrintingFont, System.Drawing.FontStyle.Bold)
            g.DrawString(If(table.TableName.IndexOf("_") > -1, Me.GetTableTitle(table), table.TableName.Trim()), titleTextFont, DefaultForeBrush, New RectangleF(CSng(LeftMargin + PageContentWidth / 2), TopMargin + retrieveData.DefaultRowHeight * 10, PageContentWidth, retrieveData.DefaultRowHeight))
        Else
            Dim titleTextFont As New Font(retrieveData.DefaultPrintingFont, System.Drawing.FontStyle.Bold)
            g.DrawString(If(table.TableName.IndexOf("_") > -1, Me.GetTableTitle(table), table.TableName.Trim()), titleTextFont, DefaultForeBrush, New RectangleF(CSng(LeftMargin + PageContentWidth / 2), TopMargin, PageContentWidth, retrieveData.DefaultRowHeight))
        End If
        Dim cellHeadBackground As New SolidBrush(Color.LightGray)
        Dim cellForeBrush As New SolidBrush(Color.Black)
        Dim cellHeadFont As New Font(retrieveData.DefaultPrintingFont, System.Drawing.FontStyle.Bold)
        Dim cellHeadFormat As New StringFormat(StringFormatFlags.MeasureTrailingSpaces)
        cellHeadFormat.Alignment = StringAlignment.Center
        Dim gridX As Single = LeftMargin
        Dim gridHeadHeight As Integer = DefaultGridHeaderHeight
        ' As in the PDF header, the index is still 0 on the first horizontal page of a band
        ' because DrawGridRows increments it afterwards. Repeat columns are therefore drawn only
        ' on later horizontal pages.
        If CurrentHorizontalPageIndex <> 0 Then
            For Each column As DataColumn In table.Columns
                If CBool(column.ExtendedProperties("Repeat")) Then
                    Dim ColumnText As String = ResourceHelper.GetString("Column_" + column.ColumnName)
                    If ColumnText.StartsWith("Column_") Then ColumnText = column.ColumnName
                    If String.IsNullOrEmpty(ColumnText) Then ColumnText = column.ColumnName
                    Dim ColumnWidth As Integer = CInt(column.ExtendedProperties("ColumnWidth"))
                    ColumnWidth = CInt(ColumnWidth * multipleFactor)
                    Dim rect As New Rectangle(gridX, TopMargin + DefaultPageHeaderHeight, ColumnWidth, gridHeadHeight)
                    If gridX + ColumnWidth <= TotalPageWidth - RightMargin Then
                        g.FillRectangle(cellHeadBackground, rect)
                        g.DrawRectangle(New Pen(Color.Black), rect)
                        g.DrawString(ColumnText, cellHeadFont, cellForeBrush, rect, cellHeadFormat)
                        gridX += ColumnWidth
                    Else
                        Return
                    End If
                End If
            Next
        End If
        For i As Integer = InitialColumnIndex To table.Columns.Count - 1
            Dim ColumnText As String = ResourceHelper.GetString("Column_" + table.Columns(i).ColumnName)
            If ColumnText.StartsWith("Column_") Then ColumnText = table.Columns(i).ColumnName
            If String.IsNullOrEmpty(ColumnText) Then ColumnText = table.Columns(i).ColumnName
            Dim unit As String = CStr(table.Columns(i).ExtendedProperties("UnitType"))
            If Not String.IsNullOrEmpty(unit) Then
                ColumnText = ColumnText & vbCrLf & "(" & FlarenetFramework.XmlUtility.GetUnitString(unit) & ")"
            End If
            Dim ColumnWidth As Integer = CInt(table.Columns(i).ExtendedProperties("ColumnWidth"))
            ColumnWidth = CInt(ColumnWidth * multipleFactor)
            Dim rect As New Rectangle(gridX, TopMargin + DefaultPageHeaderHeight, ColumnWidth, gridHeadHeight)
            If gridX + ColumnWidth <= TotalPageWidth - RightMargin Then
                g.FillRectangle(cellHeadBackground, rect)
                g.DrawRectangle(New Pen(Color.Black), rect)
                g.DrawString(ColumnText, cellHeadFont, cellForeBrush, rect, cellHeadFormat)
                gridX += ColumnWidth
            Else
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Joins every underscore-separated part except the last, putting underscores back between
    ''' them. For example, "A_B_Pipes" gives "A_B". A name with no underscore gives an empty string.
    ''' </summary>
    Private Function GetScenarioName(ByVal table As DataTable) As String
        Dim ScenarioName As String = String.Empty
        Dim names As String() = table.TableName.Split("_"c)
        For i As Integer = 0 To names.GetUpperBound(0) - 1 Step 1
            ScenarioName += names(i)
            If i + 1 <> names.Length - 1 Then
                ScenarioName += "_"
            End If
        Next
        Return ScenarioName
    End Function

    ''' <summary>
    ''' Returns the part after the last underscore, so "A_B_Pipes" gives "Pipes". A name without an
    ''' underscore is returned whole.
    ''' </summary>
    Private Function GetTableTitle(ByVal table As DataTable) As String
        Dim TableTitle As String = String.Empty
        Dim names As String() = table.TableName.Split("_"c)
        Return names(names.Length - 1)

    End Function

    ''' <summary>
    ''' GDI counterpart of DrawPDFRows, with the same paging rules and fit checks. It also looks up
    ''' a validation table with the same name and colours flagged cells red. When no such table
    ''' exists, dtPaint stays an empty table and every cell uses the default brush.
    ''' </summary>
    Private Sub DrawGridRows(ByVal table As DataTable, ByVal g As System.Drawing.Graphics)
        If CurrentHorizontalPageIndex < TotalHorizontalPageCount Then
            CurrentHorizontalPageIndex += 1
        End If
        Dim textBrush As New SolidBrush(Color.LightGray)
        Dim pMetricLineMajor As New Pen(Color.Black, 1)
        Dim printAll As Boolean = False
        Dim dtPaint As New DataTable()
        Dim gridColIdx As Integer = InitialColumnIndex
        Dim gridHeadHeight As Integer = DefaultGridHeaderHeight
        Dim pageHeadHeight As Integer = DefaultPageHeaderHeight
        Dim contentY As Integer = TopMargin + pageHeadHeight + gridHeadHeight
        Dim pageBottomHeight As Integer = DefaultPageBottomHeight
        If DataValidationResult.Tables.Count > 0 AndAlso DataValidationResult.Tables.Contains(table.TableName) Then
            dtPaint = DataValidationResult.Tables(table.TableName)
        End If
        Dim i As Integer
        For i = InitialRowIndex To table.Rows.Count - 1
            Dim row As DataRow = table.Rows(i)
            Dim gridX As Integer = LeftMargin
            Dim rowHeight As Integer = retrieveData.GetRowHeightCount(row) * retrieveData.DefaultRowHeight
            Dim nextRowHeight As Integer = 0
            If i < table.Rows.Count - 1 Then
                nextRowHeight = retrieveData.GetRowHeightCount(table.Rows(i + 1)) * retrieveData.DefaultRowHeight
            End If
            If CurrentHorizontalPageIndex <> 1 Then
                'draw the repeat column content
                If contentY + rowHeight <= TotalPageHeight - BottomMargin - pageBottomHeight Then
                    For Each column As DataColumn In table.Columns
                        If CBool(column.ExtendedProperties("Repeat")) Then
                            Dim alignType As Integer = CInt(column.ExtendedProperties("Alignment"))
                            Dim columnName As String = column.ColumnName
                            Dim columnWidth As Integer = CInt(column.ExtendedProperties("ColumnWidth"))
                            columnWidth = CInt(columnWidth * multipleFactor)
                            Dim rect As New Rectangle(gridX, contentY, columnWidth, rowHeight)
                            g.DrawLine(pMetricLineMajor, rect.X, rect.Y, rect.X, rect.Y + rect.Height)
                            g.DrawLine(pMetricLineMajor, rect.X + rect.Width, rect.Y, rect.X + rect.Width, rect.Y + rect.Height)
                            If (contentY + rowHeight + nextRowHeight > TotalPageHeight - BottomMargin - pageBottomHeight) OrElse (i = table.Rows.Count - 1) Then
                                g.DrawLine(pMetricLineMajor, rect.X, rect.Y + rect.Height, rect.X + rect.Width, rect.Y + rect.Height)
                            End If
                            ' cellformat is the shared DefaultCellformat object, not a copy, so
                            ' its alignment is reset to Near for every cell. Otherwise the
                            ' previous cell's alignment would carry over.
                            Dim cellformat As StringFormat = DefaultCellformat
                            cellformat.Alignment = StringAlignment.Near
                            If alignType = 2 Then
                                cellformat.Alignment = StringAlignment.Far
                            End If
                            If alignType = 1 Then
                                cellformat.Alignment = StringAlignment.Center
                            End If
                            ' The flag table is read at the same row index and column position as
                            ' the printed cell, which relies on ValidatePressureFlowData having
                            ' produced a copy of identical shape.
                            If dtPaint.Rows.Count > 0 AndAlso dtPaint.Rows(i)(table.Columns.IndexOf(column)).ToString().Equals("1") Then
                                textBrush = New SolidBrush(Color.Red)
                            Else
                                textBrush = DefaultForeBrush
                            End If
                            g.DrawString(table.Rows(i)(column.Ordinal).ToString(), retrieveData.DefaultPrintingFont, textBrush, rect, cellformat)
                            gridX += columnWidth
                        End If
                    Next
                End If
            End If
            For j As Integer = gridColIdx To table.Columns.Count - 1
                Dim AlignType As Integer = CInt(table.Columns(j).ExtendedProperties("Alignment"))
                Dim columnWidth As Integer = CInt(table.Columns(j).ExtendedProperties("ColumnWidth"))
                columnWidth = CInt(columnWidth * multipleFactor)
                Dim rect As New Rectangle(gridX, contentY, columnWidth, rowHeight)
                If gridX + columnWidth <= TotalPageWidth - RightMargin Then
                    If contentY + rowHeight <= TotalPageHeight - BottomMargin - pageBottomHeight Then
                        g.DrawLine(pMetricLineMajor, rect.X, rect.Y, rect.X, rect.Y + rect.Height)
                        g.DrawLine(pMetricLineMajor, rect.X + rect.Width, rect.Y, rect.X + rect.Width, rect.Y + rect.Height)
                        If (contentY + rowHeight + nextRowHeight > TotalPageHeight - BottomMargin - pageBottomHeight) OrElse (i = table.Rows.Count - 1) Then
                            g.DrawLine(pMetricLineMajor, rect.X, rect.Y + rect.Height, rect.X + rect.Width, rect.Y + rect.Height)
                        End If
                        Dim cellformat As StringFormat = DefaultCellformat
                        cellformat.Alignment = StringAlignment.Near
                        If AlignType = 2 Then
                            cellformat.Alignment = StringAlignment.Far
                        End If
                        If AlignType = 1 Then
                            cellformat.Alignment = StringAlignment.Center
                        End If
                        If dtPaint.Rows.Count > 0 AndAlso dtPaint.Rows(i)(j).ToString().Equals("1") Then
                            textBrush = New SolidBrush(Color.Red)
                        Else
                            textBrush = DefaultForeBrush
                        End If
                        g.DrawString(row(j).ToString(), retrieveData.DefaultPrintingFont, textBrush, rect, cellformat)
                    Else
                        ' A row that does not fit vertically ends the page. The next band's
                        ' starting row is applied in OnePagePrintFinished only on the last
                        ' horizontal page.
                        OnePagePrintFinished(g, i)
                        Return
                    End If
                Else
                    If printAll Then
                        Exit For
                    End If
                    printAll = True
                    ' The first horizontal overflow on the page sets the next page's start column.
                    ' Later rows exit at their own overflow without changing it.
                    InitialColumnIndex = j
                    Exit For
                End If
                gridX += columnWidth
            Next
            contentY += rowHeight

        Next
        OnePagePrintFinished(g, i)
    End Sub

    ''' <summary>
    ''' Same footer and page advance as the PDF overload. It does not decide whether more pages
    ''' follow, because DrawPage does that from the updated indices.
    ''' </summary>
    Private Sub OnePagePrintFinished(ByVal g As System.Drawing.Graphics, ByVal nextRowIndex As Integer)
        If FlarenetApplication.Instance.GetPreferences().PrintFooter Then
            Dim pMetricLineMajor As New Pen(Color.Black, 1)
            g.DrawLine(pMetricLineMajor, LeftMargin, TotalPageHeight - DefaultPageBottomHeight - BottomMargin, LeftMargin + PageContentWidth, TotalPageHeight - DefaultPageBottomHeight - BottomMargin)
            Dim projectTitle As String = FlarenetApplication.Instance.CurrentCase.CaseFileName
            projectTitle = projectTitle + ChrW(Keys.Tab) + String.Format(CultureInfo.CurrentCulture, "Page {0} of {1}", (CurrentVerticalPageIndex - 1) * TotalHorizontalPageCount + CurrentHorizontalPageIndex, TotalHorizontalPageCount * TotalVerticalPageCount)
            g.DrawString(projectTitle, retrieveData.DefaultPrintingFont, DefaultForeBrush, New RectangleF(LeftMargin, TotalPageHeight - DefaultPageBottomHeight - BottomMargin + retrieveData.DefaultRowHeight, PageContentWidth, retrieveData.DefaultRowHeight))
            g.DrawString("Printed At " + DateTime.Now.ToString(CultureInfo.CurrentCulture.DateTimeFormat), retrieveData.DefaultPrintingFont, DefaultForeBrush, New RectangleF(LeftMargin, TotalPageHeight - DefaultPageBottomHeight - BottomMargin + retrieveData.DefaultRowHeight * 2, PageContentWidth, retrieveData.DefaultRowHeight))
        End If

        ' After the last horizontal page of any band except the last, the position moves down one
        ' band, back to column 0, starting at the first row that did not fit.
        If CurrentHorizontalPageIndex = TotalHorizontalPageCount AndAlso CurrentVerticalPageIndex <> TotalVerticalPageCount Then
            CurrentHorizontalPageIndex = 0
            If CurrentVerticalPageIndex < TotalVerticalPageCount Then
                CurrentVerticalPageIndex += 1
            End If
            InitialColumnIndex = 0
            InitialRowIndex = nextRowIndex
        End If
    End Sub
    Private Sub UltraButtonText_Click(sender As Object, e As EventArgs) Handles UltraButtonText.Click
        PrintToText()
    End Sub

    Private Sub UltraButtonPDF_Click(sender As Object, e As EventArgs) Handles UltraButtonPDF.Click
        PrintToPDF()
    End Sub
    ''' <summary>
    ''' Saves the caption of every checked box and the composition type's display text.
    ''' InitializePrintOptions matches the same strings when the form opens again, so a changed
    ''' caption stops the saved option from being restored.
    ''' </summary>
    Private Sub FormPrint_Closing(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closing
        Dim options As New List(Of String)
        If CBool(FlarenetEditBoxComponent.Value) Then
            options.Add(FlarenetEditBoxComponent.Caption)
        End If
        If CBool(FlarenetEditBoxScenario.Value) Then
            options.Add(FlarenetEditBoxScenario.Caption)
        End If
        If CBool(FlarenetEditBoxPipe.Value) Then
            options.Add(FlarenetEditBoxPipe.Caption)
        End If
        If CBool(FlarenetEditBoxFitting.Value) Then
            options.Add(FlarenetEditBoxFitting.Caption)
        End If
        If CBool(FlarenetEditBoxSource.Value) Then
            options.Add(FlarenetEditBoxSource.Caption)
        End If
        If CBool(FlarenetEditBoxNode.Value) Then
            options.Add(FlarenetEditBoxNode.Caption)
        End If
        If CBool(FlarenetEditBoxMessages.Value) Then
            options.Add(FlarenetEditBoxMessages.Caption)
        End If
        If CBool(FlarenetEditBoxPressureFlowSummary.Value) Then
            options.Add(FlarenetEditBoxPressureFlowSummary.Caption)
        End If
        If CBool(FlarenetEditBoxCompositions.Value) Then
            options.Add(FlarenetEditBoxCompositions.Caption)
        End If
        If CBool(FlarenetEditBoxPhysicalProperties.Value) Then
            options.Add(FlarenetEditBoxPhysicalProperties.Caption)
        End If
        If CBool(FlarenetEditBoxComponentDatabase.Value) Then
            options.Add(FlarenetEditBoxComponentDatabase.Caption)
        End If
        If CBool(FlarenetEditBoxPipeFittingDatabase.Value) Then
            options.Add(FlarenetEditBoxPipeFittingDatabase.Caption)
        End If
        If CBool(FlarenetEditBoxPipeScheduleDatabase.Value) Then
            options.Add(FlarenetEditBoxPipeScheduleDatabase.Caption)
        End If
        If CBool(FlarenetEditBoxAllScenarios.Value) Then
            options.Add(FlarenetEditBoxAllScenarios.Caption)
        End If
        Dim selections As IList(Of TextValuePair) = DirectCast(FlarenetEditBoxCompositionType.DataSource, IList(Of TextValuePair))
        If selections IsNot Nothing Then
            ' Only the values 0 and 1 are saved, and only while the box holds exactly two entries.
            If selections.Count = 2 Then

                If FlarenetEditBoxCompositionType.Value = 0 Then
                    options.Add(selections(0).Text)
                ElseIf FlarenetEditBoxCompositionType.Value = 1 Then
                    options.Add(selections(1).Text)
                End If
            End If
        End If
        FlarenetApplication.Instance.UpdatePrintOptions(options)
    End Sub

    ''' <summary>
    ''' Binds the composition-type box to two entries: "Molar Fraction" with Value 0 and "Mass
    ''' Fraction" with Value 1, and selects 0. The output routines treat Value 0 as mole fractions
    ''' and any other value as mass fractions.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)
        Dim selections As New DataTable()
        selections.Columns.Add("Text", GetType(String))
        selections.Columns.Add("Value", GetType(Integer))
        Dim dataRow1 As DataRow = selections.NewRow()
        dataRow1(0) = "Molar Fraction"
        dataRow1(1) = 0
        selections.Rows.Add(dataRow1)
        Dim dataRow2 As DataRow = selections.NewRow()
        dataRow2(0) = "Mass Fraction"
        dataRow2(1) = 1
        selections.Rows.Add(dataRow2)
        FlarenetEditBoxCompositionType.DataSource = TextValuePair.GetCollectionFromDataTable(selections)
        FlarenetEditBoxCompositionType.DisplayMember = "Text"
        FlarenetEditBoxCompositionType.ValueMember = "Value"
        FlarenetEditBoxCompositionType.Value = 0
    End Sub
    'MM (here 'MM' stands for 'Margins') ,to make it simpile,we convert 
    'them to  corresponding integer type
    Private TopMargin As Integer = 0
    ''' <summary>
    ''' Margins and page sizes are in hundredths of an inch, set by InitializePrintingConstants for
    ''' printing or InitializePDFConstants for PDF.
    ''' </summary>
    Private BottomMargin As Integer = 0
    Private LeftMargin As Integer = 0
    Private RightMargin As Integer = 0
    Private TotalPageWidth As Integer = 0
    Private TotalPageHeight As Integer = 0
    Private PageContentWidth As Integer = 0
    Private PageContentHeight As Integer = 0
    ''' <summary>
    ''' Estimated page counts for the table being paged, from GetTotalPageCount. DrawPDFRows may
    ''' raise the horizontal count by one.
    ''' </summary>
    Private TotalHorizontalPageCount As Integer = 0
    Private TotalVerticalPageCount As Integer = 0
    ''' <summary>
    ''' The current page position. The horizontal index is 0 before the first page of a band, and
    ''' the vertical index is 1-based.
    ''' </summary>
    Private CurrentHorizontalPageIndex As Integer = 0
    Private CurrentVerticalPageIndex As Integer = 1
    ''' <summary>
    ''' The first column and first row to draw on the next page, moved forward by the row routines
    ''' and OnePagePrintFinished.
    ''' </summary>
    Private InitialColumnIndex As Integer = 0
    Private InitialRowIndex As Integer = 0
    ''' <summary>
    ''' One StringFormat shared by every GDI cell. It keeps text on one line, and its trimming is
    ''' set to an ellipsis in the initialisation routines.
    ''' </summary>
    Private DefaultCellformat As New System.Drawing.StringFormat(System.Drawing.StringFormatFlags.NoWrap Or System.Drawing.StringFormatFlags.LineLimit)
    Private DefaultForeBrush As New System.Drawing.SolidBrush(System.Drawing.Color.Black)
    ''' <summary>
    ''' Flag tables from ValidatePressureFlowData, looked up by table name in DrawGridRows.
    ''' </summary>
    Private DataValidationResult As New DataSet()
    ''' <summary>
    ''' Must equal the number of tables in PrintingObjectTotalData, because DrawPage uses it to
    ''' detect the last table.
    ''' </summary>
    Private PrintingObjectTypeCount As Integer = 0
    Private PrintingObjectTypeIndex As Integer = 0
    Private PrintingObjectTotalData As New DataSet()
    Private ObjectCurrentDataSource As System.Data.DataTable
    ''' <summary>
    ''' Starts True so the first PrintPage loads a table. DrawPage sets it True after a table's last
    ''' page and False otherwise.
    ''' </summary>
    Private PrintingObjectTypeIndexChanged As Boolean = True
    ''' <summary>
    ''' Shared across instances, so the selected printer persists between openings of the dialog.
    ''' </summary>
    Public Shared Printer As New System.Windows.Forms.PrintDialog
    ''' <summary>
    ''' 100 / 25.4, which scales column widths stored in millimetres to hundredths of an inch.
    ''' </summary>
    Private multipleFactor As Double = 3.937007874015748
    'These variables are designed for PDF export
    Private DefaultPageHeaderHeight As Integer = 0
    Private DefaultGridHeaderHeight As Integer = 0
    Private DefaultPageBottomHeight As Integer = 0
    ''' <summary>
    ''' Set by DrawPDFRows and cleared for each table by ResetPrintingObjectIterator; see
    ''' DrawPDFRows for why it limits the extra horizontal page.
    ''' </summary>
    Private HorizontalPageCountFixFlag As Boolean = False
    ''' <summary>
    ''' Supplies every data table, the shared printing font and the row height used above.
    ''' </summary>
    Private retrieveData As New RetrieveData()

End Class
