' A dialog for editing a horizontal separator unit operation, or several at once, including its
' no-vapour composition, its rating inputs and its calculated results. The constructor pauses
' scenario dirty tracking and keeps a clone of the separator. The clone is used as the baseline
' for change detection when OK is pressed, and it is copied back into the live object when
' RestoreData runs. OnInitialized splits into two paths: a multi-object path that hides per-object
' controls, and a single-object path that fills the summary, composition, connection, basis,
' rating and result grids. The Design command saves the current inputs, runs sizing with the case
' switched to metric units, and shows the resulting design length and settling velocity.
Imports FlarenetFramework
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports FnetResources
Imports FnetUtilities
Imports System.Linq

''' <summary>
''' Members used here but not declared in this class, such as m_UnitOperationObject, m_Nodes,
''' IsMultipleEdit, ValidateData and SaveValues, come from FormEditorBase.
''' </summary>
Public Class HorizontalSeparatorEditor
    Inherits FormEditorBase

    ''' <summary>
    ''' The live separator being edited, cast from m_UnitOperationObject. Controls and the
    ''' composition grid write into this instance directly, so edits take effect before OK is
    ''' pressed.
    ''' </summary>
    Private mHorizontalSeparator As HorizontalSeparator
    ''' <summary>
    ''' A copy taken when the dialog opens. RestoreData copies it back into the live object, and
    ''' HasCompositionChanged and IsValueChanged compare the live object against it.
    ''' </summary>
    Private cloneHsep As HorizontalSeparator

#Region " control event "
    ''' <summary>
    ''' Shared so that controls can refer to it by name. Whether it runs is decided by
    ''' CanExecuteDedignCommand.
    ''' </summary>
    Public Shared ReadOnly DesignCommand As New RoutedUICommand()

    Public Sub New(ByVal p_Nodes As List(Of UnitOperationBase))
        MyBase.New(p_Nodes)

        'Required by designer
        InitializeComponent()

        ' Bound on the dialog itself, so the command reaches these handlers when it is raised from
        ' any control inside the window.
        Me.CommandBindings.Add(New CommandBinding(DesignCommand, AddressOf ExecutedDedignCommand, AddressOf CanExecuteDedignCommand))

        ' Dirty tracking is paused so that edits made to the live object while the dialog is open
        ' do not mark the scenario dirty. The OK handler re-enables it and sets the dirty flag
        ' only when a tracked value has changed.
        FlarenetFramework.FlarenetApplication.Instance.CurrentCase.ScenManager.DisableDirty()


        ' Runs after MyBase.New, which receives the node list. The clone on the next line
        ' therefore captures the separator's state at the moment the dialog opens.
        mHorizontalSeparator = CType(m_UnitOperationObject, HorizontalSeparator)
        cloneHsep = CType(mHorizontalSeparator.Clone(), HorizontalSeparator)
    End Sub

    Protected Overrides Sub RestoreData()
        MyBase.RestoreData()

        ' Copies every value from the opening snapshot back into the live separator, undoing the
        ' edits that controls and the composition grid wrote into it.
        mHorizontalSeparator.CopyFrom(cloneHsep)
    End Sub

    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)

        ' In multi-object edit, the name, connections, ignore flag and normalise button apply to
        ' one object only, so they are hidden. The remaining boxes are set up through the shared
        ' multi-edit routine.
        If IsMultipleEdit Then
            FlarenetEditBoxName.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxPrimaryInlet.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxPrimaryInletAt.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxOutlet.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxOutletAt.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxSecondaryInlet.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxSecondaryInletAt.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxIgnore.Visibility = Windows.Visibility.Hidden
            UltraButtonNormalise.Visibility = Windows.Visibility.Hidden

            InitializeControlsWhenMultipleEdit(GetAllEditBoxes())
        Else
            InitializeControls()

            ' PreviewMouseDown tunnels before the box handles the click. CheckDynamicMode can
            ' therefore set Handled and stop the connection or ignore edit from starting.
            AddHandler FlarenetEditBoxOutlet.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxOutletAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxPrimaryInlet.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxPrimaryInletAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxSecondaryInlet.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxSecondaryInletAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxIgnore.PreviewMouseDown, AddressOf CheckDynamicMode

            ' Toggling the rate option re-runs InitialRating, so the rating inputs become enabled
            ' or disabled right away.
            AddHandler FlarenetEditRateSeparate.ValueChanged, AddressOf FlarenetEditRateSeparate_Changed
        End If

    End Sub

    ''' <summary>
    ''' Blocks mouse edits of connections and the ignore flag while the case is in dynamic mode. It
    ''' shows a message and marks the event handled; otherwise it does nothing.
    ''' </summary>
    Private Sub CheckDynamicMode(ByVal sender As Object, ByVal e As Windows.Input.MouseButtonEventArgs)
        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic_Ignore)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Builds the single-object view. The summary, composition and connection combos are set up
    ''' before the base initialization, and the basis list, rating enablement and result grid after
    ''' it.
    ''' </summary>
    Protected Overrides Sub InitializeControls()

        InitialSummaryGrid()
        InitialComposition()
        InitialFlarenetEditBoxAsConnectionComboBox(FlarenetEditBoxPrimaryInlet, _
                                                   FlarenetEditBoxPrimaryInletAt, FlarenetEditBoxOutlet, _
                                                   FlarenetEditBoxOutletAt, FlarenetEditBoxSecondaryInlet, _
                                                   FlarenetEditBoxSecondaryInletAt)

        MyBase.InitializeControls()

        InitialBasis()

        InitialRating()

        InitialSummaryGridProperty()
    End Sub

    ''' <summary>
    ''' Builds a seven-row Property/Value table from the separator's calculated result object. The
    ''' row order is fixed because UltraGridEndSummaryTest_InitializeRecord colours rows by index:
    ''' rows 2 to 4 follow ProbSeparation and rows 5 and 6 follow ProbOverfill. When ResObj is
    ''' Nothing, the grid is left unbound.
    ''' </summary>
    Private Sub InitialSummaryGridProperty()
        
        Dim sepData As SeparatorData = CType(Me.m_UnitOperationObject, HorizontalSeparator).ResObj
        Dim columns As New List(Of String)
        columns.Add("Property")
        columns.Add("Value")
        Dim resTable As New DataTable()

        For Each columnName As String In columns
            resTable.Columns.Add(columnName, GetType(String))
        Next

        If sepData IsNot Nothing Then
            Dim row As DataRow = resTable.NewRow()
            row(0) = "Scenario Name"
            row(1) = FlarenetEditBox.ProcessValue(sepData.GetPropertyValue("ScenarioName", BaseObject.StageType.Calculated))
            resTable.Rows.Add(row)

            row = resTable.NewRow()
            row(0) = "Separator Name"
            row(1) = FlarenetEditBox.ProcessValue(sepData.GetPropertyValue("SeparatorName", BaseObject.StageType.Calculated))
            resTable.Rows.Add(row)

            row = resTable.NewRow()
            row(0) = "Problem with Separation"
            row(1) = FlarenetEditBox.ProcessValue(sepData.GetPropertyValue("ProbSeparation", BaseObject.StageType.Calculated))
            resTable.Rows.Add(row)

            row = resTable.NewRow()
            ' The label is built as the property caption followed by the trimmed unit of the rated
            ' value in parentheses.
            row(0) = "Max Droplet Diameter Result(" & Trim(sepData.RatingMaxDropletDiameterRated.Unit) & ")"
            row(1) = FlarenetEditBox.ProcessValue(sepData.GetPropertyValue(sepData.RatingMaxDropletDiameterRated.PropertyName, BaseObject.StageType.Calculated))
            resTable.Rows.Add(row)

            row = resTable.NewRow()
            row(0) = "Minimum Separation Path Length(" & Trim(sepData.MinSepPathLength.Unit) & ")"
            row(1) = FlarenetEditBox.ProcessValue(sepData.GetPropertyValue(sepData.MinSepPathLength.PropertyName, BaseObject.StageType.Calculated))
            resTable.Rows.Add(row)

            row = resTable.NewRow()
            row(0) = "Problem with Overfilling"
            row(1) = FlarenetEditBox.ProcessValue(sepData.GetPropertyValue("ProbOverfill", BaseObject.StageType.Calculated))
            resTable.Rows.Add(row)

            row = resTable.NewRow()
            row(0) = "Holdup Liquid Level(" & Trim(sepData.RatingHoldupLiquidLevel.Unit) & ")"
            row(1) = FlarenetEditBox.ProcessValue(sepData.GetPropertyValue(sepData.RatingHoldupLiquidLevel.PropertyName, BaseObject.StageType.Calculated))
            resTable.Rows.Add(row)

            ' The grid is bound to the table's Rows collection rather than a DataView. Record
            ' indices then match the order in which rows were added above.
            UltraGridEndSummaryTest.DataSource = resTable.Rows
            Me.CustomizeGrid(Me.UltraGridEndSummaryTest)
        End If

    End Sub
    ''' <summary>
    ''' Fills the basis combo from the en_Basis enum, leaving out UNDEFINED. Distinct drops repeated
    ''' entries when enum members share a numeric value. The combo is then set to the composition's
    ''' current basis.
    ''' </summary>
    Private Sub InitialBasis()
        Dim lst As New List(Of TextValuePair)
        For Each v As Object In [Enum].GetValues(GetType(FlarenetFramework.Common.en_Basis)).Cast(Of FlarenetFramework.Common.en_Basis)().Distinct()
            If Not v = FlarenetFramework.Common.en_Basis.UNDEFINED Then
                lst.Add(New TextValuePair(FlarenetFramework.Common.EnumToString(v), v))
            End If
        Next

        FlarenetEditBoxBasis.DataSource = lst
        FlarenetEditBoxBasis.DisplayMember = "Text"
        FlarenetEditBoxBasis.ValueMember = "Value"

        ' Assigning Value here can raise ValueChanged, which ChangeBasis handles by rebuilding the
        ' composition grid.
        FlarenetEditBoxBasis.Value = CType(m_UnitOperationObject, HorizontalSeparator).NoVaporComposition.Basis.ValueAsObject
    End Sub

    ''' <summary>
    ''' Creates a new two-column table with one row per component and binds it to the grid. Row i
    ''' pairs component i's name with Fraction(i), so the component list and the fraction array are
    ''' assumed to share the same order. Each call replaces the grid's data, discarding any cell
    ''' edits not yet committed.
    ''' </summary>
    Private Sub InitialComposition()
        Dim tempCompositions As New DataTable()
        Dim fractionFormat As String = FlarenetFramework.XmlUtility.GetFormat("Composition", "Fraction")
        Dim componnetList As List(Of Component) = FlarenetFramework.FlarenetApplication.Instance.GetComponents

        Dim sep As HorizontalSeparator = CType(m_UnitOperationObject, HorizontalSeparator)

        tempCompositions.Columns.Add("Components", GetType(String))
        tempCompositions.Columns.Add("Fraction", GetType(String))

        For i As Integer = 0 To componnetList.Count - 1
            Dim row As DataRow = tempCompositions.NewRow
            row.Item(0) = componnetList.Item(i).Name

            ' Formatted with the current culture. UpdateComposition reads the cell back with CDbl,
            ' which also uses the current culture, so the text round-trips.
            row.Item(1) = sep.NoVaporComposition.Fraction(i).ToString(fractionFormat, Globalization.CultureInfo.CurrentCulture)

            tempCompositions.Rows.Add(row)
        Next
        UltraGridComposition.DataSource = tempCompositions.DefaultView
    End Sub

    ''' <summary>
    ''' Fires after a cell edit is committed. It writes the whole grid back into the separator and
    ''' normalises it, while the grid keeps showing the values as typed until LoadComposition
    ''' refreshes it.
    ''' </summary>
    Private Sub UltraGridComposition_RecordUpdated(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.RecordUpdatedEventArgs) Handles UltraGridComposition.RecordUpdated
        UpdateComposition()
    End Sub

    Private Sub UltraGridComposition_FieldLayoutInitialized(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs) Handles UltraGridComposition.FieldLayoutInitialized
        If UltraGridComposition.FieldLayouts.Count > 0 Then

            'disable collumn edit
            UltraGridComposition.FieldLayouts.Item(0).Fields.Item(0).Settings.AllowEdit = False

        End If
        Me.CustomizeGrid(UltraGridComposition)
    End Sub

    ''' <summary>
    ''' Gives both cells black text, and the fraction cell a text editor so that free-form numbers
    ''' can be typed.
    ''' </summary>
    Private Sub UltraGridComposition_InitializeRecord(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.InitializeRecordEventArgs) Handles UltraGridComposition.InitializeRecord
        Dim record As DataRecord = CType(e.Record, DataRecord)

        If record IsNot Nothing Then
            record.Cells(0).EditorStyle = SetupTextColorStyle(Brushes.Black)
            record.Cells(1).EditorType = GetType(XamTextEditor)
            record.Cells(1).EditorStyle = SetupTextColorStyle(Brushes.Black)
        End If


    End Sub

    ''' <summary>
    ''' Accepts an edit only if it is numeric and not negative. For example, "0" and "0.25" are
    ''' accepted, while "-0.1" and "abc" are rejected and the cell reverts.
    ''' </summary>
    Private Sub UltraGridComposition_EditModeEnding(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.EditModeEndingEventArgs) Handles UltraGridComposition.EditModeEnding
        If Not IsNumeric(e.Editor.Value) Then
            'invalid value
            e.AcceptChanges = False
        Else
            ' NumberStyles.Any allows signs, thousands separators, exponents and currency symbols
            ' in the current culture, so anything IsNumeric accepts can also be parsed here.
            If Double.Parse(CStr(e.Editor.Value), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture) < 0 Then
                e.AcceptChanges = False
            Else
                e.AcceptChanges = True
                MarkPropertyAsValid("Composition", True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds the end summary grid, then shows the internal choke tab, with red header text, only
    ''' when the separator has choke results. Otherwise the tab is collapsed.
    ''' </summary>
    Private Sub InitialSummaryGrid()
        Me.UltraGridEndSummary.DataSource = Me.GetSummaryDataTable.DefaultView
        Me.CustomizeGrid(Me.UltraGridEndSummary)

        Dim sep As HorizontalSeparator = CType(Me.m_UnitOperationObject, HorizontalSeparator)
        If sep.InternalChokeResObjs.Count > 0 Then

            Dim chokeTab As TabItem = tabControl.Items.OfType(Of TabItem).SingleOrDefault(Function(n) n.Name = "InternalChokeTab")
            chokeTab.Visibility = System.Windows.Visibility.Visible
            chokeTab.Foreground = Brushes.Red

            Me.UltraGridChokeSummary.DataSource = GetInternalChokeSummaryTable(sep.InternalChokeResObjs).DefaultView
            Me.CustomizeGrid(Me.UltraGridChokeSummary)
        Else
            Dim chokeTab As TabItem = tabControl.Items.OfType(Of TabItem).SingleOrDefault(Function(n) n.Name = "InternalChokeTab")
            chokeTab.Visibility = System.Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Violation highlighting is skipped for empty (DBNull) cells.
    ''' </summary>
    Private Sub UltraGridEndSummary_InitializeCellValuePresenter(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.InitializeCellValuePresenterEventArgs) Handles UltraGridEndSummary.InitializeCellValuePresenter
        If Not (TypeOf e.CellValuePresenter.Value Is System.DBNull) Then
            Me.HighLightedViolation(e)

        End If
    End Sub

    ''' <summary>
    ''' Rewrites the existing grid rows in place instead of rebinding. This needs the bound table to
    ''' have at least one row per component, which holds when the table was built by
    ''' InitialComposition for the same component list.
    ''' </summary>
    Private Sub LoadComposition()
        Dim tempCompositions As DataTable = CType(UltraGridComposition.DataSource, DataView).Table
        Dim fractionFormat As String = FlarenetFramework.XmlUtility.GetFormat("Composition", "Fraction")
        Dim componnetList As List(Of Component) = FlarenetFramework.FlarenetApplication.Instance.GetComponents

        Dim sep As HorizontalSeparator = CType(m_UnitOperationObject, HorizontalSeparator)

        For i As Integer = 0 To componnetList.Count - 1
            Dim row As DataRow = tempCompositions.Rows(i)
            row.Item(0) = componnetList.Item(i).Name

            row.Item(1) = sep.NoVaporComposition.Fraction(i).ToString(fractionFormat, Globalization.CultureInfo.CurrentCulture)
        Next
    End Sub

    ''' <summary>
    ''' Copies every grid row into the matching fraction index and then normalises the composition.
    ''' The grid's row count decides how many fractions are written.
    ''' </summary>
    Private Sub UpdateComposition()

        Dim sep As HorizontalSeparator = CType(m_UnitOperationObject, HorizontalSeparator)
        Dim fractionFormat As String = FlarenetFramework.XmlUtility.GetFormat("Composition", "Fraction")
        Dim componnetList As List(Of Component) = FlarenetFramework.FlarenetApplication.Instance.GetComponents

        Dim tempCompositions As DataTable = CType(UltraGridComposition.DataSource, DataView).Table

        For i As Integer = 0 To tempCompositions.Rows.Count - 1

            ' The inner CDbl parses the cell. Formatting it with the composition fraction format
            ' and parsing it again rounds the stored value to the displayed precision. For
            ' example, with a four-decimal format, 0.123456 would be stored as 0.1235.
            sep.NoVaporComposition.Fraction(i) = CDbl(CDbl(tempCompositions.Rows(i).Item(1)).ToString(fractionFormat, Globalization.CultureInfo.CurrentCulture))

        Next
        ' Normalisation runs only after all fractions are written, so it scales the full set
        ' together rather than one entry at a time.
        sep.NoVaporComposition.Normalise()

    End Sub

    ''' <summary>
    ''' Compares the live fraction array with the snapshot's array element by element and returns
    ''' True at the first difference. The loop length comes from the live array.
    ''' </summary>
    Private Function HasCompositionChanged() As Boolean
        Dim res As Boolean = False
        For idx As Integer = 0 To mHorizontalSeparator.NoVaporComposition.FractionArray.GetLength(0) - 1
            If (mHorizontalSeparator.NoVaporComposition.FractionArray(idx) <> cloneHsep.NoVaporComposition.FractionArray(idx)) Then
                res = True
                Exit For
            End If
        Next

        Return res
    End Function

    ''' <summary>
    ''' Saves and closes the dialog when no errors are collected; otherwise it shows the collected
    ''' errors and stays open.
    ''' </summary>
    Private Sub UltraButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonOK.Click

        Dim resultError As String = String.Empty

        ' Dirty tracking is re-enabled before SetDirtyStatus, so that the call below takes effect.
        FlarenetApplication.Instance.CurrentCase.ScenManager.EnableDirty()

        ' Each selected node is saved through the multi-edit routine and its errors are
        ' accumulated. A single OnNodeUpdated call then reports all nodes together.
        If IsMultipleEdit Then
            For Each obj As BaseObject In Me.m_Nodes
                AppendLine(resultError, SaveWhenMultipleEdit(obj, GetAllEditBoxes()))
            Next
            OnNodeUpdated(New List(Of UnitOperationBase)(From node As UnitOperationBase In Me.m_Nodes))
        Else

            ' Validation errors are collected but do not stop the save steps below. They only keep
            ' the dialog open at the end.
            AppendLine(resultError, ValidateData(Me.m_UnitOperationObject, GetAllEditBoxes))

            Me.m_UnitOperationObject.IsInEditMode = False


            ' OrElse skips the field comparison when the composition already differs. Either
            ' result marks the scenario dirty.
            If HasCompositionChanged() OrElse IsValueChanged() Then
                FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
            End If
            ' Connection choices made in the combos are committed from their editing state to the
            ' saved state before the box values are saved.
            Me.m_UnitOperationObject.SaveConnectionsFromEditingToSaved()
            AppendLine(resultError, SaveValues())

            OnNodeUpdated(Me.m_UnitOperationObject)
        End If


        If (String.IsNullOrEmpty(resultError)) Then
            ' Marks this close as not coming from Cancel before DialogResult closes the window.
            m_closeFromCancel = False

            DialogResult = True
            Close()

        Else
            MessageBox.Show(resultError, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)

        End If

    End Sub

    ''' <summary>
    ''' Writes the grid into the separator, which normalises it, then refreshes the grid so that it
    ''' shows the normalised fractions.
    ''' </summary>
    Private Sub UltraButtonNormalise_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonNormalise.Click
        UpdateComposition()
        LoadComposition()
    End Sub

    ''' <summary>
    ''' Stores the selected basis on the composition using default units, then rebuilds the grid
    ''' from the separator's fractions.
    ''' </summary>
    Private Sub ChangeBasis(ByVal sender As Object, ByVal e As EventArgs) Handles FlarenetEditBoxBasis.ValueChanged
        'update new basis
        CType(m_UnitOperationObject, HorizontalSeparator).NoVaporComposition.Basis.CopyValue(FlarenetEditBoxBasis.Value, FlarenetFramework.Common.en_Units.DEFAULT)

        'reload
        InitialComposition()
    End Sub

    ''' <summary>
    ''' One handler serves all six connection and position boxes. The sender is passed on so the
    ''' shared routine knows which box changed.
    ''' </summary>
    Private Sub FlarenetEditBoxPrimaryInlet_ComboBoxSelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles FlarenetEditBoxPrimaryInlet.ValueChanged, FlarenetEditBoxPrimaryInletAt.ValueChanged, FlarenetEditBoxOutlet.ValueChanged, FlarenetEditBoxOutletAt.ValueChanged, FlarenetEditBoxSecondaryInlet.ValueChanged, FlarenetEditBoxSecondaryInletAt.ValueChanged
        FlarenetEditBoxConnectionComboBoxSelectionChanged(sender, FlarenetEditBoxPrimaryInlet, FlarenetEditBoxPrimaryInletAt, _
                                                   FlarenetEditBoxOutlet, FlarenetEditBoxOutletAt, _
                                                   FlarenetEditBoxSecondaryInlet, FlarenetEditBoxSecondaryInletAt)
    End Sub

#End Region

#Region " Design "

    ''' <summary>
    ''' Validates and saves the current box values into the separator so that sizing works on what
    ''' is on screen. It then switches the case to metric units, sizes the separator, restores the
    ''' previous unit, and either shows the design length and settling velocity or shows the sizing
    ''' error text.
    ''' </summary>
    Private Sub DesignSeparator()
        Dim propErrors As String = String.Empty

        ValidateData(Me.m_UnitOperationObject, GetAllEditBoxes)
        SaveValues()

        'Save current unit to unit default
        Dim curUnit As Common.en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()
        ' Sizing runs with the case unit set to METRIC. The unit captured just above is put back
        ' right after the call.
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(Common.en_Units.METRIC)


        Dim sizer As Sizing = New Sizing()
        Dim errMess As String = ""
        Dim ret As Boolean = sizer.SizeHorizontalSeparator(Me.m_UnitOperationObject, errMess)

        'Restore current unit of case
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(curUnit)

        If (ret) Then
            Me.FlarenetEditBoxDesignLength.Value = FlarenetEditBox.ProcessValue(mHorizontalSeparator.DesignLength.Value)
            Me.FlarenetEditBoxSettlingVelocity.Value = FlarenetEditBox.ProcessValue(mHorizontalSeparator.Vsettling.Value)
        Else
            MessageBox.Show(errMess, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer)
        End If

    End Sub

    ''' <summary>
    ''' Runs the sizing routine when the Design command fires.
    ''' </summary>
    Private Sub ExecutedDedignCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Me.DesignSeparator()
    End Sub

    ''' <summary>
    ''' Enables the Design command only when the three design input boxes (maximum velocity, design
    ''' diameter and allowed diameter) validate with no errors. WPF calls this whenever it requeries
    ''' commands, so validation runs often.
    ''' </summary>
    Private Sub CanExecuteDedignCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        Dim propErrors As String = String.Empty
        Dim editboxes As New List(Of FlarenetEditBox)
        editboxes.Add(Me.FlarenetEditBox3) 'maxvelocity
        editboxes.Add(Me.FlarenetEditBoxDesignDesignDiameter) 'designdiameter
        editboxes.Add(Me.FlarenetEditBox2) 'alloweddiameter
        AppendLine(propErrors, ValidateData(Me.m_UnitOperationObject, editboxes))

        If String.IsNullOrEmpty(propErrors) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Compares eight separator settings with the snapshot in a fixed order and returns True at the
    ''' first difference. Diameter, liquid level and compressible transition use
    ''' Common.CompareValue; the other five use plain inequality. Settings not listed here, such as
    ''' the rating inputs, do not by themselves mark the scenario dirty.
    ''' </summary>
    Private Function IsValueChanged() As Boolean
        Dim res As Boolean = False
        For idx As Integer = 0 To 7
            Select Case idx
                Case 0
                    If Common.CompareValue(mHorizontalSeparator.Diameter.Value, cloneHsep.Diameter.Value) <> 0 Then
                        res = True
                        Exit For
                    End If
                Case 1
                    If Common.CompareValue(mHorizontalSeparator.LiquidLevel.Value, cloneHsep.LiquidLevel.Value) <> 0 Then
                        res = True
                        Exit For
                    End If
                Case 2
                    If (mHorizontalSeparator.FittingLossMethod <> cloneHsep.FittingLossMethod) Then
                        res = True
                        Exit For
                    End If
                Case 3
                    If (mHorizontalSeparator.IsothermalPressureDrop <> cloneHsep.IsothermalPressureDrop) Then
                        res = True
                        Exit For
                    End If
                Case 4
                    If (mHorizontalSeparator.TwoPhaseCorrection <> cloneHsep.TwoPhaseCorrection) Then
                        res = True
                        Exit For
                    End If
                Case 5
                    If (mHorizontalSeparator.SwageMethod <> cloneHsep.SwageMethod) Then
                        res = True
                        Exit For
                    End If
                Case 6
                    If Common.CompareValue(mHorizontalSeparator.CompressibleTransition.Value, cloneHsep.CompressibleTransition.Value) <> 0 Then
                        res = True
                        Exit For
                    End If
                Case 7
                    If (mHorizontalSeparator.BodyDimension <> cloneHsep.BodyDimension) Then
                        res = True

                        Exit For
                    End If
            End Select
        Next

        Return res
    End Function

#Region " Rating region "
    Private Sub FlarenetEditRateSeparate_Changed(sender As Object, e As Windows.RoutedEventArgs)
        InitialRating()
    End Sub
    ''' <summary>
    ''' Enables the rating input boxes only when the rate-separate option is on. Its Value is
    ''' assigned to each Boolean IsEnabled, so it must convert to a Boolean.
    ''' </summary>
    Private Sub InitialRating()
        FlarenetEditLength.IsEnabled = FlarenetEditRateSeparate.Value
        FlarenetEditSeparationPathLength.IsEnabled = FlarenetEditRateSeparate.Value
        FlarenetEditNumberofpath.IsEnabled = FlarenetEditRateSeparate.Value
        FlarenetEditLength.IsEnabled = FlarenetEditRateSeparate.Value
        FlarenetEditMaxDropletDiameter.IsEnabled = FlarenetEditRateSeparate.Value
        FlarenetEditInitialLiqLevel.IsEnabled = FlarenetEditRateSeparate.Value
        FlarenetEditHoldupTime.IsEnabled = FlarenetEditRateSeparate.Value
        FlarenetEditPumpoutRate.IsEnabled = FlarenetEditRateSeparate.Value

    End Sub
    ''' <summary>
    ''' Colours result rows red when their problem flag is set. Rows 0 and 1 (the names) are never
    ''' coloured. For example, with ProbSeparation True and ProbOverfill False, rows 2, 3 and 4 turn
    ''' red, while the overfilling and holdup level rows stay plain.
    ''' </summary>
    Private Sub UltraGridEndSummaryTest_InitializeRecord(sender As Object, e As Events.InitializeRecordEventArgs) Handles UltraGridEndSummaryTest.InitializeRecord
        Dim record As DataRecord = CType(e.Record, DataRecord)

        If record IsNot Nothing Then
            Dim rowIdx As Integer = record.Index

            If rowIdx <> 0 AndAlso rowIdx <> 1 Then
                ' ResObj is expected here because InitialSummaryGridProperty binds this grid only
                ' when ResObj is not Nothing.
                Dim sepData As SeparatorData = CType(Me.m_UnitOperationObject, HorizontalSeparator).ResObj

                Dim hasProblem As Boolean = False

                If rowIdx = 2 OrElse rowIdx = 3 OrElse rowIdx = 4 Then
                    hasProblem = sepData.ProbSeparation
                Else
                    hasProblem = sepData.ProbOverfill
                End If
                If (hasProblem) Then
                    record.Cells(1).EditorType = GetType(XamTextEditor)
                    record.Cells(1).EditorStyle = SetupWarningStyle()
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds a new style for each call that sets red foreground text on XamTextEditor cells.
    ''' </summary>
    Private Function SetupWarningStyle() As Style
        Dim style As Style = New Style
        style.TargetType = GetType(Infragistics.Windows.Editors.XamTextEditor)

        Dim setter As Setter = New Setter()
        setter.Property = Control.ForegroundProperty
        setter.Value = Brushes.Red

        style.Setters.Add(setter)

        Return style

    End Function

#End Region

#Region "Internal Choke Summary"

    ''' <summary>
    ''' Builds one row per choke property (location, pressure, temperature, velocity and rhoV2) and
    ''' one value column per choke result. It returns Nothing for an empty list; InitialSummaryGrid
    ''' only calls it when the list has entries.
    ''' </summary>
    Private Function GetInternalChokeSummaryTable(ByVal chokes As List(Of ChokeResultData)) As DataTable
        If chokes.Count = 0 Then
            Return Nothing
        End If

        ' The edit-mode flag is turned off while values are formatted, and put back to its
        ' previous state just before the table is returned.
        Dim originalCaseMode As Boolean = Me.m_UnitOperationObject.IsInEditMode
        Me.m_UnitOperationObject.IsInEditMode = False

        Dim resTable As New DataTable()
        Dim columns As New List(Of String)
        columns.Add("Internal Choking Property")
        For i As Integer = 0 To chokes.Count - 1
            ' With one choke the only value column is "Value". With three, the columns are
            ' "Internal Choking Property", "Value_1", "Value_2" and "Value_3".
            columns.Add(IIf(chokes.Count > 1, "Value_" & (i + 1).ToString(), "Value"))
        Next
        For Each columnName As String In columns
            resTable.Columns.Add(columnName, GetType(String))
        Next

        Dim row As DataRow
        row = resTable.NewRow()
        row(0) = FnetResources.ResourcesProperty.Property_ChokeLocation
        For i As Integer = 0 To chokes.Count - 1
            row(i + 1) = GetChokeLocation(chokes(i))
        Next
        resTable.Rows.Add(row)

        row = resTable.NewRow()
        ' Each label takes the current unit string for its quantity from XmlUtility, matching the
        ' unit in which FormatValue presents the value.
        row(0) = FnetResources.ResourcesProperty.Property_ChokePressure & "(" & FlarenetFramework.XmlUtility.GetUnitString("Pressure") & ")"
        For i As Integer = 0 To chokes.Count - 1
            row(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokePressure", chokes(i).ChokePressure))
        Next
        resTable.Rows.Add(row)

        row = resTable.NewRow()
        row(0) = FnetResources.ResourcesProperty.Property_ChokeTemperature & "(" & FlarenetFramework.XmlUtility.GetUnitString("Temperature") & ")"
        For i As Integer = 0 To chokes.Count - 1
            row(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokeTemperature", chokes(i).ChokeTemperature))
        Next
        resTable.Rows.Add(row)


        row = resTable.NewRow()
        row(0) = FnetResources.ResourcesProperty.Property_ChokeVelocity & "(" & FlarenetFramework.XmlUtility.GetUnitString("Velocity") & ")"
        For i As Integer = 0 To chokes.Count - 1
            row(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokeVelocity", chokes(i).ChokeVelocity))
        Next
        resTable.Rows.Add(row)

        row = resTable.NewRow()
        row(0) = FnetResources.ResourcesProperty.Property_ChokeRhoV2 & "(" & FlarenetFramework.XmlUtility.GetUnitString("RVS") & ")"
        For i As Integer = 0 To chokes.Count - 1
            row(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokeRhoV2", chokes(i).ChokeRhoV2))
        Next
        resTable.Rows.Add(row)

        Me.m_UnitOperationObject.IsInEditMode = originalCaseMode
        Return resTable
    End Function

    ''' <summary>
    ''' Describes where a choke occurs by matching its inlet and outlet operation names against the
    ''' separator's name and the names of the objects at its upstream, downstream and branch
    ''' positions. For example, inlet equal to the upstream object and outlet equal to the separator
    ''' gives Upstream2Body. Any other combination gives Property_InternalChoke.
    ''' </summary>
    Public Function GetChokeLocation(ByVal chokeres As ChokeResultData) As String
        Dim sep As HorizontalSeparator = CType(Me.m_UnitOperationObject, HorizontalSeparator)
        If chokeres.OutletOpName.Equals(sep.Name) Then
            If chokeres.InletOpName.Equals(sep.GetConnectionObjectByPosition(ConnectionPosition.UPSTREAM).Name) Then
                Return FnetResources.ResourcesProperty.Property_Upstream2Body
            ElseIf chokeres.InletOpName.Equals(sep.GetConnectionObjectByPosition(ConnectionPosition.DOWNSTREAM).Name) Then
                Return FnetResources.ResourcesProperty.Property_Downstream2Body
            ElseIf chokeres.InletOpName.Equals(sep.GetConnectionObjectByPosition(ConnectionPosition.BRANCH).Name) Then
                Return FnetResources.ResourcesProperty.Property_Branch2Body
            End If
        End If
        ' This is reached when the separator is not the outlet, or when the outlet matched but the
        ' inlet matched none of the three connections. In that case the separator is checked as
        ' the inlet, giving flow from the body out to a connection.
        If chokeres.InletOpName.Equals(sep.Name) Then

            If chokeres.OutletOpName.Equals(sep.GetConnectionObjectByPosition(ConnectionPosition.UPSTREAM).Name) Then
                Return FnetResources.ResourcesProperty.Property_Body2Upstream
            ElseIf chokeres.OutletOpName.Equals(sep.GetConnectionObjectByPosition(ConnectionPosition.DOWNSTREAM).Name) Then
                Return FnetResources.ResourcesProperty.Property_Body2Downstream
            ElseIf chokeres.OutletOpName.Equals(sep.GetConnectionObjectByPosition(ConnectionPosition.BRANCH).Name) Then
                Return FnetResources.ResourcesProperty.Property_Body2Branch
            End If
        End If

        Return FnetResources.ResourcesProperty.Property_InternalChoke
    End Function


#End Region

End Class
