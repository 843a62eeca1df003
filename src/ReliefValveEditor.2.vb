Option Explicit On
Imports DataServices
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid
Imports WPD = Infragistics.Windows.Editors
Imports Infragistics.Documents.Excel
Imports Infragistics.Controls.Editors
Imports System.Windows
Imports System.Windows.Controls
Imports WpfDialogs.SDUIinfoButton
Imports WpfDialogs.ValveSizingDialog
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports Infragistics.Windows
Imports WpdDataPresenter = Infragistics.Windows.DataPresenter
Imports WpdEvents = Infragistics.Windows.DataPresenter.Events
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Globalization
Partial Public Class ReliefValveEditor
    Inherits FormEditorBase
    Implements INotifyPropertyChanged

    Friend WithEvents UltraButtonCopyTo As Button
    Friend WithEvents UltraButtonCloneFrom As Button
    Friend WithEvents UltraButtonOK As Button
    Friend WithEvents btnSizing As Button
    Friend WithEvents tabControl As System.Windows.Controls.TabControl
    Friend WithEvents FlarenetEditBoxName As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxLocation As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxIgnore As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxMAWP As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxContingency As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxRelievingPressure As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxInletTempSpec As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxMABP As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxOutletTemperature As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxMassFlow As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxRatedFlow As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxRelievingPressureAuto As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxInletTempSpecType As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxMABPAuto As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxRatedFlowAuto As FlarenetEditBox
    Friend WithEvents UltraButtonSetRelievingPressure As Button
    Friend WithEvents UltraButtonSetMABP As Button
    Friend WithEvents UltraButtonSetOutTemperature As Button
    Friend WithEvents UltraButtonSetRatedFlow As Button
    Friend WithEvents FlarenetEditBoxCpCv As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxCompressibility As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxFlangeDiameter As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxValveCount As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxOrificeAreaPerValve As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxValveType As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxMechPres As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxOrificeAreaPerValveType As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxCustomAIVAttenuation As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxFluidType As FlarenetEditBox
    Friend WithEvents UltraButtonClone As Button
    Friend WithEvents FlarenetEditBoxVLEMethod As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxFittingLossMethod As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxIsothermalPressureDrop As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxTwoPhaseCorrection As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxMethod As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxCompressibleTransition As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxIsentropicFlash As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxIsentropicEfficiency As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxCalculationCode As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxFluidState As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxSizingMethod As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxBackPressure As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxVaporkd As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxMultiPhaseKd As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxLiquidKd As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxKb As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxRuptureDisk As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxRestrictedLiftCheck As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxRestrictedLiftFrac As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxVapourFraction As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxVapourMolWt As FlarenetEditBox
    Friend WithEvents pipeGrid As WpdDataPresenter.XamDataGrid
    Friend WithEvents btnAddSegment As Button
    Friend WithEvents btnInsert As Button
    Friend WithEvents btnDelete As Button
    Friend WithEvents btnFitting As Button

    ''' <summary>
    ''' Guards InitializeComponent so a second call does not rebuild the controls and add every tab
    ''' again.
    ''' </summary>
    Private _contentLoaded As Boolean

    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True

        UltraButtonCopyTo = New Button With {.Name = "UltraButtonCopyTo", .Content = "Copy To..."}
        UltraButtonCloneFrom = New Button With {.Name = "UltraButtonCloneFrom", .Content = "Clone From..."}
        UltraButtonOK = New Button With {.Name = "UltraButtonOK", .Content = "OK"}
        btnSizing = New Button With {.Name = "btnSizing", .Content = "Sizing..."}
        AddHandler btnSizing.Click, AddressOf btnSizing_Click

        tabControl = New System.Windows.Controls.TabControl With {.Name = "tabControl"}

        FlarenetEditBoxName = New FlarenetEditBox With {.Name = "FlarenetEditBoxName"}
        FlarenetEditBoxLocation = New FlarenetEditBox With {.Name = "FlarenetEditBoxLocation"}
        FlarenetEditBoxOutlet = New FlarenetEditBox With {.Name = "FlarenetEditBoxOutlet"}
        FlarenetEditBoxOutletAt = New FlarenetEditBox With {.Name = "FlarenetEditBoxOutletAt"}
        FlarenetEditBoxIgnore = New FlarenetEditBox With {.Name = "FlarenetEditBoxIgnore"}
        AddTab("Connections", FlarenetEditBoxName, FlarenetEditBoxLocation, FlarenetEditBoxOutlet, FlarenetEditBoxOutletAt, FlarenetEditBoxIgnore)

        FlarenetEditBoxMAWP = New FlarenetEditBox With {.Name = "FlarenetEditBoxMAWP"}
        FlarenetEditBoxContingency = New FlarenetEditBox With {.Name = "FlarenetEditBoxContingency"}
        FlarenetEditBoxRelievingPressure = New FlarenetEditBox With {.Name = "FlarenetEditBoxRelievingPressure"}
        FlarenetEditBoxInletTempSpec = New FlarenetEditBox With {.Name = "FlarenetEditBoxInletTempSpec"}
        FlarenetEditBoxMABP = New FlarenetEditBox With {.Name = "FlarenetEditBoxMABP"}
        FlarenetEditBoxOutletTemperature = New FlarenetEditBox With {.Name = "FlarenetEditBoxOutletTemperature"}
        FlarenetEditBoxMassFlow = New FlarenetEditBox With {.Name = "FlarenetEditBoxMassFlow"}
        FlarenetEditBoxRatedFlow = New FlarenetEditBox With {.Name = "FlarenetEditBoxRatedFlow"}
        FlarenetEditBoxRelievingPressureAuto = New FlarenetEditBox With {.Name = "FlarenetEditBoxRelievingPressureAuto"}
        FlarenetEditBoxInletTempSpecType = New FlarenetEditBox With {.Name = "FlarenetEditBoxInletTempSpecType"}
        FlarenetEditBoxMABPAuto = New FlarenetEditBox With {.Name = "FlarenetEditBoxMABPAuto"}
        FlarenetEditBoxRatedFlowAuto = New FlarenetEditBox With {.Name = "FlarenetEditBoxRatedFlowAuto"}
        UltraButtonSetRelievingPressure = New Button With {.Name = "UltraButtonSetRelievingPressure", .Content = "Set"}
        UltraButtonSetMABP = New Button With {.Name = "UltraButtonSetMABP", .Content = "Set"}
        UltraButtonSetOutTemperature = New Button With {.Name = "UltraButtonSetOutTemperature", .Content = "Set"}
        UltraButtonSetRatedFlow = New Button With {.Name = "UltraButtonSetRatedFlow", .Content = "Set"}
        AddTab("Conditions", FlarenetEditBoxMAWP, FlarenetEditBoxContingency, FlarenetEditBoxRelievingPressure, FlarenetEditBoxInletTempSpec,
               FlarenetEditBoxMABP, FlarenetEditBoxOutletTemperature, FlarenetEditBoxMassFlow, FlarenetEditBoxRatedFlow,
               FlarenetEditBoxRelievingPressureAuto, FlarenetEditBoxInletTempSpecType, FlarenetEditBoxMABPAuto, FlarenetEditBoxRatedFlowAuto,
               UltraButtonSetRelievingPressure, UltraButtonSetMABP, UltraButtonSetOutTemperature, UltraButtonSetRatedFlow)

        FlarenetEditBoxCpCv = New FlarenetEditBox With {.Name = "FlarenetEditBoxCpCv"}
        FlarenetEditBoxCompressibility = New FlarenetEditBox With {.Name = "FlarenetEditBoxCompressibility"}
        FlarenetEditBoxFlangeDiameter = New FlarenetEditBox With {.Name = "FlarenetEditBoxFlangeDiameter"}
        FlarenetEditBoxValveCount = New FlarenetEditBox With {.Name = "FlarenetEditBoxValveCount"}
        FlarenetEditBoxOrificeAreaPerValve = New FlarenetEditBox With {.Name = "FlarenetEditBoxOrificeAreaPerValve"}
        FlarenetEditBoxValveType = New FlarenetEditBox With {.Name = "FlarenetEditBoxValveType"}
        FlarenetEditBoxMechPres = New FlarenetEditBox With {.Name = "FlarenetEditBoxMechPres"}
        FlarenetEditBoxOrificeAreaPerValveType = New FlarenetEditBox With {.Name = "FlarenetEditBoxOrificeAreaPerValveType"}
        FlarenetEditBoxCustomAIVAttenuation = New FlarenetEditBox With {.Name = "FlarenetEditBoxCustomAIVAttenuation"}
        AddTab("Sizing", FlarenetEditBoxCpCv, FlarenetEditBoxCompressibility, FlarenetEditBoxFlangeDiameter, FlarenetEditBoxValveCount,
               FlarenetEditBoxOrificeAreaPerValve, FlarenetEditBoxValveType, FlarenetEditBoxMechPres, FlarenetEditBoxOrificeAreaPerValveType,
               FlarenetEditBoxCustomAIVAttenuation)

        FlarenetEditBoxBasis = New FlarenetEditBox With {.Name = "FlarenetEditBoxBasis"}
        FlarenetEditBoxMolWt = New FlarenetEditBox With {.Name = "FlarenetEditBoxMolWt"}
        FlarenetEditBoxFluidType = New FlarenetEditBox With {.Name = "FlarenetEditBoxFluidType"}
        UltraGridComposition = New WpdDataPresenter.XamDataGrid With {.Name = "UltraGridComposition"}
        UltraButtonClone = New Button With {.Name = "UltraButtonClone", .Content = "Clone"}
        txtTotal = New WPD.XamTextEditor With {.Name = "txtTotal"}
        UltraButtonNormalise = New Button With {.Name = "UltraButtonNormalise", .Content = "Normalise"}
        AddTab("Composition", FlarenetEditBoxBasis, FlarenetEditBoxMolWt, FlarenetEditBoxFluidType, UltraGridComposition,
               UltraButtonClone, txtTotal, UltraButtonNormalise)

        FlarenetEditBoxVLEMethod = New FlarenetEditBox With {.Name = "FlarenetEditBoxVLEMethod"}
        FlarenetEditBoxFittingLossMethod = New FlarenetEditBox With {.Name = "FlarenetEditBoxFittingLossMethod"}
        FlarenetEditBoxIsothermalPressureDrop = New FlarenetEditBox With {.Name = "FlarenetEditBoxIsothermalPressureDrop"}
        FlarenetEditBoxTwoPhaseCorrection = New FlarenetEditBox With {.Name = "FlarenetEditBoxTwoPhaseCorrection"}
        FlarenetEditBoxMethod = New FlarenetEditBox With {.Name = "FlarenetEditBoxMethod"}
        FlarenetEditBoxCompressibleTransition = New FlarenetEditBox With {.Name = "FlarenetEditBoxCompressibleTransition"}
        FlarenetEditBoxIsentropicFlash = New FlarenetEditBox With {.Name = "FlarenetEditBoxIsentropicFlash"}
        FlarenetEditBoxIsentropicEfficiency = New FlarenetEditBox With {.Name = "FlarenetEditBoxIsentropicEfficiency"}
        AddTab("Methods", FlarenetEditBoxVLEMethod, FlarenetEditBoxFittingLossMethod, FlarenetEditBoxIsothermalPressureDrop,
               FlarenetEditBoxTwoPhaseCorrection, FlarenetEditBoxMethod, FlarenetEditBoxCompressibleTransition,
               FlarenetEditBoxIsentropicFlash, FlarenetEditBoxIsentropicEfficiency)

        FlarenetEditBoxCalculationCode = New FlarenetEditBox With {.Name = "FlarenetEditBoxCalculationCode"}
        FlarenetEditBoxFluidState = New FlarenetEditBox With {.Name = "FlarenetEditBoxFluidState"}
        FlarenetEditBoxSizingMethod = New FlarenetEditBox With {.Name = "FlarenetEditBoxSizingMethod"}
        FlarenetEditBoxBackPressure = New FlarenetEditBox With {.Name = "FlarenetEditBoxBackPressure"}
        FlarenetEditBoxVaporkd = New FlarenetEditBox With {.Name = "FlarenetEditBoxVaporkd"}
        FlarenetEditBoxMultiPhaseKd = New FlarenetEditBox With {.Name = "FlarenetEditBoxMultiPhaseKd"}
        FlarenetEditBoxLiquidKd = New FlarenetEditBox With {.Name = "FlarenetEditBoxLiquidKd"}
        FlarenetEditBoxKb = New FlarenetEditBox With {.Name = "FlarenetEditBoxKb"}
        FlarenetEditBoxRuptureDisk = New FlarenetEditBox With {.Name = "FlarenetEditBoxRuptureDisk"}
        FlarenetEditBoxRestrictedLiftCheck = New FlarenetEditBox With {.Name = "FlarenetEditBoxRestrictedLiftCheck"}
        FlarenetEditBoxRestrictedLiftFrac = New FlarenetEditBox With {.Name = "FlarenetEditBoxRestrictedLiftFrac"}
        FlarenetEditBoxVapourFraction = New FlarenetEditBox With {.Name = "FlarenetEditBoxVapourFraction"}
        FlarenetEditBoxVapourMolWt = New FlarenetEditBox With {.Name = "FlarenetEditBoxVapourMolWt"}
        AddTab("Rated Flow", FlarenetEditBoxCalculationCode, FlarenetEditBoxFluidState, FlarenetEditBoxSizingMethod,
               FlarenetEditBoxBackPressure, FlarenetEditBoxVaporkd, FlarenetEditBoxMultiPhaseKd, FlarenetEditBoxLiquidKd,
               FlarenetEditBoxKb, FlarenetEditBoxRuptureDisk, FlarenetEditBoxRestrictedLiftCheck, FlarenetEditBoxRestrictedLiftFrac,
               FlarenetEditBoxVapourFraction, FlarenetEditBoxVapourMolWt)

        pipeGrid = New WpdDataPresenter.XamDataGrid With {.Name = "pipeGrid"}
        AddHandler pipeGrid.InitializeRecord, AddressOf pipeGrid_InitializeRecord
        AddHandler pipeGrid.EditModeEnding, AddressOf pipeGrid_EditModeEnding
        Dim cellStyle As New System.Windows.Style(GetType(WpdDataPresenter.CellValuePresenter))
        cellStyle.Setters.Add(New System.Windows.EventSetter(System.Windows.UIElement.MouseEnterEvent, New MouseEventHandler(AddressOf cvp_OnMouseEnter)))
        pipeGrid.FieldSettings.CellValuePresenterStyle = cellStyle
        btnAddSegment = New Button With {.Name = "btnAddSegment", .Content = "Add Segment"}
        btnInsert = New Button With {.Name = "btnInsert", .Content = "Insert"}
        btnDelete = New Button With {.Name = "btnDelete", .Content = "Delete"}
        btnFitting = New Button With {.Name = "btnFitting", .Content = "Fittings..."}
        AddTab("Inlet Piping", pipeGrid, btnAddSegment, btnInsert, btnDelete, btnFitting)

        UltraGridOverallSummary = New WpdDataPresenter.XamDataGrid With {.Name = "UltraGridOverallSummary"}
        UltraGridEndSummary = New WpdDataPresenter.XamDataGrid With {.Name = "UltraGridEndSummary"}
        AddTab("Summary", UltraGridOverallSummary, UltraGridEndSummary)

        Dim buttonPanel As New StackPanel With {.Orientation = System.Windows.Controls.Orientation.Horizontal}
        buttonPanel.Children.Add(UltraButtonCopyTo)
        buttonPanel.Children.Add(UltraButtonCloneFrom)
        buttonPanel.Children.Add(UltraButtonOK)
        buttonPanel.Children.Add(btnSizing)
        DockPanel.SetDock(buttonPanel, Dock.Bottom)

        Dim root As New DockPanel
        root.Children.Add(buttonPanel)
        root.Children.Add(tabControl)
        Content = root
    End Sub

    ''' <summary>
    ''' A WPF element can have only one parent panel, so each control may be passed to only one
    ''' AddTab call. Items are stacked in the order given.
    ''' </summary>
    Private Sub AddTab(header As String, ParamArray items As System.Windows.UIElement())
        Dim panel As New StackPanel
        For Each item As System.Windows.UIElement In items
            panel.Children.Add(item)
        Next
        ' Tabs appear in the order AddTab is called. The scroll viewer keeps long tabs reachable
        ' in a small dialog.
        tabControl.Items.Add(New TabItem With {.Header = header, .Content = New ScrollViewer With {.Content = panel}})
    End Sub

    ''' <summary>
    ''' Orders pipe nominal size strings by their leading number instead of as text. For example "10
    ''' in", "2 in" and "1.5 in" sort as 1.5, 2, 10, where a text sort would give "1.5 in", "10 in",
    ''' "2 in".
    ''' </summary>
    Private Class NominalComparer
        Implements IComparer(Of String)

        ''' <summary>
        ''' Two unparsable strings compare as equal, because both become negative infinity.
        ''' </summary>
        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Dim result As Integer
            Dim xValue As Double = GetDoubleValue(x)
            Dim yValue As Double = GetDoubleValue(y)
            If xValue < yValue Then
                result = -1
            ElseIf xValue = yValue Then
                result = 0
            Else
                result = 1
            End If
            Return result
        End Function

        Private Function GetDoubleValue(s As String) As Double
            Dim result As Double
            ' Null, empty and unparsable strings all map to negative infinity, so they sort before
            ' every size.
            If String.IsNullOrEmpty(s) Then
                result = Double.NegativeInfinity
            Else
                Dim value As Double
                ' Both IIf arguments are evaluated left to right, so TryParse fills value before
                ' it is read. Only the text before the first space is parsed, with a decimal point
                ' allowed but no sign, thousands separator or exponent. For example "1.5 in" gives
                ' 1.5, while "-2", "1,000" or "1/2" give negative infinity. A leading space leaves
                ' an empty first token, so that string also parses as negative infinity.
                result = CDbl(IIf(Double.TryParse(s.Split(New Char() {" "c}).FirstOrDefault(), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, value), value, Double.NegativeInfinity))
            End If
            Return result
        End Function
    End Class
End Class
