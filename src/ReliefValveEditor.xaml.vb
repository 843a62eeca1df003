' Code-behind for a WPF dialog that edits one or several relief valves through edit boxes, an
' inlet-pipe grid and a composition grid. The constructor snapshots the valve, its source data and
' its dynamic boundary before any change, and RestoreData copies those snapshots back when edits
' are discarded. OnInitialized wires the controls: any edit-box change clears the summary grid,
' three boxes refuse clicks in dynamic mode, and the pipe-grid commands are bound. Parts that only
' make sense for one valve run only outside multiple edit. Header properties supply column labels
' that follow the current unit set.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports FlarenetFramework
Imports FnetResources
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors

Partial Public Class ReliefValveEditor : Inherits FormEditorBase : Implements System.ComponentModel.INotifyPropertyChanged
    Private mReliefValve As ReliefValve
    ''' <summary>
    ''' Snapshot of the valve taken in the constructor. RestoreData copies it back onto the live
    ''' valve.
    ''' </summary>
    Private cloneUOWithoutSrc As ReliefValve
    ''' <summary>
    ''' Separate snapshot of the source data, restored after the valve itself in RestoreData.
    ''' </summary>
    Private cloneSrc As SourceData
    ''' <summary>
    ''' Snapshot of the dynamic boundary. RestoreData copies it back unconditionally.
    ''' </summary>
    Private cloneDynamicBoundary As DynamicSourceBoundaryCondition
    Dim formatFraction As String = String.Empty
    Dim formatMolWt As String = String.Empty
    Private _NorminalDiameterDict As IDictionary(Of Integer, IEnumerable(Of String)) = New Dictionary(Of Integer, IEnumerable(Of String))()
    Private hasComponents As Boolean = True
    ''' <summary>
    ''' Flag for whether the summary grid has been cleared after an edit.
    ''' </summary>
    Private summaryCleared As Boolean = False
    Private m_PresPoints As New ObservableCollection(Of DynamicSourceCurvePoints)
    Private m_MassPoints As New ObservableCollection(Of DynamicSourceCurvePoints)
    Private m_pcStyle As Style
    Private m_matStyle As Style
    Private m_sizableStyle As Style
    Private m_totalFractions As New Dictionary(Of String, Double)()
    Private _pipeSegments As ObservableCollection(Of PipeSegment)

    ''' <summary>
    ''' Inlet pipe segments shown in pipeGrid. pipeGrid's DataContext is this dialog, so the grid's
    ''' bindings read this property.
    ''' </summary>
    Public Property PipeSegments As ObservableCollection(Of PipeSegment)
        Get
            Return _pipeSegments
        End Get
        Set(ByVal p_value As ObservableCollection(Of PipeSegment))
            _pipeSegments = p_value
            ' Raises the change notification so bound grids pick up a replaced collection. Changes
            ' inside the same collection are reported by the ObservableCollection itself.
            NotifyPropertychanged("PipeSegments")
        End Set
    End Property


    Public ReadOnly Property HeaderOfLength As String
        Get
            ' The label is rebuilt on every read, so it shows the unit string current at that
            ' moment, for example "Length (m)" when the Length unit is metres.
            Return String.Format("Length ({0})", FlarenetFramework.XmlUtility.GetUnitString("Length"))
        End Get
    End Property

    Public ReadOnly Property HeaderOfELChange As String
        Get
            Return String.Format("Elevation Change ({0})", FlarenetFramework.XmlUtility.GetUnitString("Length"))
        End Get
    End Property

    Public ReadOnly Property RoughnessLabel As String
        Get
            ' Roughness and internal diameter use the "SmallLength" unit, while length and
            ' elevation change use "Length".
            Return String.Format("Roughness ({0})", FlarenetFramework.XmlUtility.GetUnitString("SmallLength"))
        End Get
    End Property

    Public ReadOnly Property IDLabel As String
        Get
            Return String.Format("Internal Diameter ({0})", FlarenetFramework.XmlUtility.GetUnitString("SmallLength"))
        End Get
    End Property


    Private _ComponentsCount As Integer
    ''' <summary>
    ''' Set once in the constructor from the current case's component list, so it does not track
    ''' components added while the dialog is open.
    ''' </summary>
    Public Property ComponentsCount() As Integer
        Get
            Return _ComponentsCount
        End Get
        Set(ByVal value As Integer)
            _ComponentsCount = value
        End Set
    End Property


    Private _CompositionFormat As String
    Public Property CompositionFormat() As String
        Get
            Return _CompositionFormat
        End Get
        Set(ByVal value As String)
            _CompositionFormat = value
        End Set
    End Property

    ''' <summary>
    ''' The order matters: defaults are generated and dirty tracking is disabled before
    ''' InitializeComponent loads the controls. The snapshots are then taken from the valve before
    ''' any refresh can change it.
    ''' </summary>
    Public Sub New(ByVal p_Nodes As List(Of UnitOperationBase))
        MyBase.New(p_Nodes)
        ComponentsCount = FlarenetApplication.Instance.CurrentCase.GetComponents.Count
        CompositionFormat = FlarenetFramework.XmlUtility.GetFormat("Composition", "Fraction")

        '' default value
        Me.GeneratePartDefaultValue(p_Nodes)

        FlarenetApplication.Instance.CurrentCase.ScenManager.DisableDirty()
        InitializeComponent()
        ' Only reached in single edit, because the Auto boxes then hold real booleans.
        If Not IsMultipleEdit Then InitializeEditBoxState()

        ''clone 
        Me.mReliefValve = CType(m_UnitOperationObject, ReliefValve)

        'backup without src data
        Me.cloneUOWithoutSrc = CType(Me.mReliefValve.Clone, ReliefValve)
        Me.cloneSrc = CType(Me.mReliefValve.SrcData.Clone, SourceData)
        ' Inlet pipes are cloned inside the valve itself. RestoreData brings them back with
        ' CopyClonedInletPipes.
        Me.mReliefValve.CloneInletPipes()
        Me.cloneDynamicBoundary = CType(Me.mReliefValve.DynamicBoundary.Clone, DynamicSourceBoundaryCondition)
        ' In multiple edit the boxes hold "*": the single-valve refreshes below are skipped.
        If Not IsMultipleEdit Then
            RefreshReliefCondition()
            RefreshRestrictedLiftCheckBox()
            RefreshRestrictedLiftFracEditBoxState()
            ' The rated flow is recalculated only when its Auto box is False, which is the same
            ' condition under which InitializeEditBoxState makes the rated-flow box read-only.
            If Not FlarenetEditBoxRatedFlowAuto.Value Then
                RefreshRatedFlow()
            End If
        End If
        InitialSummaryGrid()
    End Sub

    ''' <summary>
    ''' Builds two cell styles for CellValuePresenter: blue text for specified cells and gray text
    ''' for calculated ones.
    ''' </summary>
    Private Sub GenerateStylesForGrid()

        ' Styles
        styleSpe = New Style()
        styleSpe.TargetType = GetType(CellValuePresenter)
        Dim setterSpe As New Setter(Control.ForegroundProperty, Brushes.Blue)
        styleSpe.Setters.Add(setterSpe)

        styleCal = New Style()
        styleCal.TargetType = GetType(CellValuePresenter)
        Dim setterCal As New Setter(Control.ForegroundProperty, Brushes.Gray)
        styleCal.Setters.Add(setterCal)

    End Sub

    ''' <summary>
    ''' Undoes edits by copying the constructor snapshots back. The valve and its source data are
    ''' restored only when SrcData exists, and inlet pipes only when there is at least one.
    ''' </summary>
    Protected Overrides Sub RestoreData()
        MyBase.RestoreData()

        If Me.mReliefValve.SrcData IsNot Nothing Then
            Me.mReliefValve.CopyFrom(cloneUOWithoutSrc)
            Me.mReliefValve.SrcData.CopyFrom(cloneSrc)
        End If

        If Me.mReliefValve.InletPipesCount > 0 Then
            Me.mReliefValve.CopyClonedInletPipes()
        End If

        Me.mReliefValve.DynamicBoundary.CopyFrom(cloneDynamicBoundary)
    End Sub

    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)

        If IsMultipleEdit = True Then
            Me.InitializeControlsWhenMultipleEdit(GetAllEditBoxes)
        Else
            Me.InitializeControls()
        End If

        ' PreviewMouseDown is a tunnelling event, so marking it handled in CheckDynamicMode stops
        ' the click before it reaches these three boxes.
        AddHandler FlarenetEditBoxIgnore.PreviewMouseDown, New MouseButtonEventHandler(AddressOf CheckDynamicMode)
        AddHandler FlarenetEditBoxOutlet.PreviewMouseDown, New MouseButtonEventHandler(AddressOf CheckDynamicMode)
        AddHandler FlarenetEditBoxOutletAt.PreviewMouseDown, New MouseButtonEventHandler(AddressOf CheckDynamicMode)
        ' The rating method is refreshed before the three boxes below reload their values, so they
        ' show values that match it.
        FlarenetFramework.Sizing.RefreshRatingMethod(CType(m_UnitOperationObject, FlarenetFramework.ReliefValve), FlarenetApplication.Instance.CurrentCase.CurrentScenario)
        FlarenetEditBoxFluidState.LoadPropertyValue(False)
        FlarenetEditBoxSizingMethod.LoadPropertyValue(False)
        FlarenetEditBoxLiquidKd.LoadPropertyValue(False)

        For Each editbox As FlarenetEditBox In GetAllEditBoxes()
            ' Any edit invalidates the summary, so every edit box clears the summary grid when its
            ' value changes.
            AddHandler editbox.ValueChanged, Sub() ClearSummaryGrid()
        Next

        Dim valve As ReliefValve = CType(m_UnitOperationObject, ReliefValve)
        ' The box text is parsed case-insensitively into en_Basis. The basis is written to the
        ' valve before InitialComposition so that the composition is built on it. The composition
        ' grid is a single-valve part: in multiple edit the box holds "*" and none of this runs.
        If Not IsMultipleEdit Then
            ' For example, box text "mole" parses to en_Basis.Mole. A string that matches no
            ' member makes Enum.Parse throw.
            valve.SrcData.Composition.Basis.Value = CInt([Enum].Parse(GetType(Common.en_Basis), FlarenetEditBoxBasis.Value, True))
            InitialComposition()
            ' A mole basis passes False to EnableControls; any other basis passes True.
            If valve.SrcData.Composition.Basis.Value = Common.en_Basis.Mole Then
                EnableControls(False)
            Else
                EnableControls(True)
            End If
        End If
        IntializeComboBoxStylesForInlineSizing()

        ' Insert, insert-before, delete and fitting commands are routed to this dialog's handlers.
        ' Each command has a CanExecute check that enables or disables it.
        Me.CommandBindings.Add(New CommandBinding(ValveFormBase.InsertCommand, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.ExecutedInsertCommand), New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CanExecuteInsertCommand)))
        Me.CommandBindings.Add(New CommandBinding(ValveFormBase.InsertBeforeCommand, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.ExecutedInsertBeforeCommand), New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CanExecuteInsertBeforeCommand)))
        Me.CommandBindings.Add(New CommandBinding(ValveFormBase.DeleteCommand, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.ExecutedDeleteCommand), New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CanExecuteDeleteCommand)))
        Me.CommandBindings.Add(New CommandBinding(ValveFormBase.FittingCommand, New System.Windows.Input.ExecutedRoutedEventHandler(AddressOf Me.ExecutedFittingCommand), New System.Windows.Input.CanExecuteRoutedEventHandler(AddressOf Me.CanExecuteFittingCommand)))

        ''initial inlet pipe window
        Me.pipeGrid.DataContext = Me
        ' BuildPipingGrid runs after DataContext is set, so the grid's bindings resolve against
        ' this dialog.
        ' The inlet pipes are a single-valve part too.
        If Not IsMultipleEdit Then BuildPipingGrid()
        ' Passing True registers the handler for events already marked handled, so combo
        ' selections inside grid cells still reach OnSelectedItemChanged.
        Me.pipeGrid.AddHandler(XamComboEditor.SelectedItemChangedEvent, New RoutedEventHandler(AddressOf OnSelectedItemChanged), True)
    End Sub


    ''' <summary>
    ''' In dynamic mode this shows a message and cancels the mouse press. In other modes the click
    ''' passes through.
    ''' </summary>
    Private Sub CheckDynamicMode(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            MsgBox(ResourcesMessage.Message_Flowsheet_Dynamic_Ignore)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Sets each dependent box's editability from its companion box. When an Auto box reads False,
    ''' the matching value box becomes read-only and is shown as calculated. When it reads True, the
    ''' value box is editable and shown as specified.
    ''' </summary>
    Private Sub InitializeEditBoxState()
        If Not FlarenetEditBoxMABPAuto.Value Then
            FlarenetEditBoxMABP.IsReadOnly = True
            FlarenetEditBoxMABP.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            FlarenetEditBoxMABP.IsReadOnly = False
            FlarenetEditBoxMABP.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If

        If Not FlarenetEditBoxRelievingPressureAuto.Value Then
            FlarenetEditBoxRelievingPressure.IsReadOnly = True
            FlarenetEditBoxRelievingPressure.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            FlarenetEditBoxRelievingPressure.IsReadOnly = False
            FlarenetEditBoxRelievingPressure.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If

        ' The orifice area is editable only for an undefined orifice type. The comparison is
        ' trimmed and upper-cased, so " NotDefined " also matches.
        If FlarenetEditBoxOrificeAreaPerValveType.Value.ToString.Trim.ToUpper.Equals("NOTDEFINED") Then
            FlarenetEditBoxOrificeAreaPerValve.IsReadOnly = False
            FlarenetEditBoxOrificeAreaPerValve.ValueStatus = EditBoxValueStatus.SpecifiedValue
        Else
            FlarenetEditBoxOrificeAreaPerValve.IsReadOnly = True
            FlarenetEditBoxOrificeAreaPerValve.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        End If


        ' Cp/Cv and compressibility are always shown as calculated. Their IsReadOnly flag is not
        ' changed here.
        FlarenetEditBoxCpCv.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        FlarenetEditBoxCompressibility.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue


        If Not FlarenetEditBoxRatedFlowAuto.Value Then
            FlarenetEditBoxRatedFlow.IsReadOnly = True
            FlarenetEditBoxRatedFlow.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            FlarenetEditBoxRatedFlow.IsReadOnly = False
            FlarenetEditBoxRatedFlow.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If

        ' In single edit the summary grid is initialised here and again at the end of the
        ' constructor.
        InitialSummaryGrid()
    End Sub

End Class
