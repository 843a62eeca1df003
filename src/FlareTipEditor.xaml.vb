' Runs the editor window for one flare tip, or for several at once, in a multiple-edit mode that
' hides the fields specific to one object. The constructor snapshots the tip into a backup clone,
' and RestoreData copies that clone back on cancel, because curve edits in the window go straight
' to the live tip. In single-edit mode, result summary grids (overall, inlet/outlet ends, internal
' choking) are built from the tip's result objects as string DataTables. The pressure-drop curves
' are edited through two grids and four commands that all work on ActiveCurve. On OK, the curves
' are compared with the clone to set the dirty flag, and then the values are validated and saved.
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Globalization
Imports System.Linq

Imports FlarenetFramework
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports System.Windows.Input
Imports FnetUtilities


Public Class FlareTipEditor
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Backup clone flare tip data into a temp object if cancel
    ''' </summary>
    ''' <remarks></remarks>
    Private cloneTip As FlareTip

#Region "Constructor"
    ''' <summary>
    ''' The base constructor sets m_UnitOperationObject from the nodes, and _Tip is cast from it
    ''' before InitializeComponent runs. The clone is created and filled between DisableDirty and
    ''' EnableDirty, so that copying falls outside dirty tracking.
    ''' </summary>
    Public Sub New(ByVal p_Nodes As List(Of UnitOperationBase))
        MyBase.New(p_Nodes)
        ' _Tip is the same object as m_UnitOperationObject, typed as FlareTip, so every grid and
        ' command edit changes the live tip at once.
        _Tip = CType(m_UnitOperationObject, FlareTip)
        InitializeComponent()
        FlarenetApplication.Instance.CurrentCase.ScenManager.DisableDirty()
        cloneTip = New FlareTip()
        'Clone UO properties to save when cancel
        CloneUO()
        FlarenetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
    End Sub
#End Region

#Region "property member"
    ''' <summary>
    ''' Unit labels are computed once, when the field is initialized, and are wrapped in
    ''' parentheses, for example "(" plus the unit string plus ")".
    ''' </summary>
    Private m_PresUnit As String = "(" & XmlUtility.GetUnitString("DeltaPressure") & ")"
    Private m_MassflowUnit As String = "(" & XmlUtility.GetUnitString("MassFlow") & ")"

    ''' <summary>
    ''' The setter raises PropertyChanged only when the new text differs, so assigning the same
    ''' label causes no binding refresh.
    ''' </summary>
    Public Property PressureUnit As String
        Get
            Return m_PresUnit
        End Get
        Set(ByVal value As String)
            If m_PresUnit <> value Then
                m_PresUnit = value
                Me.NotifyPropertychanged("PressureUnit")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This follows the same rule as PressureUnit: it notifies only on a real change.
    ''' </summary>
    Public Property MassFlowUnit As String
        Get
            Return m_MassflowUnit
        End Get
        Set(ByVal value As String)
            If m_MassflowUnit <> value Then
                m_MassflowUnit = value
                Me.NotifyPropertychanged("MassFlowUnit")
            End If
        End Set
    End Property

    Private _Tip As FlareTip
#End Region

#Region "Private Methods"
    Private m_massflowFormat As String = String.Empty

    ''' <summary>
    ''' Must run after cloneTip is constructed; the constructor keeps that order.
    ''' </summary>
    Private Sub CloneUO()
        cloneTip.CopyFrom(m_UnitOperationObject)
    End Sub

    ''' <summary>
    ''' The base restore runs first, and then the live object is overwritten from the clone, which
    ''' undoes curve edits made directly on _Tip.
    ''' </summary>
    Protected Overrides Sub RestoreData()
        MyBase.RestoreData()
        m_UnitOperationObject.CopyFrom(cloneTip)
    End Sub
#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' In multiple-edit mode, the name, connection, ignore and use-curves boxes and the curves
    ''' group are hidden, and only the shared edit boxes are initialized. In single-edit mode, the
    ''' full tip data is loaded. The mouse-down guards are attached in both modes.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As System.EventArgs)
        MyBase.OnInitialized(e)
        If IsMultipleEdit Then
            FlarenetEditBoxName.Visibility = Visibility.Hidden
            FlarenetEditBoxInlet.Visibility = Visibility.Hidden
            FlarenetEditBoxInletAt.Visibility = Visibility.Hidden
            FlarenetEditBoxIgnore.Visibility = Visibility.Hidden
            FlarenetEditBoxUseCurves.Visibility = Visibility.Hidden
            UltraGroupBoxCurves.Visibility = Visibility.Hidden
            InitializeControlsWhenMultipleEdit(GetAllEditBoxes)
        Else      'Form load in normal edit mode - load form data for relevant Tip object
            InitializeControls()
        End If
        ' Restrict these boxes to mouse click action, because DropdownBox won't pop up when has keyboard enter event. It does not popup when open the tip editor the first time.
        AddHandler FlarenetEditBoxInlet.PreviewMouseDown, AddressOf CheckDynamicMode
        AddHandler FlarenetEditBoxInletAt.PreviewMouseDown, AddressOf CheckDynamicMode
        AddHandler FlarenetEditBoxIgnore.PreviewMouseDown, AddressOf CheckDynamicMode
    End Sub

    ''' <summary>
    ''' In dynamic mode, this shows the message and marks the mouse-down as handled, so the box
    ''' never receives the click and its dropdown cannot open. Outside dynamic mode, the click
    ''' passes through untouched.
    ''' </summary>
    Private Sub CheckDynamicMode(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic_Ignore)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The summary grids are built first. The NHV status label is then reset to empty, collapsed
    ''' and orange, and it is made visible only for the two statuses tested below, so any other
    ''' status leaves it hidden.
    ''' </summary>
    Protected Overrides Sub InitializeControls()
        ' Add Status Text on top of tabcontrol
        InitialGridSummary()
        Dim status As NHVCalcStatus = Me._Tip.GetNHVCalcStatus()
        Me.lblNHVCalcStatus.Content = String.Empty
        Me.lblNHVCalcStatus.Visibility = Visibility.Collapsed
        Me.lblNHVCalcStatus.Foreground = Brushes.Orange
        If status = NHVCalcStatus.NoDBSupport Then
            Me.lblNHVCalcStatus.Content = FnetResources.ResourcesXaml.Content_NoDBSupport
            Me.lblNHVCalcStatus.Visibility = Visibility.Visible
        ElseIf status = NHVCalcStatus.NoCompositionResult Then
            Me.lblNHVCalcStatus.Content = FnetResources.ResourcesXaml.Content_NoCompositionResult
            Me.lblNHVCalcStatus.Visibility = Visibility.Visible
        End If

        ' These format properties raise no PropertyChanged, so they are assigned here, before the
        ' curve grids are set up and the base initialization runs.
        Me.MolWtFormat = XmlUtility.GetFormat("DpCurvePt", "MolWt")
        Me.MassflowFormat = XmlUtility.GetFormat("DpCurvePt", "MassFlow")
        Me.PressureFormat = XmlUtility.GetFormat("DpCurvePt", "PresDrop")

        InitialCurvesDataGrids()
        InitialFlarenetEditBoxAsConnectionComboBox(FlarenetEditBoxInlet, FlarenetEditBoxInletAt, Nothing, Nothing, Nothing, Nothing)
        MyBase.InitializeControls()
        ' The handler is called directly with Nothing arguments. It reads only the box value, so
        ' this just syncs the curves group's enabled state with the loaded setting.
        FlarenetEditBoxUseCurves_ValueChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The grid language follows the current thread culture, so numbers are shown and typed in that
    ''' culture. The edit handlers are attached, and ActiveCurve is then set to the curve with the
    ''' lowest MolWt, or Nothing when the tip has no curves.
    ''' </summary>
    Private Sub InitialCurvesDataGrids()
        Dim uiCultureXMLLanguage As XmlLanguage = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        InputLanguageManager.Current.CurrentInputLanguage = CultureInfo.CurrentCulture
        UltraGridMolWt.Language = uiCultureXMLLanguage
        UltraGridCurvePt.Language = uiCultureXMLLanguage
        ' The following events could not be made from XML and must be coded manually here
        AddHandler UltraGridMolWt.EditModeEnding, AddressOf GridMolWt_EditEnding
        ' Add in this logic to prevent empty value to be set on curve point
        AddHandler UltraGridCurvePt.EditModeEnding, AddressOf GridCurvePt_EditEnding
        ' Both grids share one handler that re-sorts the updated record.
        AddHandler UltraGridMolWt.RecordUpdated, AddressOf Grid_RecordUpdated
        AddHandler UltraGridCurvePt.RecordUpdated, AddressOf Grid_RecordUpdated

        ' Style curve point grid
        UltraGridCurvePt.FieldLayoutSettings.SelectionTypeField = Infragistics.Windows.Controls.SelectionType.Range
        ' Indexing FieldLayouts(0) requires the curve-point grid's first field layout to exist
        ' already at this point.
        UltraGridCurvePt.FieldLayouts(0).FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed
        UltraGridCurvePt.FieldLayoutSettings.AllowClipboardOperations = AllowClipboardOperations.All

        ' Display first value
        ActiveCurve = (From p As DpCurve In _Tip.Curves Order By p.MolWt).FirstOrDefault()
    End Sub

    ''' <summary>
    ''' The setter compares references, so assigning the same curve instance raises nothing. The
    ''' curve-point validation, the write-back and the point commands all read this value. When it
    ''' is Nothing, adding a point does nothing and deleting is disabled.
    ''' </summary>
    Public Property ActiveCurve As DpCurve
        Get
            Return _ActiveCurve
        End Get
        Set(value As DpCurve)
            If value IsNot _ActiveCurve Then
                _ActiveCurve = value
                Me.NotifyPropertychanged("ActiveCurve")
            End If
        End Set
    End Property
    Dim _ActiveCurve As DpCurve
#End Region

#Region "Curve Grid event handle"
    ''' <summary>
    ''' A new molecular weight is rejected if it is not numeric, is unchanged, is below 2, or equals
    ''' the MolWt of any existing curve. Example: with curves at 18 and 44, editing 18 to 44 is
    ''' rejected, 1.5 is rejected, and 30 is accepted and enables OK.
    ''' </summary>
    Private Sub GridMolWt_EditEnding(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.EditModeEndingEventArgs)
        Dim doubleVal As Double
        If Not IsNumeric(e.Editor.Value) Then
            e.AcceptChanges = False
            Return
        End If
        doubleVal = CDbl(e.Editor.Value)
        Dim originalMolwt As Double = CDbl(e.Editor.OriginalValue)
        ' ensure no overwritting existing value
        If (doubleVal = originalMolwt OrElse doubleVal < 2 OrElse _Tip.Curves.Any(Function(p As DpCurve) p.MolWt = doubleVal)) Then
            e.AcceptChanges = False
            Return
        End If
        e.AcceptChanges = True
        Me.OkButton.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Field 0 is mass flow: the value is rejected if unchanged, negative, or equal to another
    ''' point's mass flow on ActiveCurve. Field 1 rejects only unchanged or negative values, so
    ''' duplicate pressure drops are allowed. For any other field index, AcceptChanges is left as
    ''' the grid set it. Example: with points at 10000 and 20000, entering 20000 is rejected and 0
    ''' is accepted.
    ''' </summary>
    Private Sub GridCurvePt_EditEnding(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.EditModeEndingEventArgs)
        Dim doubleVal As Double
        If Not IsNumeric(e.Editor.Value) Then
            e.AcceptChanges = False
            Return
        End If
        doubleVal = CDbl(e.Editor.Value)
        Dim originalvalue As Double = CDbl(e.Editor.OriginalValue)
        ' ensure no overwritting existing value
        If e.Cell.Field.Index = 0 Then
            If doubleVal = originalvalue OrElse doubleVal < 0 OrElse ActiveCurve.Points.Any(Function(p As DpCurvePt) p.MassFlow.Value = doubleVal) Then
                e.AcceptChanges = False
                Return
            End If
            e.AcceptChanges = True
            Me.OkButton.IsEnabled = True
        ElseIf e.Cell.Field.Index = 1 Then
            ' ignor original validation, trust grid validation
            If doubleVal = originalvalue OrElse doubleVal < 0 Then
                e.AcceptChanges = False
                Return
            End If
            e.AcceptChanges = True
            Me.OkButton.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' The record's DataItemIndex is used as a position in ActiveCurve.Points, so the grid's item
    ''' index has to match the list order. The editor value is converted with CDbl before the write.
    ''' </summary>
    Private Sub GridCurvePt_EditEnded(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.EditModeEndedEventArgs) Handles UltraGridCurvePt.EditModeEnded
        Dim index As Integer = e.Cell.Record.DataItemIndex
        Dim point As DpCurvePt = ActiveCurve.Points(index)

        Dim doubleVal As Double = CDbl(e.Editor.Value)
        ' The target property is chosen by the field's name: PresDrop writes pressure drop, the
        ' other field writes mass flow.
        If e.Cell.Field.Name = "PresDrop" Then
            point.PresDrop.Value = doubleVal
        Else
            point.MassFlow.Value = doubleVal
        End If
    End Sub

    ''' <summary>
    ''' After an edit, this moves the record to its sorted position; for example, changing a MolWt
    ''' of 18 to 60 moves that row after 44.
    ''' </summary>
    Private Sub Grid_RecordUpdated(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.RecordUpdatedEventArgs)
        ' To re-sort data record.
        e.Record.RefreshSortPosition()
    End Sub

#Region "Curve command"

    ' curve
    Public ReadOnly Property AddMolWtCommand As ICommand
        Get
            ' Each command is created on first access and cached, so every later binding gets the
            ' same instance.
            If _AddMolWtCommand Is Nothing Then
                _AddMolWtCommand = New RelayCommand(New Action(Of Object)(AddressOf ExecuteAddMolWt))
            End If
            Return _AddMolWtCommand
        End Get
    End Property

    'This function need to handle eventually during transaction stack to undo and redo.
    Private Sub ExecuteAddMolWt(ByVal o As Object)
        Dim t As New DpCurve(Me._Tip)   'this does not automatically add it the Tip.Curves collection
        ' The new MolWt is the highest existing one plus 10; for example, curves at 18 and 44 give
        ' 54. Max over an empty Curves throws, so at least one curve must exist.
        Dim newVal As Double = Me._Tip.Curves.Max(Function(p As DpCurve) p.MolWt) + 10
        t.MolWt = newVal
        Me._Tip.Curves.Add(t)
        Me.OkButton.IsEnabled = True
    End Sub

    Private _AddMolWtCommand As ICommand
    Private _DeleteMolWtCommand As ICommand
    Public ReadOnly Property DeleteMolWtCommand As ICommand
        Get
            If _DeleteMolWtCommand Is Nothing Then
                ' Only the delete commands carry a CanExecute predicate; the add commands are
                ' always executable.
                _DeleteMolWtCommand = New RelayCommand(New Action(Of Object)(AddressOf ExecuteDeleteMolWt), New Predicate(Of Object)(AddressOf PredictCanExecuteDeleteMolWt))

            End If
            Return _DeleteMolWtCommand
        End Get
    End Property

    ''' <summary>
    ''' The predicate guarantees that an active curve exists and that at least two curves exist, so
    ''' one curve is always left after removal.
    ''' </summary>
    Private Sub ExecuteDeleteMolWt(ByVal o As Object)
        ' This should always be allowed under WPF, otherwise the delete buttons on the grids would not show
        Me._Tip.Curves.Remove(ActiveCurve)
        Me.OkButton.IsEnabled = True
    End Sub


    Private Function PredictCanExecuteDeleteMolWt(ByVal o As Object) As Boolean
        ' Example: with one curve, this returns False, so WPF disables any control bound to the
        ' command.
        Return Me._Tip.Curves.Count > 1 AndAlso ActiveCurve IsNot Nothing
    End Function


    'Curve Point Grid Command
    Dim _AddPointCommand As ICommand
    Public ReadOnly Property AddPointCommand As ICommand
        Get
            If _AddPointCommand Is Nothing Then
                _AddPointCommand = New RelayCommand(New Action(Of Object)(AddressOf ExecuteAddPoint))
            End If
            Return _AddPointCommand
        End Get
    End Property

    ''' <summary>
    ''' The new point's mass flow is the highest on the curve plus 10000; for example, 5000 and
    ''' 12000 give 22000. Its pressure drop is whatever the DpCurvePt constructor sets. Max throws
    ''' on an empty Points list.
    ''' </summary>
    Private Sub ExecuteAddPoint(ByVal o As Object)
        If ActiveCurve IsNot Nothing Then
            Dim p As New DpCurvePt(ActiveCurve)
            Dim newVal As Double = ActiveCurve.Points.Max(Function(pp As DpCurvePt) pp.MassFlow.Value) + 10000
            p.MassFlow.Value = newVal
            ActiveCurve.Points.Add(p)
            Me.OkButton.IsEnabled = True
        End If
    End Sub

    Dim _DeletePointCommand As ICommand
    Public ReadOnly Property DeletePointCommand As ICommand
        Get
            If _DeletePointCommand Is Nothing Then
                _DeletePointCommand = New RelayCommand(New Action(Of Object)(AddressOf ExecuteDeletePoint), New Predicate(Of Object)(AddressOf PredictCanExecuteDeletePoint))
            End If
            Return _DeletePointCommand
        End Get
    End Property

    ''' <summary>
    ''' The command parameter must be a DpCurvePt, because DirectCast throws for any other type.
    ''' </summary>
    Private Sub ExecuteDeletePoint(ByVal o As Object)
        Dim p As DpCurvePt = DirectCast(o, DpCurvePt)
        ActiveCurve.Points.Remove(p)
        Me.OkButton.IsEnabled = True
    End Sub

    ''' <summary>
    ''' The parameter must be non-null and the curve must hold at least two points, so a curve is
    ''' never emptied through this command.
    ''' </summary>
    Private Function PredictCanExecuteDeletePoint(ByVal o As Object) As Boolean
        Return ActiveCurve IsNot Nothing AndAlso ActiveCurve.Points.Count > 1 AndAlso o IsNot Nothing
    End Function


#End Region
#End Region

#Region "Grid Summary methods"

    ''' <summary>
    ''' The edit-mode flag is saved, cleared while results are read, and restored at the end. The
    ''' overall and end tables get fixed string columns, and the choke table gets its columns from
    ''' PopulateInternalChokeResult. All three are filled only when the tip has a result object;
    ''' otherwise the grids show header-only tables.
    ''' </summary>
    Private Sub InitialGridSummary()
        Dim wasInEditMode As Boolean = Me.m_UnitOperationObject.IsInEditMode
        m_UnitOperationObject.IsInEditMode = False

        Dim columnNames As New List(Of String)()     'new columnNames list to gather Header column names for all grids
        columnNames.Add("Property")
        columnNames.Add("Value")
        Dim overallTable As New DataTable
        For Each columnHeader As String In columnNames
            overallTable.Columns.Add(columnHeader, GetType(System.String))
        Next

        columnNames = New List(Of String)()     'new columnNames list to gather Header column names for all grids
        Dim endTable As New DataTable
        columnNames.Add("Property")
        columnNames.Add("Inlet")
        columnNames.Add("Outlet")

        For Each columnHeader As String In columnNames
            endTable.Columns.Add(columnHeader, GetType(System.String))
        Next

        Dim chokeTable As New DataTable()

        ' Get the connected connections for inlets as testing this data.
        m_UnitOperationObject.GetAllConnectedConnections()
        Dim myTip As FlareTip = CType(m_UnitOperationObject, FlareTip)
        If myTip IsNot Nothing AndAlso myTip.ResObj IsNot Nothing Then
            PopulateOverallTable(overallTable, myTip.ResObj)
            PopulateEndTable(endTable, myTip)
            PopulateInternalChokeResult(chokeTable, myTip.InternalChokeResObjs)
        End If

        ' Each grid binds to the table's DefaultView and is then styled by CustomizeGrid.
        UltraGridOverallSummary.DataSource = overallTable.DefaultView
        CustomizeGrid(UltraGridOverallSummary)

        UltraGridEndSummary.DataSource = endTable.DefaultView
        CustomizeGrid(UltraGridEndSummary)

        'Change the visibility of Internal Choking tab based on the InternalChoking table that includes the table name
        If myTip.InternalChokeResObjs.Count > 0 Then
            ' The choke tab is looked up by its name and shown in red when choke results exist.
            ' SingleOrDefault throws if two tabs share that name.
            Dim t As TabItem = tabControl.Items.OfType(Of TabItem).SingleOrDefault(Function(n) n.Name = "TipExitChokeTab")
            t.Visibility = Visibility.Visible
            t.Foreground = Brushes.Red
            UltraGridChokeSummary.DataSource = chokeTable.DefaultView
            CustomizeGrid(UltraGridChokeSummary)
        Else
            Dim t As TabItem = tabControl.Items.OfType(Of TabItem).SingleOrDefault(Function(n) n.Name = "TipExitChokeTab")
            t.Visibility = Visibility.Collapsed
        End If
        ' The caller's edit-mode state is restored, whatever it was on entry.
        m_UnitOperationObject.IsInEditMode = wasInEditMode
    End Sub

    ''' <summary>
    ''' Rows are added in a fixed order. Each label carries its unit in parentheses, and each value
    ''' passes through FormatValue and then ProcessValue. The two pressure rows subtract a reference
    ''' pressure from the inlet-side pressure at index 0.
    ''' </summary>
    Private Sub PopulateOverallTable(ByVal overallTable As DataTable, ByVal result As Result)
        Dim udt As DataRow
        Dim p_value As Double
        Dim p As FlareTip = CType(Me.m_UnitOperationObject, FlareTip)
        udt = overallTable.NewRow()      'MassFlow(lb / h)
        udt.Item(0) = FnetResources.ResourcesProperty.Property_MassFlow & "(" & XmlUtility.GetUnitString("MassFlow") & ")"
        udt.Item(1) = FlarenetEditBox.ProcessValue(result.FormatValue("MassFlow", result.MassFlow))
        overallTable.Rows.Add(udt)

        udt = overallTable.NewRow()      'RatedFlow
        udt.Item(0) = FnetResources.ResourcesProperty.Property_RatedFlow & "(" & XmlUtility.GetUnitString("MassFlow") & ")"
        udt.Item(1) = FlarenetEditBox.ProcessValue(result.FormatValue("RatedFlow", result.RatedFlow))
        overallTable.Rows.Add(udt)

        udt = overallTable.NewRow()      'MolarFlow (mol/h)
        udt.Item(0) = FnetResources.ResourcesProperty.Property_MolarFlow & "(" & XmlUtility.GetUnitString("MolarFlow") & ")"
        udt.Item(1) = FlarenetEditBox.ProcessValue(result.FormatValue("MolarFlow", result.MolarFlow))
        overallTable.Rows.Add(udt)

        udt = overallTable.NewRow()     'MolWt (g/mol)
        udt.Item(0) = FnetResources.ResourcesProperty.Property_MolWt
        udt.Item(1) = FlarenetEditBox.ProcessValue(result.FormatValue("MolWt", result.MolWt))
        overallTable.Rows.Add(udt)

        udt = overallTable.NewRow()      'PresDrop(Pa)
        udt.Item(0) = FnetResources.ResourcesProperty.Property_PresDrop & "(" & XmlUtility.GetUnitString("Pressure") & ")"
        ' The reference starts at the solver's atmospheric pressure and is replaced by the
        ' scenario pressure unless that equals -32767. Example: PresStatic(0) of 150 and a
        ' reference of 101 give 49. If either operand equals -32767, the row receives -32767
        ' instead.
        p_value = FlarenetApplication.Instance.GetSolver().AtmosphericPressure.Value
        If FlarenetApplication.Instance.GetCurrentScenario().Pressure.Value <> -32767 Then
            p_value = FlarenetApplication.Instance.GetCurrentScenario().Pressure.Value
        End If
        If result.PresStatic(0).Value <> -32767 AndAlso p_value <> -32767 Then
            p_value = result.PresStatic(0).Value - p_value
        Else
            p_value = -32767
        End If
        udt.Item(1) = FlarenetEditBox.ProcessValue(result.FormatValue("PresDrop", p_value))
        overallTable.Rows.Add(udt)

        udt = overallTable.NewRow()      'TotalPressureDrop(Pa)
        udt.Item(0) = FnetResources.ResourcesProperty.Property_TotalPresDrop & "(" & XmlUtility.GetUnitString("Pressure") & ")"
        ' Same reference selection as above, applied to total pressure at index 0.
        p_value = FlarenetApplication.Instance.GetSolver().AtmosphericPressure.Value
        If FlarenetApplication.Instance.GetCurrentScenario().Pressure.Value <> -32767 Then
            p_value = FlarenetApplication.Instance.GetCurrentScenario().Pressure.Value
        End If
        If result.PresTotal(0).Value <> -32767 AndAlso p_value <> -32767 Then
            p_value = result.PresTotal(0).Value - p_value
        Else
            p_value = -32767
        End If
        udt.Item(1) = FlarenetEditBox.ProcessValue(result.FormatValue("TotalPresDrop", p_value))
        overallTable.Rows.Add(udt)

        udt = overallTable.NewRow()      'NHV(Btu / lb - mole)
        udt.Item(0) = FnetResources.ResourcesProperty.Property_NHV & "(" & XmlUtility.GetUnitString("MoleEnthalpy") & ")"
        ' NHV comes from the tip itself rather than from the result object, and the tip formats
        ' it.
        p_value = p.NetHeatingValue
        udt.Item(1) = FlarenetEditBox.ProcessValue(p.FormatValue("NetHeatingValue", p_value))
        overallTable.Rows.Add(udt)

    End Sub

    ''' <summary>
    ''' An empty list returns before any column is added, which leaves the table columnless. Each
    ''' choke gets one value column, and five rows follow: location, pressure, temperature, velocity
    ''' and RhoV2.
    ''' </summary>
    Private Sub PopulateInternalChokeResult(ByVal chokeTable As DataTable, ByVal chokes As List(Of ChokeResultData))
        Dim columnNames As List(Of String)      'new columnNames list to gather Header column names for all grids
        Dim udt As DataRow
        If chokes.Count = 0 Then Exit Sub
        ' Each choke point adds one column
        columnNames = New List(Of String)()
        columnNames.Add("Internal Choking Property")
        For i As Integer = 0 To chokes.Count - 1
            ' A single choke gets the header "Value"; three chokes get "Value_1", "Value_2" and
            ' "Value_3".
            columnNames.Add(CStr(IIf(chokes.Count > 1, "Value_" & (i + 1).ToString(), "Value")))
        Next
        For Each columnHeader As String In columnNames
            chokeTable.Columns.Add(columnHeader, GetType(System.String))
        Next
        ' each choke point needs some values
        udt = chokeTable.NewRow()   ' Choke Location
        udt.Item(0) = FnetResources.ResourcesProperty.Property_ChokeLocation
        For i As Integer = 0 To chokes.Count - 1
            udt.Item(i + 1) = GetChokeLocation(chokes(i))
        Next i
        chokeTable.Rows.Add(udt)
        udt = chokeTable.NewRow()   ' Choke Pressure
        udt.Item(0) = FnetResources.ResourcesProperty.Property_ChokePressure & "(" & XmlUtility.GetUnitString("Pressure") & ")"
        For i As Integer = 0 To chokes.Count - 1
            udt.Item(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokePressure", chokes(i).ChokePressure))
        Next
        chokeTable.Rows.Add(udt)
        udt = chokeTable.NewRow()   ' Choke Temperature
        udt.Item(0) = FnetResources.ResourcesProperty.Property_ChokeTemperature & "(" & XmlUtility.GetUnitString("Temperature") & ")"
        For i As Integer = 0 To chokes.Count - 1
            udt.Item(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokeTemperature", chokes(i).ChokeTemperature))
        Next
        chokeTable.Rows.Add(udt)
        udt = chokeTable.NewRow()   ' Choke Velocity
        udt.Item(0) = FnetResources.ResourcesProperty.Property_ChokeVelocity & "(" & XmlUtility.GetUnitString("Velocity") & ")"
        For i As Integer = 0 To chokes.Count - 1
            udt.Item(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokeVelocity", chokes(i).ChokeVelocity))
        Next
        chokeTable.Rows.Add(udt)
        udt = chokeTable.NewRow()   ' Choke RhoV2
        udt.Item(0) = FnetResources.ResourcesProperty.Property_ChokeRhoV2 & "(" & XmlUtility.GetUnitString("RVS") & ")"
        For i As Integer = 0 To chokes.Count - 1
            udt.Item(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokeRhoV2", chokes(i).ChokeRhoV2))
        Next
        chokeTable.Rows.Add(udt)
    End Sub

    ''' <summary>
    ''' The first match wins. An outlet op named "PressureBoundary" means tip exit. An inlet op
    ''' equal to the tip's upstream connection, together with a unit op equal to the tip, means
    ''' upstream-to-body. Anything else is internal. The non-short-circuit And evaluates both name
    ''' comparisons every time.
    ''' </summary>
    Public Function GetChokeLocation(ByVal chokeres As ChokeResultData) As String
        Dim choketype As String
        Dim p As FlareTip = CType(Me.m_UnitOperationObject, FlareTip)
        If chokeres.OutletOpName.Equals("PressureBoundary") Then
            choketype = FnetResources.ResourcesProperty.Property_TipExit
        ElseIf chokeres.InletOpName.Equals(p.GetConnectionObjectByPosition(ConnectionPosition.Upstream).Name) And chokeres.UnitOpName.Equals(p.Name) Then
            choketype = FnetResources.ResourcesProperty.Property_Upstream2Body
        Else
            choketype = FnetResources.ResourcesProperty.Property_InternalChoke
        End If
        Return choketype
    End Function

    ''' <summary>
    ''' Column 1 reads index 0 (inlet) and column 2 reads index 1 (outlet). The six rows are static
    ''' pressure, total pressure, temperature, velocity, Mach and RhoV2, and the highlight handler
    ''' relies on that record order, 0 through 5.
    ''' </summary>
    Private Sub PopulateEndTable(ByVal endTable As DataTable, ByVal p As FlareTip)
        Dim udt As DataRow
        udt = endTable.NewRow()      'PresProp(Pa)
        udt.Item(0) = FnetResources.ResourcesProperty.Property_PresProp & "(" & XmlUtility.GetUnitString("Pressure") & ")"
        udt.Item(1) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("PresProp", p.ResObj.PresStatic(0)))
        udt.Item(2) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("PresProp", p.ResObj.PresStatic(1)))
        endTable.Rows.Add(udt)

        udt = endTable.NewRow()      'PresTotalCalc(Pa)
        udt.Item(0) = FnetResources.ResourcesProperty.Property_PresTotalCalc & "(" & XmlUtility.GetUnitString("Pressure") & ")"
        udt.Item(1) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("PresTotalCalc", p.ResObj.PresTotal(0)))
        udt.Item(2) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("PresTotalCalc", p.ResObj.PresTotal(1)))
        endTable.Rows.Add(udt)

        udt = endTable.NewRow()     'Temperature(F)
        udt.Item(0) = FnetResources.ResourcesProperty.Property_Temperature & "(" & XmlUtility.GetUnitString("Temperature") & ")"
        udt.Item(1) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("Temperature", p.ResObj.Temperature(0)))
        udt.Item(2) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("Temperature", p.ResObj.Temperature(1)))
        endTable.Rows.Add(udt)

        udt = endTable.NewRow()     'Velocity(ft/s)
        udt.Item(0) = FnetResources.ResourcesProperty.Property_Velocity & "(" & XmlUtility.GetUnitString("Velocity") & ")"
        udt.Item(1) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("Velocity", p.ResObj.Velocity(0)))
        udt.Item(2) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("Velocity", p.ResObj.Velocity(1)))
        endTable.Rows.Add(udt)

        udt = endTable.NewRow()     'MachNumber
        udt.Item(0) = FnetResources.ResourcesProperty.Property_MachNo
        udt.Item(1) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("MachNo", p.ResObj.MachNo(0)))
        udt.Item(2) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("MachNo", p.ResObj.MachNo(1)))
        endTable.Rows.Add(udt)

        udt = endTable.NewRow()     'this.RhoV2(lb/ft-s2)
        udt.Item(0) = FnetResources.ResourcesProperty.Property_RhoV2 & "(" & XmlUtility.GetUnitString("RVS") & ")"
        udt.Item(1) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("RhoV2", p.ResObj.RhoV2(0)))
        udt.Item(2) = FlarenetEditBox.ProcessValue(p.ResObj.FormatValue("RhoV2", p.ResObj.RhoV2(1)))
        endTable.Rows.Add(udt)
    End Sub

    ''' <summary>
    ''' Only the Inlet column (field index 1) is checked, so the flag index is 0. Records 2 to 5 map
    ''' to temperature, velocity (vapor or liquid), Mach and RhoV2, and the pressure rows are never
    ''' highlighted. Example: the inlet Mach cell turns red when ProbMachNo(0) is True. DBNull cells
    ''' are skipped.
    ''' </summary>
    Private Sub UltraGridEndSummary_InitializeCellValuePresenter(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.InitializeCellValuePresenterEventArgs) Handles UltraGridEndSummary.InitializeCellValuePresenter
        If TypeOf e.CellValuePresenter.Value Is DBNull Then Return


        Dim p As FlareTip = CType(Me.m_UnitOperationObject, FlareTip)
        Dim highlight As Boolean = False
        Dim scen As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
        If e.CellValuePresenter.Field.Index = 1 Then
            If e.CellValuePresenter.Record.Index = 2 Then
                highlight = p.ResObj.ProbTemp(e.CellValuePresenter.Field.Index - 1)
            ElseIf e.CellValuePresenter.Record.Index = 3 Then
                highlight = CBool(IIf(p.ResObj.ProbVelVap(e.CellValuePresenter.Field.Index - 1) Or p.ResObj.ProbVelLiq(e.CellValuePresenter.Field.Index - 1), True, False))
            ElseIf e.CellValuePresenter.Record.Index = 4 Then
                highlight = p.ResObj.ProbMachNo(e.CellValuePresenter.Field.Index - 1)
            ElseIf e.CellValuePresenter.Record.Index = 5 Then
                highlight = p.ResObj.ProbRhoV2(e.CellValuePresenter.Field.Index - 1)
            End If
        End If
        If highlight Then
            e.CellValuePresenter.Foreground = Brushes.Red
        End If

    End Sub

#End Region

#Region "Event uiElement handle"

    ''' <summary>
    ''' Both connection boxes share one handler, which passes the box that changed along with the
    ''' pair.
    ''' </summary>
    Private Sub FlarenetEditBoxUpstreamNode_ComboBoxSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlarenetEditBoxInlet.ValueChanged, FlarenetEditBoxInletAt.ValueChanged
        FlarenetEditBoxConnectionComboBoxSelectionChanged(CType(sender, FlarenetEditBox), FlarenetEditBoxInlet, FlarenetEditBoxInletAt, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Dirty tracking is re-enabled first. Multiple-edit mode saves each node from the shared
    ''' boxes. Single-edit mode marks the scenario dirty if the curves differ from the clone, then
    ''' validates, leaves edit mode, commits connections and saves. The window closes with
    ''' DialogResult True only when no message text was collected; otherwise an error box is shown
    ''' and the window stays open.
    ''' </summary>
    Private Sub UltraButtonOK_Click(sender As System.Object, e As System.EventArgs) Handles UltraButtonOK.Click
        Dim message As String = String.Empty
        FlarenetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
        If IsMultipleEdit Then
            For Each unitOp As BaseObject In m_Nodes
                message.AppendLine(SaveWhenMultipleEdit(unitOp, GetAllEditBoxes))
            Next
            Me.OnNodeUpdated(New List(Of UnitOperationBase)(m_Nodes.Cast(Of UnitOperationBase)()))
        Else
            ' A different curve count marks the scenario dirty at once, without comparing any
            ' values.
            If _Tip.Curves.Count <> cloneTip.Curves.Count Then
                FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
            Else
                ' Curves are compared by position. Example: clone MolWts 18 and 44 against edited
                ' 18 and 50 marks dirty at index 1. Point counts and each point's internal
                ' mass-flow and pressure-drop values are compared the same way.
                For n_curve As Integer = 0 To _Tip.Curves.Count - 1
                    If _Tip.Curves(n_curve).MolWt <> cloneTip.Curves(n_curve).MolWt OrElse _Tip.Curves(n_curve).Points.Count <> cloneTip.Curves(n_curve).Points.Count Then
                        FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
                        Exit For
                    Else
                        For n_curvePoint As Integer = 0 To _Tip.Curves(n_curve).Points.Count - 1
                            If _Tip.Curves(n_curve).Points(n_curvePoint).MassFlow.InternalValue <> cloneTip.Curves(n_curve).Points(n_curvePoint).MassFlow.InternalValue OrElse _Tip.Curves(n_curve).Points(n_curvePoint).PresDrop.InternalValue <> cloneTip.Curves(n_curve).Points(n_curvePoint).PresDrop.InternalValue Then
                                FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
            message.AppendLine(ValidateData(Me.m_UnitOperationObject, GetAllEditBoxes))
            ' Edit mode is turned off and the editing connections are committed before SaveValues
            ' runs.
            m_UnitOperationObject.IsInEditMode = False
            m_UnitOperationObject.SaveConnectionsFromEditingToSaved()
            message.AppendLine(SaveValues())
            Me.OnNodeUpdated(Me.m_UnitOperationObject)
        End If
        If String.IsNullOrEmpty(message) Then
            m_closeFromCancel = False
            Me.DialogResult = True
            Me.Close()
        Else
            MessageBox.Show(message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' CBool of the box value decides whether the curves group box accepts input.
    ''' </summary>
    Private Sub FlarenetEditBoxUseCurves_ValueChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles FlarenetEditBoxUseCurves.ValueChanged
        Dim uses As Boolean = CBool(FlarenetEditBoxUseCurves.Value)
        UltraGroupBoxCurves.IsEnabled = uses
    End Sub

#End Region

#Region "INotify Implementation"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with the given name; the unit labels and ActiveCurve use it.
    ''' </summary>
    Private Sub NotifyPropertychanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

#End Region

#Region "Properties: add support for localization&unit label and value"

    Dim m_presFormat As String = String.Empty
    Dim m_molwtFormat As String = String.Empty

    ''' <summary>
    ''' The three format properties store plain strings and raise no change notification.
    ''' </summary>
    Public Property MassflowFormat() As String
        Get
            Return Me.m_massflowFormat
        End Get
        Set(value As String)
            Me.m_massflowFormat = value
        End Set
    End Property
    Public Property PressureFormat() As String
        Get
            Return Me.m_presFormat
        End Get
        Set(value As String)
            Me.m_presFormat = value
        End Set
    End Property

    Public Property MolWtFormat() As String
        Get
            Return Me.m_molwtFormat
        End Get
        Set(value As String)
            Me.m_molwtFormat = value
        End Set
    End Property

#End Region
End Class
