Option Explicit On
Imports DataServices
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid
Imports WPD = Infragistics.Windows.Editors
Imports Infragistics.Documents.Excel
Imports Infragistics.Controls.Editors
Imports System.Windows
Imports System.Windows.Controls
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

    ''' <summary>
    ''' Every control field is created in code in InitializeComponent, so each one stays Nothing
    ''' until that method has run, and WithEvents lets Handles clauses attach to whichever instance
    ''' is assigned.
    ''' </summary>
    Friend WithEvents UltraButtonCopyTo As Button
    Friend WithEvents UltraButtonCloneFrom As Button
    ''' <summary>
    ''' The edit code in this class controls whether OK is enabled: pipeGrid_EditModeEnding disables
    ''' it, and EnableOKButton enables it when ValidateData returns no message. OkButton hands this
    ''' instance to the base class.
    ''' </summary>
    Friend WithEvents UltraButtonOK As Button
    ''' <summary>
    ''' SetEnablilityOfSizeButton enables this button only while some pipe segment is marked
    ''' sizeable. Its click handler writes the grid edits back before it runs the inlet line sizer.
    ''' </summary>
    Friend WithEvents btnSizing As Button
    ''' <summary>
    ''' AddTab adds each new tab to this control, so it must be created before the first AddTab
    ''' call.
    ''' </summary>
    Friend WithEvents tabControl As System.Windows.Controls.TabControl
    Friend WithEvents FlarenetEditBoxName As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxLocation As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxIgnore As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxMAWP As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxContingency As FlarenetEditBox
    ''' <summary>
    ''' InitializeComponent attaches a ValueChanged handler to this box and to the MABP, outlet
    ''' temperature, rated flow, calculation code and fluid type boxes.
    ''' </summary>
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
    ''' <summary>
    ''' InitializeComponent binds the grid's data source to the PipeSegments property. Its fields
    ''' are reached by position, so the field order in InitializeComponent must match the indexes
    ''' used in pipeGrid_InitializeRecord.
    ''' </summary>
    Friend WithEvents pipeGrid As WpdDataPresenter.XamDataGrid
    ''' <summary>
    ''' These four buttons act through ValveFormBase commands rather than click handlers, so whether
    ''' they are enabled follows the CanExecute results of those commands.
    ''' </summary>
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
        ' A window built in code is Initialized (OnInitialized runs) only at EndInit.
        Me.BeginInit()
        Resources.Add("comboStyle", New Style(GetType(WPD.XamComboEditor)))
        Resources.Add("realFieldStyle", New Style(GetType(WPD.XamTextEditor)))
        Resources.Add("compositionStyle", New Style(GetType(WPD.XamTextEditor)))

        UltraButtonCopyTo = New Button With {.Name = "UltraButtonCopyTo", .Content = "Copy To..."}
        UltraButtonCloneFrom = New Button With {.Name = "UltraButtonCloneFrom", .Content = "Clone From..."}
        UltraButtonOK = New Button With {.Name = "UltraButtonOK", .Content = "OK"}
        btnSizing = New Button With {.Name = "btnSizing", .Content = "Sizing..."}
        AddHandler btnSizing.Click, AddressOf btnSizing_Click

        tabControl = New System.Windows.Controls.TabControl With {.Name = "tabControl"}

        FlarenetEditBoxName = New FlarenetEditBox With {.Name = "FlarenetEditBoxName", .PropertyName = "Name", .Caption = "Name"}
        FlarenetEditBoxLocation = New FlarenetEditBox With {.Name = "FlarenetEditBoxLocation", .PropertyName = "Location", .Caption = "Location"}
        FlarenetEditBoxOutlet = New FlarenetEditBox With {.Name = "FlarenetEditBoxOutlet", .Caption = "Outlet"}
        FlarenetEditBoxOutletAt = New FlarenetEditBox With {.Name = "FlarenetEditBoxOutletAt", .Caption = "At"}
        FlarenetEditBoxIgnore = New FlarenetEditBox With {.Name = "FlarenetEditBoxIgnore", .PropertyName = "SrcData.Ignored", .Caption = "Ignore"}
        AddTab("Connections", FlarenetEditBoxName, FlarenetEditBoxLocation, FlarenetEditBoxOutlet, FlarenetEditBoxOutletAt, FlarenetEditBoxIgnore)

        FlarenetEditBoxMAWP = New FlarenetEditBox With {.Name = "FlarenetEditBoxMAWP", .PropertyName = "MAWP", .Caption = "MAWP"}
        FlarenetEditBoxContingency = New FlarenetEditBox With {.Name = "FlarenetEditBoxContingency", .PropertyName = "SrcData.Contingency", .Caption = "Contingency"}
        FlarenetEditBoxRelievingPressure = New FlarenetEditBox With {.Name = "FlarenetEditBoxRelievingPressure", .PropertyName = "SrcData.InletPressure", .Caption = "Relieving Pressure"}
        FlarenetEditBoxInletTempSpec = New FlarenetEditBox With {.Name = "FlarenetEditBoxInletTempSpec", .PropertyName = "SrcData.InletTemperature", .Caption = "Inlet Temperature"}
        FlarenetEditBoxMABP = New FlarenetEditBox With {.Name = "FlarenetEditBoxMABP", .PropertyName = "MABP", .Caption = "MABP"}
        FlarenetEditBoxOutletTemperature = New FlarenetEditBox With {.Name = "FlarenetEditBoxOutletTemperature", .PropertyName = "SrcData.OutletTemperature", .Caption = "Outlet Temperature"}
        FlarenetEditBoxMassFlow = New FlarenetEditBox With {.Name = "FlarenetEditBoxMassFlow", .PropertyName = "SrcData.MassFlow", .Caption = "Mass Flow"}
        FlarenetEditBoxRatedFlow = New FlarenetEditBox With {.Name = "FlarenetEditBoxRatedFlow", .PropertyName = "SrcData.RatedFlow", .Caption = "Rated Flow"}
        FlarenetEditBoxRelievingPressureAuto = New FlarenetEditBox With {.Name = "FlarenetEditBoxRelievingPressureAuto", .PropertyName = "SrcData.UserSpecifiedRelievingPressure", .Caption = "Specify Relieving Pressure"}
        FlarenetEditBoxInletTempSpecType = New FlarenetEditBox With {.Name = "FlarenetEditBoxInletTempSpecType", .PropertyName = "SrcData.InletTempSpecType", .Caption = "Inlet Temperature Given As"}
        FlarenetEditBoxMABPAuto = New FlarenetEditBox With {.Name = "FlarenetEditBoxMABPAuto", .PropertyName = "UserSpecifiedMABP", .Caption = "Specify MABP"}
        FlarenetEditBoxRatedFlowAuto = New FlarenetEditBox With {.Name = "FlarenetEditBoxRatedFlowAuto", .PropertyName = "SrcData.UserSpecifiedRatedFlow", .Caption = "Specify Rated Flow"}
        UltraButtonSetRelievingPressure = New Button With {.Name = "UltraButtonSetRelievingPressure", .Content = "Set"}
        UltraButtonSetMABP = New Button With {.Name = "UltraButtonSetMABP", .Content = "Set"}
        UltraButtonSetOutTemperature = New Button With {.Name = "UltraButtonSetOutTemperature", .Content = "Set"}
        UltraButtonSetRatedFlow = New Button With {.Name = "UltraButtonSetRatedFlow", .Content = "Set"}
        AddTab("Conditions", FlarenetEditBoxMAWP, FlarenetEditBoxContingency, FlarenetEditBoxRelievingPressure, FlarenetEditBoxInletTempSpec,
               FlarenetEditBoxMABP, FlarenetEditBoxOutletTemperature, FlarenetEditBoxMassFlow, FlarenetEditBoxRatedFlow,
               FlarenetEditBoxRelievingPressureAuto, FlarenetEditBoxInletTempSpecType, FlarenetEditBoxMABPAuto, FlarenetEditBoxRatedFlowAuto,
               UltraButtonSetRelievingPressure, UltraButtonSetMABP, UltraButtonSetOutTemperature, UltraButtonSetRatedFlow)

        FlarenetEditBoxCpCv = New FlarenetEditBox With {.Name = "FlarenetEditBoxCpCv", .PropertyName = "SrcData.CpCv", .Caption = "Cp/Cv"}
        FlarenetEditBoxCompressibility = New FlarenetEditBox With {.Name = "FlarenetEditBoxCompressibility", .PropertyName = "SrcData.Compressibility", .Caption = "Compressibility"}
        FlarenetEditBoxFlangeDiameter = New FlarenetEditBox With {.Name = "FlarenetEditBoxFlangeDiameter", .PropertyName = "FlangeDiameter", .Caption = "Flange Diameter"}
        FlarenetEditBoxValveCount = New FlarenetEditBox With {.Name = "FlarenetEditBoxValveCount", .PropertyName = "ValveCount", .Caption = "Number of Valves"}
        FlarenetEditBoxOrificeAreaPerValve = New FlarenetEditBox With {.Name = "FlarenetEditBoxOrificeAreaPerValve", .PropertyName = "OrificeAreaPerValve", .Caption = "Orifice Area per Valve (mm2)"}
        FlarenetEditBoxValveType = New FlarenetEditBox With {.Name = "FlarenetEditBoxValveType", .PropertyName = "ValveType", .Caption = "Valve Type"}
        FlarenetEditBoxMechPres = New FlarenetEditBox With {.Name = "FlarenetEditBoxMechPres", .PropertyName = "MechPres", .Caption = "Mechanical Design Pressure"}
        FlarenetEditBoxOrificeAreaPerValveType = New FlarenetEditBox With {.Name = "FlarenetEditBoxOrificeAreaPerValveType", .PropertyName = "OrificeAreaPerValveType", .Caption = "Orifice"}
        FlarenetEditBoxCustomAIVAttenuation = New FlarenetEditBox With {.Name = "FlarenetEditBoxCustomAIVAttenuation", .PropertyName = "CustomAIVAttenuation", .Caption = "Custom AIV Attenuation"}
        AddTab("Sizing", FlarenetEditBoxCpCv, FlarenetEditBoxCompressibility, FlarenetEditBoxFlangeDiameter, FlarenetEditBoxValveCount,
               FlarenetEditBoxOrificeAreaPerValve, FlarenetEditBoxValveType, FlarenetEditBoxMechPres, FlarenetEditBoxOrificeAreaPerValveType,
               FlarenetEditBoxCustomAIVAttenuation)

        FlarenetEditBoxBasis = New FlarenetEditBox With {.Name = "FlarenetEditBoxBasis", .PropertyName = "SrcData.Composition.Basis", .Caption = "Basis"}
        FlarenetEditBoxMolWt = New FlarenetEditBox With {.Name = "FlarenetEditBoxMolWt", .PropertyName = "SrcData.MolWt", .Caption = "Mol Wt"}
        FlarenetEditBoxFluidType = New FlarenetEditBox With {.Name = "FlarenetEditBoxFluidType", .PropertyName = "SrcData.Composition.FluidType", .Caption = "Fluid Type"}
        UltraGridComposition = New WpdDataPresenter.XamDataGrid With {.Name = "UltraGridComposition"}
        UltraButtonClone = New Button With {.Name = "UltraButtonClone", .Content = "Clone"}
        txtTotal = New WPD.XamTextEditor With {.Name = "txtTotal"}
        UltraButtonNormalise = New Button With {.Name = "UltraButtonNormalise", .Content = "Normalise"}
        AddTab("Composition", FlarenetEditBoxBasis, FlarenetEditBoxMolWt, FlarenetEditBoxFluidType, UltraGridComposition,
               UltraButtonClone, txtTotal, UltraButtonNormalise)

        FlarenetEditBoxVLEMethod = New FlarenetEditBox With {.Name = "FlarenetEditBoxVLEMethod", .PropertyName = "VLEMethod", .Caption = "VLE Method"}
        FlarenetEditBoxFittingLossMethod = New FlarenetEditBox With {.Name = "FlarenetEditBoxFittingLossMethod", .PropertyName = "FittingLossMethod", .Caption = "Fitting Loss Method"}
        FlarenetEditBoxIsothermalPressureDrop = New FlarenetEditBox With {.Name = "FlarenetEditBoxIsothermalPressureDrop", .PropertyName = "IsothermalPressureDrop", .Caption = "Isothermal Pressure Drop"}
        FlarenetEditBoxTwoPhaseCorrection = New FlarenetEditBox With {.Name = "FlarenetEditBoxTwoPhaseCorrection", .PropertyName = "TwoPhaseCorrection", .Caption = "Two-Phase Correction"}
        FlarenetEditBoxMethod = New FlarenetEditBox With {.Name = "FlarenetEditBoxMethod", .PropertyName = "Method", .Caption = "Pressure Loss Method"}
        FlarenetEditBoxCompressibleTransition = New FlarenetEditBox With {.Name = "FlarenetEditBoxCompressibleTransition", .PropertyName = "CompressibleTransition", .Caption = "Compressible Above Mach"}
        FlarenetEditBoxIsentropicFlash = New FlarenetEditBox With {.Name = "FlarenetEditBoxIsentropicFlash", .PropertyName = "IsentropicFlash", .Caption = "Isentropic Flash"}
        FlarenetEditBoxIsentropicEfficiency = New FlarenetEditBox With {.Name = "FlarenetEditBoxIsentropicEfficiency", .PropertyName = "IsentropicEfficiency", .Caption = "Isentropic Efficiency"}
        AddTab("Methods", FlarenetEditBoxVLEMethod, FlarenetEditBoxFittingLossMethod, FlarenetEditBoxIsothermalPressureDrop,
               FlarenetEditBoxTwoPhaseCorrection, FlarenetEditBoxMethod, FlarenetEditBoxCompressibleTransition,
               FlarenetEditBoxIsentropicFlash, FlarenetEditBoxIsentropicEfficiency)

        FlarenetEditBoxCalculationCode = New FlarenetEditBox With {.Name = "FlarenetEditBoxCalculationCode", .PropertyName = "CalculationCode", .Caption = "Calculation Code"}
        FlarenetEditBoxFluidState = New FlarenetEditBox With {.Name = "FlarenetEditBoxFluidState", .PropertyName = "SrcData.RatingPhase", .Caption = "Fluid State"}
        FlarenetEditBoxSizingMethod = New FlarenetEditBox With {.Name = "FlarenetEditBoxSizingMethod", .PropertyName = "SrcData.SizingMethod", .Caption = "Rating Method"}
        FlarenetEditBoxBackPressure = New FlarenetEditBox With {.Name = "FlarenetEditBoxBackPressure", .PropertyName = "SrcData.BackPressure", .Caption = "Back Pressure"}
        FlarenetEditBoxVaporkd = New FlarenetEditBox With {.Name = "FlarenetEditBoxVaporkd", .PropertyName = "Vaporkd", .Caption = "Vapour Kd"}
        FlarenetEditBoxMultiPhaseKd = New FlarenetEditBox With {.Name = "FlarenetEditBoxMultiPhaseKd", .PropertyName = "MultiPhaseKd", .Caption = "Multiphase Kd"}
        FlarenetEditBoxLiquidKd = New FlarenetEditBox With {.Name = "FlarenetEditBoxLiquidKd", .PropertyName = "SrcData.LiquidCd", .Caption = "Liquid Kd"}
        FlarenetEditBoxKb = New FlarenetEditBox With {.Name = "FlarenetEditBoxKb", .PropertyName = "Kb", .Caption = "Kb"}
        FlarenetEditBoxRuptureDisk = New FlarenetEditBox With {.Name = "FlarenetEditBoxRuptureDisk", .PropertyName = "RuptureDisk", .Caption = "Rupture Disk"}
        FlarenetEditBoxRestrictedLiftCheck = New FlarenetEditBox With {.Name = "FlarenetEditBoxRestrictedLiftCheck", .PropertyName = "RestrictedLiftCheck", .Caption = "Restricted Lift"}
        FlarenetEditBoxRestrictedLiftFrac = New FlarenetEditBox With {.Name = "FlarenetEditBoxRestrictedLiftFrac", .PropertyName = "RestrictedLiftFrac", .Caption = "Lift Fraction"}
        FlarenetEditBoxVapourFraction = New FlarenetEditBox With {.Name = "FlarenetEditBoxVapourFraction", .PropertyName = "SrcData.VapourFraction", .Caption = "Vapour Fraction"}
        FlarenetEditBoxVapourMolWt = New FlarenetEditBox With {.Name = "FlarenetEditBoxVapourMolWt", .PropertyName = "SrcData.VapourMolWt", .Caption = "Vapour Mol Wt"}
        AddTab("Rated Flow", FlarenetEditBoxCalculationCode, FlarenetEditBoxFluidState, FlarenetEditBoxSizingMethod,
               FlarenetEditBoxBackPressure, FlarenetEditBoxVaporkd, FlarenetEditBoxMultiPhaseKd, FlarenetEditBoxLiquidKd,
               FlarenetEditBoxKb, FlarenetEditBoxRuptureDisk, FlarenetEditBoxRestrictedLiftCheck, FlarenetEditBoxRestrictedLiftFrac,
               FlarenetEditBoxVapourFraction, FlarenetEditBoxVapourMolWt)
        AddHandler FlarenetEditBoxFluidType.ValueChanged, AddressOf FlarenetEditBoxFluidType_ValueChanged
        AddHandler FlarenetEditBoxRelievingPressure.ValueChanged, AddressOf FlarenetEditBoxRelievingPressure_ValueChanged
        AddHandler FlarenetEditBoxMABP.ValueChanged, AddressOf FlarenetEditBoxMABP_ValueChanged
        AddHandler FlarenetEditBoxOutletTemperature.ValueChanged, AddressOf FlarenetEditBoxOutletTemperature_ValueChanged
        AddHandler FlarenetEditBoxRatedFlow.ValueChanged, AddressOf FlarenetEditBoxRatedFlow_ValueChanged
        AddHandler FlarenetEditBoxCalculationCode.ValueChanged, AddressOf FlarenetEditBoxCalculationCode_ValueChanged

        pipeGrid = New WpdDataPresenter.XamDataGrid With {.Name = "pipeGrid"}
        AddHandler pipeGrid.InitializeRecord, AddressOf pipeGrid_InitializeRecord
        AddHandler pipeGrid.EditModeEnding, AddressOf pipeGrid_EditModeEnding
        Dim cellStyle As New System.Windows.Style(GetType(WpdDataPresenter.CellValuePresenter))
        cellStyle.Setters.Add(New System.Windows.EventSetter(System.Windows.UIElement.MouseEnterEvent, New MouseEventHandler(AddressOf cvp_OnMouseEnter)))
        pipeGrid.FieldSettings.CellValuePresenterStyle = cellStyle
        ' The code reaches the fields by index (2 Length, 3 EleChange, 7 Sizeable, 10 Material, 11 Roughness,
        ' 12 ND, 13 Schedule, 14 ID, 15 UsePipeClass); the others are kept out of sight.
        Dim pipeLayout As New WpdDataPresenter.FieldLayout
        For Each fieldName In {"Name", "InletPipe", "Length", "EleChange", "K1", "K2", "ScheduleSource", "Sizeable", "NDSource", "Spacer",
                               "Material", "Roughness", "ND", "Schedule", "ID", "UsePipeClass"}
            Dim field = If(fieldName = "Spacer", New WpdDataPresenter.UnboundField, New WpdDataPresenter.Field)
            field.Name = fieldName
            If {"InletPipe", "ScheduleSource", "NDSource", "Spacer"}.Contains(fieldName) Then field.Visibility = Visibility.Collapsed
            pipeLayout.Fields.Add(field)
        Next
        pipeGrid.FieldLayouts.Add(pipeLayout)
        pipeGrid.FieldLayoutSettings.AutoGenerateFields = False
        pipeGrid.SetBinding(WpdDataPresenter.DataPresenterBase.DataSourceProperty, New System.Windows.Data.Binding("PipeSegments"))
        Dim sizableStyle As New Style(GetType(WPD.XamComboEditor))
        sizableStyle.Setters.Add(New Setter(FrameworkElement.TagProperty, "Sizeable"))
        pipeGrid.Resources.Add("sizableStyle", sizableStyle)
        btnAddSegment = New Button With {.Name = "btnAddSegment", .Content = "Add Segment", .Command = ValveFormBase.InsertCommand}
        btnInsert = New Button With {.Name = "btnInsert", .Content = "Insert", .Command = ValveFormBase.InsertBeforeCommand}
        btnDelete = New Button With {.Name = "btnDelete", .Content = "Delete", .Command = ValveFormBase.DeleteCommand}
        btnFitting = New Button With {.Name = "btnFitting", .Content = "Fittings...", .Command = ValveFormBase.FittingCommand}
        AddTab("Inlet Piping", pipeGrid, btnAddSegment, btnInsert, btnDelete, btnFitting)

        UltraGridOverallSummary = New WpdDataPresenter.XamDataGrid With {.Name = "UltraGridOverallSummary"}
        UltraGridEndSummary = New WpdDataPresenter.XamDataGrid With {.Name = "UltraGridEndSummary"}
        AddTab("Summary", UltraGridOverallSummary, UltraGridEndSummary)

        Dim buttonPanel As New StackPanel With {.Orientation = System.Windows.Controls.Orientation.Horizontal}
        buttonPanel.Children.Add(UltraButtonCopyTo)
        buttonPanel.Children.Add(UltraButtonCloneFrom)
        buttonPanel.Children.Add(UltraButtonOK)
        buttonPanel.Children.Add(btnSizing)
        buttonPanel.Children.Add(New Button With {.Name = "UltraButtonCancel", .Content = "Cancel", .IsCancel = True})
        DockPanel.SetDock(buttonPanel, Dock.Bottom)

        Dim root As New DockPanel
        root.Children.Add(buttonPanel)
        root.Children.Add(tabControl)
        Content = root
        GenerateStylesForGrid()
        Me.EndInit()
    End Sub

    ''' <summary>The code-built UI has no name scope for FindName, so OK is given directly.</summary>
    Protected Overrides ReadOnly Property OkButton As Button
        Get
            ' This is Nothing if it is read before InitializeComponent has run.
            Return UltraButtonOK
        End Get
    End Property

    ''' <summary>
    ''' A WPF element can have only one parent panel, so each control may be passed to only one
    ''' AddTab call. Items are stacked in the order given.
    ''' </summary>
    Private Sub AddTab(header As String, ParamArray items As System.Windows.UIElement())
        ' Each tab gets its own panel, and controls appear in it in the order they are passed.
        Dim panel As New StackPanel
        For Each item As System.Windows.UIElement In items
            ' Adding a Nothing item here throws, so every control passed in must already be
            ' created.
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
            ' Both strings are reduced to numbers first, so the text after the first space, such
            ' as a unit, plays no part in the order.
            Dim result As Integer
            Dim xValue As Double = GetDoubleValue(x)
            Dim yValue As Double = GetDoubleValue(y)
            ' For example, "2 in" against "10 in" compares 2 with 10 and gives -1, while a text
            ' comparison would place "10 in" first.
            If xValue < yValue Then
                result = -1
            ElseIf xValue = yValue Then
                ' Strings with the same leading number tie. For example, "2 in" and "2.0 mm" both
                ' give 2 and return 0, and so do two unparsable strings.
                result = 0
            Else
                result = 1
            End If
            Return result
        End Function

        ''' <summary>
        ''' This maps a size string to the number used for sorting. Negative infinity stands for any
        ''' string without a usable leading number.
        ''' </summary>
        Private Function GetDoubleValue(s As String) As Double
            Dim result As Double
            ' Null, empty and unparsable strings all map to negative infinity, so they sort before
            ' every size.
            If String.IsNullOrEmpty(s) Then
                ' A null string is caught here before Split is called on it.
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
            ' The result is either a finite number with no sign or negative infinity, so Compare
            ' never needs to handle a missing value.
            Return result
        End Function
    End Class
End Class
