' Provides the edit dialog for a vertical separator unit operation and works either on one node or
' on several nodes at once. In single edit it fills a component fraction grid from the separator's
' no-vapour composition and wires up the connection combo boxes, basis, rating and result summary
' grids. On construction it keeps a clone of the edited object as a snapshot. RestoreData copies
' that snapshot back, and OK compares against it to decide whether the case becomes dirty. The
' Design command validates and saves the fields, sizes the separator in MKS units, then shows the
' resulting diameter and settling velocity.
Imports FlarenetFramework
Imports System.Data
Imports Infragistics.Windows.DataPresenter
Imports FlarenetFramework.Common
Imports FnetResources
Imports System.Collections.Generic
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.Controls
Imports FnetUtilities
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media


Partial Public Class VerticalSeparatorEditor
    Inherits FormEditorBase

    ''' <summary>
    ''' Refers to the same instance as m_UnitOperationObject once the constructor runs, so edits
    ''' made through the dialog land on it directly.
    ''' </summary>
    Dim mVerticalSeparator As VerticalSeparator ' the instance of the object to be displayed un-modified, not to be changed
    ''' <summary>
    ''' Snapshot cloned in the constructor before any edit. It is the reference that RestoreData,
    ''' HasCompositionChanged and IsValueChanged compare against or copy from.
    ''' </summary>
    Dim cloneVsep As VerticalSeparator ' to be modified freely

    ''' <summary>
    ''' Routed command bound in the constructor to ExecutedDedignCommand and
    ''' CanExecuteDedignCommand; whatever design control invokes it is enabled or disabled by the
    ''' CanExecute handler.
    ''' </summary>
    Public Shared ReadOnly DesignCommand As RoutedUICommand = New RoutedUICommand()

    ''' <summary>
    ''' Dirty tracking stays off for the dialog's whole lifetime; UltraButtonOK_Click turns it back
    ''' on before saving.
    ''' </summary>
    Public Sub New(ByVal p_Nodes As List(Of UnitOperationBase))
        MyBase.New(p_Nodes)
        Me.InitializeComponent()
        'Do not set the case to dirty until change is to be apply 
        FlarenetApplication.Instance.CurrentCase.ScenManager.DisableDirty()


        Me.CommandBindings.Add(New CommandBinding(DesignCommand, AddressOf ExecutedDedignCommand, AddressOf CanExecuteDedignCommand))

        ' The clone must be taken here, before InitializeControls or any handler can change the
        ' object, or the snapshot would already hold edited values.
        mVerticalSeparator = m_UnitOperationObject
        cloneVsep = CType(mVerticalSeparator.Clone(), VerticalSeparator)
    End Sub

    Protected Overrides Sub RestoreData()
        MyBase.RestoreData()
        ' Reverts every field of the live object to the values it had when the dialog opened,
        ' after the base class restores its own data.
        mVerticalSeparator.CopyFrom(cloneVsep)
    End Sub

    ''' <summary>
    ''' Initializes dialog
    ''' </summary>
    ''' <param name="e">EventArgs</param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)

        ' With several nodes, the name, connection and ignore boxes are hidden and the remaining
        ' boxes are initialized through the base multiple-edit path. None of the single-edit
        ' grids, basis or handlers below are set up in that case.
        If IsMultipleEdit Then
            FlarenetEditBoxName.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxInlet.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxInletAt.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxOutlet.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxOutletAt.Visibility = Windows.Visibility.Hidden
            FlarenetEditBoxIgnore.Visibility = Windows.Visibility.Hidden

            InitializeControlsWhenMultipleEdit(GetAllEditBoxes)
        Else
            InitializeControls()
            ' PreviewMouseDown runs before the box reacts, so CheckDynamicMode can cancel the
            ' click before the connection or ignore field opens.
            AddHandler FlarenetEditBoxOutlet.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxOutletAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxInlet.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxInletAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxIgnore.PreviewMouseDown, AddressOf CheckDynamicMode
            ' The rating handler is attached only after InitializeControls has already called
            ' InitialRating once, so the initial enable state does not depend on this event.
            AddHandler FlarenetEditRateSeparate.ValueChanged, AddressOf FlarenetEditRateSeparate_Changed
        End If
    End Sub

    ''' <summary>
    ''' Shows the dynamic-mode message and marks the mouse event handled, which stops the connection
    ''' and ignore boxes from being edited while the case is in dynamic mode.
    ''' </summary>
    Private Sub CheckDynamicMode(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode = True Then
            MsgBox(ResourcesMessage.Message_Flowsheet_Dynamic_Ignore)
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Initilizes the fields for VerticalSeparatorEditor
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub InitializeControls()
        'call initial composition function so that it can be initialized after reset button being clicked
        Me.InitialComposition()

        ' Passes the inlet and outlet boxes to the base helper; the two Nothing arguments leave
        ' the base class's remaining connection slots unused for this unit.
        Me.InitialFlarenetEditBoxAsConnectionComboBox(FlarenetEditBoxInlet, FlarenetEditBoxInletAt, FlarenetEditBoxOutlet, FlarenetEditBoxOutletAt, Nothing, Nothing)
        MyBase.InitializeControls()

        InitialBasis()
        InitialRating()
        InitialSummaryGrid()
    End Sub

    ''' <summary>
    ''' Fills the basis combo from the en_Basis enum, excluding Ignored. Distinct drops repeated
    ''' values, so enum names that share one value appear only once. The combo is then preselected
    ''' from the separator's current composition basis.
    ''' </summary>
    Private Sub InitialBasis()
        Dim lValues As List(Of TextValuePair) = New List(Of TextValuePair)

        For Each currentBasisType As Object In [Enum].GetValues(GetType(Common.en_Basis)).Cast(Of Common.en_Basis)().Distinct()
            If Not currentBasisType = Common.en_Basis.Ignored Then
                lValues.Add(New TextValuePair(EnumToString(currentBasisType), currentBasisType))
            End If
        Next
        FlarenetEditBoxBasis.DataSource = lValues
        FlarenetEditBoxBasis.DisplayMember = "Text"
        FlarenetEditBoxBasis.ValueMember = "Value"

        ' Setting Value here can raise ValueChanged, which runs ChangeBasis and rebuilds the
        ' composition grid.
        FlarenetEditBoxBasis.Value = CType(m_UnitOperationObject, VerticalSeparator).NoVaporComposition.Basis.ValueAsObject
    End Sub

#Region "Composition"

    ''' <summary>
    ''' Builds a fresh two-column string table with one row per component, in the order
    ''' GetComponents returns them. Row i therefore matches Fraction(i), which LoadComposition and
    ''' UpdateComposition rely on. Each fraction is formatted with the configured fraction format
    ''' and the current culture. Calling it again replaces the grid's data source entirely.
    ''' </summary>
    Private Sub InitialComposition()
        Dim lTable As New DataTable()
        Dim formatPercentage As String = XmlUtility.GetFormat("Composition", "Fraction")
        Dim allComponents As List(Of Component) = FlarenetApplication.Instance.GetComponents
        Dim vsep As VerticalSeparator = m_UnitOperationObject

        lTable.Columns.Add("Components", GetType(String))
        lTable.Columns.Add("Fraction", GetType(String))

        For componentIndex As Integer = 0 To allComponents.Count - 1
            Dim row As DataRow = lTable.NewRow
            row(0) = allComponents(componentIndex).Name
            row(1) = vsep.NoVaporComposition.Fraction(componentIndex).ToString(formatPercentage, System.Globalization.CultureInfo.CurrentCulture)
            lTable.Rows.Add(row)
        Next
        UltraGridComposition.DataSource = lTable.DefaultView
    End Sub
    ''' <summary>
    ''' Any committed row edit pushes the whole grid back into the object and normalises it.
    ''' </summary>
    Private Sub UltraGridComposition_RecordUpdated(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.RecordUpdatedEventArgs) Handles UltraGridComposition.RecordUpdated
        UpdateComposition()
    End Sub
    ''' <summary>
    ''' Only the fraction column stays editable.
    ''' </summary>
    Private Sub UltraGridComposition_FieldLayoutInitialized(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs) Handles UltraGridComposition.FieldLayoutInitialized
        If UltraGridComposition.FieldLayouts.Count > 0 Then
            'the component column can't be Edited.
            UltraGridComposition.FieldLayouts(0).Fields(0).Settings.AllowEdit = False

        End If

        CustomizeGrid(UltraGridComposition)


    End Sub

    Private Sub UltraGridComposition_InitializeRecord(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.InitializeRecordEventArgs) Handles UltraGridComposition.InitializeRecord
        Dim record As Infragistics.Windows.DataPresenter.DataRecord = e.Record
        If Not record Is Nothing Then
            record.Cells(0).EditorStyle = SetupTextColorStyle(Brushes.Black)
            ' Column 1 uses a text editor, so EditModeEnding receives the raw text and can reject
            ' it before it reaches the table.
            record.Cells(1).EditorType = GetType(XamTextEditor)
            record.Cells(1).EditorStyle = SetupTextColorStyle(Brushes.Black)
        End If
    End Sub
    ''' <summary>
    ''' Rejects non-numeric or negative entries; for example "abc" and "-0.1" are refused while
    ''' "0.25" is accepted. Only an accepted value marks the Composition property valid. Parsing
    ''' uses the current culture, matching how InitialComposition formatted the values.
    ''' </summary>
    Private Sub UltraGridComposition_EditModeEnding(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.EditModeEndingEventArgs) Handles UltraGridComposition.EditModeEnding
        If Not IsNumeric(e.Editor.Value) Then
            e.AcceptChanges = False
        ElseIf Double.Parse(e.Editor.Value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture) < 0 Then
            e.AcceptChanges = False
        Else
            e.AcceptChanges = True
            MarkPropertyAsValid("Composition", True)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Binds the result summary grid, then the property summary. The internal choke tab is shown,
    ''' and drawn in red, only when the separator holds choke results; otherwise it is collapsed.
    ''' </summary>
    Private Sub InitialSummaryGrid()
        UltraGridEndSummary.DataSource = GetSummaryDataTable.DefaultView

        CustomizeGrid(UltraGridEndSummary)

        InitialSummaryGridProperty()

        Dim separator As VerticalSeparator = CType(m_UnitOperationObject, VerticalSeparator)
        If separator.InternalChokeResObjs.Count > 0 Then
            ' SingleOrDefault expects at most one tab with this name; more than one would throw.
            Dim internalChokeTab As TabItem = tabControl.Items.OfType(Of TabItem).SingleOrDefault(Function(n) n.Name = "InternalChokeTab")
            internalChokeTab.Visibility = Windows.Visibility.Visible
            internalChokeTab.Foreground = Brushes.Red
            UltraGridChokeSummary.DataSource = GetInternalChokeSummaryTable(separator.InternalChokeResObjs).DefaultView
            CustomizeGrid(UltraGridChokeSummary)
        Else

            tabControl.Items.OfType(Of TabItem).SingleOrDefault(Function(n) n.Name = "InternalChokeTab").Visibility = Windows.Visibility.Collapsed

        End If
    End Sub

    ''' <summary>
    ''' Prepare information to be put into the summary table 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitialSummaryGridProperty()
        ' ResObj can be Nothing; in that case the property grid is left unbound.
        Dim resObj As SeparatorData = CType(m_UnitOperationObject, VerticalSeparator).ResObj
        Dim columnList As New List(Of String)
        columnList.Add("Property")
        columnList.Add("Value")

        Dim Table As New DataTable()

        For Each i As String In columnList
            Table.Columns.Add(i, GetType(String))
        Next

        If Not resObj Is Nothing Then
            Dim T As Type = GetType(SeparatorData)
            Dim rw As DataRow

            ' Row order is fixed: rows 0 and 1 hold names, and rows 2 to 4 hold the values that
            ' UltraGridEndSummaryTest_InitializeRecord may colour red.
            rw = Table.NewRow
            rw(0) = "Scenario Name"
            rw(1) = resObj.ScenarioName
            Table.Rows.Add(rw)

            rw = Table.NewRow
            rw(0) = "Separator Name"
            rw(1) = resObj.SeparatorName
            Table.Rows.Add(rw)

            rw = Table.NewRow
            rw(0) = "ProbSeparation"
            rw(1) = resObj.ProbSeparation
            Table.Rows.Add(rw)

            rw = Table.NewRow
            ' Each label ends with the trimmed unit in brackets, and the value is read by property
            ' name from the result object.
            rw(0) = "Minimum Diameter" + "(" + Trim(resObj.MinSepPathLength.Unit) + ")"
            rw(1) = resObj.GetPropertyValue(resObj.MinSepPathLength.PropertyName, 0)
            Table.Rows.Add(rw)

            'for rating
            rw = Table.NewRow
            rw(0) = "Max Droplet Diameter Result" + "(" + Trim(resObj.RatingMaxDropletDiameterRated.Unit) + ")"
            rw(1) = resObj.GetPropertyValue(resObj.RatingMaxDropletDiameterRated.PropertyName, 0)
            Table.Rows.Add(rw)

            UltraGridEndSummaryTest.DataSource = Table.Rows
            CustomizeGrid(UltraGridEndSummaryTest)
        End If
    End Sub

    ''' <summary>
    ''' Empty cells are skipped, so only cells with a value go through violation highlighting.
    ''' </summary>
    Private Sub UltraGridEndSummary_InitializeCellValuePresenter(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.InitializeCellValuePresenterEventArgs) Handles UltraGridEndSummary.InitializeCellValuePresenter
        If Not (TypeOf e.CellValuePresenter.Value Is DBNull) Then
            HighLightedViolation(e)
        End If
    End Sub

    ''' <summary>
    ''' Rows 0 and 1 are never coloured. Rows 2, 3 and 4 turn red together when ProbSeparation is
    ''' true; for example, with ProbSeparation True the ProbSeparation, Minimum Diameter and Max
    ''' Droplet rows all show a red value.
    ''' </summary>
    Private Sub UltraGridEndSummaryTest_InitializeRecord(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.InitializeRecordEventArgs) Handles UltraGridEndSummaryTest.InitializeRecord
        Dim record As Infragistics.Windows.DataPresenter.DataRecord = e.Record
        If record IsNot Nothing Then
            Dim index As Integer = record.Index
            'skip the first two lines
            If index <> 0 AndAlso index <> 1 Then
                Dim resObj As SeparatorData = CType(m_UnitOperationObject, VerticalSeparator).ResObj
                Dim showRed As Boolean = False
                Select Case index
                    Case 2, 3, 4
                        showRed = resObj.ProbSeparation
                End Select
                If showRed Then
                    ' The editor type is set to XamTextEditor so that the warning style, which
                    ' targets that type, applies.
                    record.Cells(1).EditorType = GetType(XamTextEditor)
                    record.Cells(1).EditorStyle = SetupWarningStyle()
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns a new style on each call that sets the foreground of XamTextEditor to red.
    ''' </summary>
    Private Function SetupWarningStyle() As Windows.Style

        Dim lStyle As Windows.Style = New Windows.Style
        lStyle.TargetType = GetType(XamTextEditor)

        Dim lSetter As New Windows.Setter
        lSetter.Property = Windows.Controls.Control.ForegroundProperty
        lSetter.Value = Brushes.Red
        lStyle.Setters.Add(lSetter)

        Return lStyle
    End Function

#Region "Load/Save Data"
    ''' <summary>
    ''' Rewrites the existing rows in place instead of rebinding. It assumes the table already has
    ''' at least one row per component, as InitialComposition builds it from the same component
    ''' list.
    ''' </summary>
    Private Sub LoadComposition()
        'Populate cloned field to the grid
        Dim table As DataTable = CType(UltraGridComposition.DataSource, DataView).Table
        Dim formatPercentage As String = XmlUtility.GetFormat("Composition", "Fraction")
        Dim allComponents As List(Of Component) = FlarenetApplication.Instance.GetComponents
        Dim vsep As VerticalSeparator = m_UnitOperationObject

        For componentIndex As Integer = 0 To allComponents.Count - 1
            Dim row As DataRow = table.Rows(componentIndex)
            row(0) = allComponents(componentIndex).Name
            row(1) = vsep.NoVaporComposition.Fraction(componentIndex).ToString(formatPercentage, System.Globalization.CultureInfo.CurrentCulture)
        Next
    End Sub
    ''' <summary>
    ''' Copies every grid row back into Fraction by index, then normalises the composition. The grid
    ''' itself is not refreshed here; LoadComposition has to run afterwards to show the normalised
    ''' numbers.
    ''' </summary>
    Private Sub UpdateComposition()
        Dim formatPercentage As String = XmlUtility.GetFormat("Composition", "Fraction")
        Dim allComponents As List(Of Component) = FlarenetApplication.Instance.GetComponents
        Dim vsep As VerticalSeparator = m_UnitOperationObject
        Dim table As DataTable = CType(UltraGridComposition.DataSource, DataView).Table
        For componentIndex As Integer = 0 To table.Rows.Count - 1
            vsep.NoVaporComposition.Fraction(componentIndex) = CType(table.Rows(componentIndex).Item(1), Double).ToString(formatPercentage, System.Globalization.CultureInfo.CurrentCulture)
        Next

        vsep.NoVaporComposition.Normalise()
    End Sub
    ''' <summary>
    ''' Compares the live fraction array element by element with the snapshot and stops at the first
    ''' difference. Its length is taken from the live array.
    ''' </summary>
    Private Function HasCompositionChanged() As Boolean
        Dim flag As Boolean = False
        For i As Integer = 0 To mVerticalSeparator.NoVaporComposition.FractionArray.GetLength(0) - 1
            If mVerticalSeparator.NoVaporComposition.FractionArray(i) <> cloneVsep.NoVaporComposition.FractionArray(i) Then
                flag = True
                Exit For
            End If
        Next

        Return flag
    End Function

    ''' <summary>
    ''' Turns dirty tracking back on before saving. In multiple edit each node is saved and all
    ''' nodes are reported updated together. In single edit, validation messages and save messages
    ''' are collected, connections are committed before SaveValues, and the case is marked dirty
    ''' only if the composition or a design value differs from the snapshot. The dialog closes only
    ''' when no message was collected; otherwise the errors are shown and it stays open.
    ''' </summary>
    Private Sub UltraButtonOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonOK.Click
        Dim lMessage As String = String.Empty
        FlarenetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
        If IsMultipleEdit Then
            For Each node As BaseObject In m_Nodes
                lMessage.AppendLine(SaveWhenMultipleEdit(node, GetAllEditBoxes))
            Next
            Me.OnNodeUpdated(New List(Of UnitOperationBase)(m_Nodes.Cast(Of UnitOperationBase)))
        Else 'to single edit
            lMessage.AppendLine(ValidateData(m_UnitOperationObject, GetAllEditBoxes))

            ' Edit mode is cleared before the change checks and the save.
            m_UnitOperationObject.IsInEditMode = False
            If HasCompositionChanged() OrElse IsValueChanged() Then
                FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
            End If

            Me.m_UnitOperationObject.SaveConnectionsFromEditingToSaved()
            lMessage.AppendLine(SaveValues())
            Me.OnNodeUpdated(m_UnitOperationObject)
        End If


        If String.IsNullOrEmpty(lMessage) Then
            m_closeFromCancel = False
            Me.DialogResult = True
            Me.Close()
        Else
            System.Windows.MessageBox.Show(lMessage, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
        End If

    End Sub
#End Region

    ''' <summary>
    ''' The grid is written into the object and normalised first, then read back, so the user sees
    ''' the normalised fractions.
    ''' </summary>
    Private Sub UltraButtonNormalise_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonNormalise.Click
        Me.UpdateComposition()
        Me.LoadComposition()
    End Sub

    ''' <summary>
    ''' Stores the chosen basis on the composition first, so the rebuilt grid formats fractions
    ''' under the new basis.
    ''' </summary>
    Private Sub ChangeBasis(ByVal sender As Object, ByVal e As EventArgs) Handles FlarenetEditBoxBasis.ValueChanged
        CType(m_UnitOperationObject, VerticalSeparator).NoVaporComposition.Basis.CopyValue(FlarenetEditBoxBasis.Value, 0)
        InitialComposition()
    End Sub

    ''' <summary>
    ''' Override this event to handle selection changed even even if the new value has equal index with the original one. 
    ''' </summary>
    ''' <remarks>When FlarenetEditBoxOutlet_ComboBoxSelectionChanged is triggered, The changed value is not passed to the mVerticalSeparator object yet.
    ''' If the SelectionChangedEventArgs e.AddedItems is empty, use the last saved cyclone mVerticalSeparator.Downstream.Name and find the AddedItem</remarks>
    Private Sub FlarenetEditBoxOutlet_ComboBoxSelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles FlarenetEditBoxOutlet.ValueChanged, FlarenetEditBoxOutletAt.ValueChanged, FlarenetEditBoxInlet.ValueChanged, FlarenetEditBoxInletAt.ValueChanged
        'call the function in formbaseedit
        Me.FlarenetEditBoxConnectionComboBoxSelectionChanged(sender, FlarenetEditBoxInlet, FlarenetEditBoxInletAt, FlarenetEditBoxOutlet, FlarenetEditBoxOutletAt, Nothing, Nothing)
    End Sub

    ''' <summary>
    '''  when the design button is clicked. The design calculation is done here, then set the value to the corresponding property. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DesignSeparator()
        ' Validation and save messages are accumulated here but are shown only if sizing fails.
        Dim lMessage As String = String.Empty
        ' Save data into node
        lMessage.AppendLine(ValidateData(m_UnitOperationObject, GetAllEditBoxes))
        lMessage.AppendLine(SaveValues())

        'record current unit
        Dim curUnit As Common.en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit

        'note : Set the design/rating calculation to MKS unit (design requires MKS unit)
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(en_Units.MKS)
        'do the sizing
        Dim lResult As Boolean = New Sizing().SizeVerticalSeparator(m_UnitOperationObject, Nothing)
        'restore the unit
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(curUnit)

        ' On success the sized diameter and settling velocity are copied from the object into
        ' their edit boxes.
        If lResult Then
            'get value after doing the design
            FlarenetEditBoxDesignDesignDiameter.Value = FlarenetEditBox.ProcessValue(CType(m_UnitOperationObject, VerticalSeparator).DesignDiameter.Value)
            FlarenetEditBoxSettlingVelocity.Value = FlarenetEditBox.ProcessValue(CType(m_UnitOperationObject, VerticalSeparator).Vsettling.Value)
        Else
            MessageBox.Show(lMessage, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer)
        End If
    End Sub

    ''' <summary>
    ''' When design button is clicked, do the design calculation
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ExecutedDedignCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        DesignSeparator()
    End Sub

    ''' <summary>
    ''' Verify,before doing the design calculation, whether all required parameters have been set. 
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CanExecuteDedignCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Only FlarenetEditBox3 is checked; the command is enabled exactly when its validation
        ' returns no message.
        Dim lMessage As String = String.Empty
        'Add required edit box here
        Dim lEditBoxes As List(Of FlarenetEditBox) = New List(Of FlarenetEditBox)
        lEditBoxes.Add(FlarenetEditBox3)
        lMessage.AppendLine(ValidateData(m_UnitOperationObject, lEditBoxes))
        If String.IsNullOrEmpty(lMessage) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    ''' <summary>
    ''' Check whether the design properties have been changed
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsValueChanged() As Boolean
        ' Walks six design settings in a fixed order and stops at the first one that differs from
        ' the snapshot. Diameter and the compressible transition are compared with
        ' Common.CompareValue, whose True result is treated as a change; the four method and flag
        ' settings use plain inequality.
        Dim hasChanged As Boolean = False

        For iCountValue As Integer = 0 To 5
            Select Case iCountValue
                Case 0
                    If Common.CompareValue(mVerticalSeparator.Diameter.Value, cloneVsep.Diameter.Value) Then
                        hasChanged = True
                        Exit For
                    End If
                Case 1
                    If mVerticalSeparator.FittingLossMethod <> cloneVsep.FittingLossMethod Then
                        hasChanged = True
                        Exit For
                    End If
                Case 2
                    If mVerticalSeparator.IsothermalPressureDrop <> cloneVsep.IsothermalPressureDrop Then
                        hasChanged = True
                        Exit For
                    End If
                Case 3
                    If mVerticalSeparator.TwoPhaseCorrection <> cloneVsep.TwoPhaseCorrection Then
                        hasChanged = True
                        Exit For
                    End If
                Case 4
                    If mVerticalSeparator.SwageMethod <> cloneVsep.SwageMethod Then
                        hasChanged = True
                        Exit For
                    End If
                Case 5
                    If Common.CompareValue(mVerticalSeparator.CompressibleTransition.Value, cloneVsep.CompressibleTransition.Value) Then
                        hasChanged = True
                        Exit For
                    End If
            End Select
        Next

        Return hasChanged
    End Function

    Private Sub FlarenetEditRateSeparate_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        InitialRating()
    End Sub
    ''' <summary>
    ''' The max droplet diameter box is enabled only while the rate-separate box is set;
    ''' FlarenetEditRateSeparate_Changed re-runs this on every change.
    ''' </summary>
    Private Sub InitialRating()
        'Disable MaxDroplet Diameter if not select
        FlarenetEditMaxDropletDiameter.IsEnabled = FlarenetEditRateSeparate.Value

    End Sub
    ''' <summary>
    '''  Put internal chokes into data table
    ''' </summary>
    ''' <param name="chokes">list of choke result objects</param>
    ''' <returns>Data table will internal chokes information</returns>
    ''' <remarks></remarks>
    Private Function GetInternalChokeSummaryTable(ByVal chokes As List(Of ChokeResultData)) As DataTable
        ' Builds one row per choke property and one value column per choke. A single choke gives a
        ' column named "Value", while three chokes give "Value_1", "Value_2" and "Value_3".
        ' Returns Nothing for an empty list, although InitialSummaryGrid only calls it when the
        ' list is non-empty.
        If chokes.Count = 0 Then
            Return Nothing
        Else
            ' Edit mode is switched off while the values are formatted and is restored to its
            ' earlier state before the table is returned.
            Dim bIsInEditMode As Boolean = m_UnitOperationObject.IsInEditMode
            m_UnitOperationObject.IsInEditMode = False
            Dim Table As New DataTable()
            Dim ColumnList As New List(Of String)
            ColumnList.Add("Internal Choking Property")
            For i As Integer = 0 To chokes.Count - 1
                Dim ColumnValue As String = IIf(chokes.Count > 1, "Value_" + (i + 1).ToString, "Value")
                ColumnList.Add(ColumnValue)
            Next
            For Each display As String In ColumnList
                Table.Columns.Add(display, GetType(String))
            Next

            Dim Row As DataRow

            Row = Table.NewRow
            Row(0) = FnetResources.ResourcesProperty.Property_ChokeLocation
            For j As Integer = 0 To chokes.Count - 1
                Row(j + 1) = GetChokeLocation(chokes(j))
            Next
            Table.Rows.Add(Row)

            Row = Table.NewRow
            ' Each property label carries the current unit string for its quantity in brackets,
            ' and each value goes through the choke's own formatter followed by ProcessValue.
            Row(0) = FnetResources.ResourcesProperty.Property_ChokePressure + "(" & XmlUtility.GetUnitString("Pressure") & ")"
            For j As Integer = 0 To chokes.Count - 1
                Row(j + 1) = FlarenetEditBox.ProcessValue(chokes(j).FormatValue("ChokePressure", chokes(j).ChokePressure))
            Next
            Table.Rows.Add(Row)

            Row = Table.NewRow
            Row(0) = FnetResources.ResourcesProperty.Property_ChokeTemperature + "(" & XmlUtility.GetUnitString("Temperature") & ")"
            For j As Integer = 0 To chokes.Count - 1
                Row(j + 1) = FlarenetEditBox.ProcessValue(chokes(j).FormatValue("ChokeTemperature", chokes(j).ChokeTemperature))
            Next
            Table.Rows.Add(Row)

            Row = Table.NewRow
            Row(0) = FnetResources.ResourcesProperty.Property_ChokeVelocity + "(" & XmlUtility.GetUnitString("Velocity") & ")"
            For j As Integer = 0 To chokes.Count - 1
                Row(j + 1) = FlarenetEditBox.ProcessValue(chokes(j).FormatValue("ChokeVelocity", chokes(j).ChokeVelocity))
            Next
            Table.Rows.Add(Row)

            Row = Table.NewRow
            Row(0) = FnetResources.ResourcesProperty.Property_ChokeRhoV2 + "(" & XmlUtility.GetUnitString("RVS") & ")"
            For j As Integer = 0 To chokes.Count - 1
                Row(j + 1) = FlarenetEditBox.ProcessValue(chokes(j).FormatValue("ChokeRhoV2", chokes(j).ChokeRhoV2))
            Next
            Table.Rows.Add(Row)

            m_UnitOperationObject.IsInEditMode = bIsInEditMode
            Return Table
        End If

    End Function

    ''' <summary>
    '''  determine the location of the  choke
    ''' </summary>
    ''' <param name="chokeres">internal choke result data object </param>
    ''' <returns>CHOKE LOCATION</returns>
    ''' <remarks></remarks>
    Public Function GetChokeLocation(ByVal chokeres As ChokeResultData) As String
        ' Matches the choke's inlet and outlet operation names against the separator and its
        ' upstream and downstream connections. For example, an outlet equal to the separator and
        ' an inlet equal to the upstream connection gives Upstream2Body. The reverse direction is
        ' checked second, and any pair that matches neither direction falls back to InternalChoke.
        Dim vsep As VerticalSeparator = m_UnitOperationObject

        If chokeres.OutletOpName.Equals(vsep.Name) Then
            ' The connection objects are looked up by position and their Name is read directly, so
            ' a separator with no connection at that position is not handled here.
            If chokeres.InletOpName.Equals(vsep.GetConnectionObjectByPosition(ConnectionPosition.Upstream).Name) Then
                Return ResourcesProperty.Property_Upstream2Body
            ElseIf chokeres.InletOpName.Equals(vsep.GetConnectionObjectByPosition(ConnectionPosition.Downstream).Name) Then
                Return ResourcesProperty.Property_Downstream2Body
            End If
        End If

        If chokeres.InletOpName.Equals(vsep.Name) Then
            If chokeres.OutletOpName.Equals(vsep.GetConnectionObjectByPosition(ConnectionPosition.Upstream).Name) Then
                Return ResourcesProperty.Property_Body2Upstream
            ElseIf chokeres.OutletOpName.Equals(vsep.GetConnectionObjectByPosition(ConnectionPosition.Downstream).Name) Then
                Return ResourcesProperty.Property_Body2Downstream
            End If
        End If

        Return ResourcesProperty.Property_InternalChoke
    End Function




End Class
