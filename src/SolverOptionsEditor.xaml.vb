' A dialog that edits a dynamic solver's options and the composition behind its PVT table. The
' composition comes either from a flow source ("valve") or from the user, on a mole-fraction basis
' or a molecular-weight basis. OnInitialized fills the choice lists and caches basis, molecular
' weight and fluid type. It also builds one observable row list that both composition grids share,
' so an edit in either grid changes the same rows and the same composition. Handlers keep
' m_composition, m_ismolwtBasis and the editable, enabled and coloured state of the controls in
' step as source, basis or fluid type change. OK validates, writes tracking and source, saves
' values and assigns the composition to the table, while Cancel restores the table from the clone
' taken in the constructor.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Editors
Imports FlarenetFramework
Imports FnetResources

Public Class SolverOptionsEditor
    Inherits FormBase
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Solver being edited. It is handed to the base form and passed to ValidateData on OK.
    ''' </summary>
    Private m_Solver As DynamicSolver
    ''' <summary>
    ''' The solver's live PVT table. Changes go straight into it, which is why Cancel must copy the
    ''' clone back.
    ''' </summary>
    Private m_PVTTable As PVTTable
    ''' <summary>
    ''' Composition currently shown: a source's own composition in valve mode, otherwise the table's
    ''' basis composition. BindCompositionSourceOptions or InitializeSourceList sets it before the
    ''' basis, molecular weight and fluid type boxes read it.
    ''' </summary>
    Private m_composition As Composition
    ''' <summary>
    ''' Grid rows of component name and fraction. Row i, component i and Fraction(i) share one
    ''' index, and both grids bind to this same list.
    ''' </summary>
    Private m_dt As IList(Of TextValuePair)
    ''' <summary>
    ''' True when the basis is molecular weight. In that case the fractions are calculated from the
    ''' weight, so the grid is read-only and the weight box is the input.
    ''' </summary>
    Private m_ismolwtBasis As Boolean = False
    ''' <summary>
    ''' Numeric format for showing molecular weight. It is read once at initialization and reused by
    ''' every handler that writes the weight box.
    ''' </summary>
    Private m_molwtFormat As String = String.Empty
    Private m_userMolWt As Double = 0.0
    ''' <summary>
    ''' Snapshot of the PVT table taken at construction. Cancel copies it back over m_PVTTable.
    ''' </summary>
    Private m_clonePVT As PVTTable = Nothing
    ''' <summary>
    ''' Built by GenerateStylesForGrid. This style paints fraction cells blue for user-specified
    ''' values, while styleCal paints them gray for calculated ones.
    ''' </summary>
    Private styleSpe As Style 'specified type control
    Private styleCal As Style 'calculated type control
    ''' <summary>
    ''' Sum of the grid fractions as text with one decimal, for example "1.0".
    ''' </summary>
    Private m_totalFractions As String = "0"
    Private m_Format As String = String.Empty
    Private m_initialStart As Common.en_DynamicInitMethod

    ''' <summary>
    ''' The setter raises PropertyChanged only when the text differs. It calls value.Equals, and
    ''' every caller here passes formatted text.
    ''' </summary>
    Public Property TotalFractions As String
        Get
            Return m_totalFractions
        End Get
        Set(ByVal value As String)
            If Not value.Equals(m_totalFractions) Then
                m_totalFractions = value
                NotifyPropertychanged("TotalFractions")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fraction display format built by RetrieveFormat and exposed for binding.
    ''' </summary>
    Public Property Format As String
        Get
            Return m_Format
        End Get
        Set(ByVal value As String)
            If Not value.Equals(m_Format) Then
                m_Format = value
                NotifyPropertychanged("Format")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Initialization method chosen in the dialog. It is seeded from the solver and updated from
    ''' the initial-method box.
    ''' </summary>
    Public Property InitialStart() As Common.en_DynamicInitMethod
        Get
            Return m_initialStart
        End Get
        Set(ByVal value As FlarenetFramework.Common.en_DynamicInitMethod)
            If m_initialStart <> value Then
                m_initialStart = value
                NotifyPropertychanged("InitialStart")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The table, the clone and the initial method are cached before InitializeComponent. In WPF
    ''' the Initialized event, and so OnInitialized, runs at the end of InitializeComponent, and the
    ''' setup code there already reads these fields.
    ''' </summary>
    Public Sub New(ByVal solver As DynamicSolver)
        MyBase.New(solver)

        m_Solver = solver
        m_PVTTable = m_Solver.PVT
        m_clonePVT = CType(m_Solver.PVT.Clone, PVTTable)
        m_initialStart = solver.DynamicInitialization

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Order matters here. Styles exist before the tracking setup assigns them. Format comes before
    ''' the grids need it. BindCompositionSourceOptions and InitializeSourceList set m_composition
    ''' before the basis, weight and fluid type boxes read it. m_dt is created before
    ''' InitializeCompositionTable fills it.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)
        GenerateStylesForGrid()
        InitializeTrackingControls()
        Format = RetrieveFormat()
        m_molwtFormat = XmlUtility.GetFormat("Composition", "MolWt")
        MyBase.InitializeControls()
        InitializePropertyPackageMethod()
        InitializeCompositionalModel()
        InitializeSourceList()
        BindCompositionSourceOptions()
        'Cache original basis, molecular weight, fluid type
        InitializeBasisComboBox()
        InitializeMolWtEditBox()
        InitializeFluidTypeComboBox()
        m_dt = New ObjectModel.ObservableCollection(Of TextValuePair)
        InitializeCompositionTable()
        InitializeTotalFractions()
        ' Passing True registers the handler for events already marked handled, so the negative
        ' check and the write-back run whatever the grid does with the event.
        Me.userComposition.AddHandler(DataPresenterBase.EditModeEndingEvent, New RoutedEventHandler(AddressOf userComposition_EditModeEndingEvent), True)
        Me.userComposition2.AddHandler(DataPresenterBase.EditModeEndingEvent, New RoutedEventHandler(AddressOf userComposition_EditModeEndingEvent), True)
        Me.userComposition.AddHandler(DataPresenterBase.EditModeEndedEvent, New RoutedEventHandler(AddressOf userComposition_EditModeEndedEvent), True)
        Me.userComposition2.AddHandler(DataPresenterBase.EditModeEndedEvent, New RoutedEventHandler(AddressOf userComposition_EditModeEndedEvent), True)
        ' The source list and fluid type handlers are attached only after the initial selection
        ' and values are in place.
        AddHandler lstCompositionSource.SelectionChanged, AddressOf lstCompositionSource_SelectionChanged
        AddHandler FlarenetEditBoxFluidType.ValueChanged, AddressOf FlarenetEditBoxFluidType_ValueChanged
        ' With no components the grid is empty, so basis, fluid type, molecular weight and both
        ' Normalize buttons are locked.
        If FlarenetApplication.Instance.GetComponents().Count = 0 Then
            DisableControls()
        End If
    End Sub

    ''' <summary>
    ''' Both styles target CellValuePresenter so they can be set as the CellValuePresenterStyle of
    ''' the fraction field, Fields(1).
    ''' </summary>
    Private Sub GenerateStylesForGrid()
        'Create style for grid cell presenter
        styleSpe = New Style
        styleSpe.TargetType = GetType(CellValuePresenter)
        Dim setter1 As New Setter(Control.ForegroundProperty, System.Windows.Media.Brushes.Blue)
        styleSpe.Setters.Add(setter1)
        styleCal = New Style
        styleCal.TargetType = GetType(CellValuePresenter)
        Dim setter2 As New Setter(Control.ForegroundProperty, System.Windows.Media.Brushes.Gray)
        styleCal.Setters.Add(setter2)
    End Sub

    ''' <summary>
    ''' The items are the literal strings "Off" and "On". Later code compares SelectedItem against
    ''' these exact strings. The panel state then follows the solver's tracking flag.
    ''' </summary>
    Private Sub InitializeTrackingControls()
        Dim trackingItemsSource As New List(Of String)
        trackingItemsSource.Add("Off")
        trackingItemsSource.Add("On")
        Me.comBoxTracking.ItemsSource = trackingItemsSource

        If Me.m_Solver.CompositionalTracking = Common.en_YesNo.No Then
            Me.comBoxTracking.SelectedItem = "Off"
        Else
            Me.comBoxTracking.SelectedItem = "On"
        End If

        If Me.comBoxTracking.SelectedItem = "On" Then
            Me.spTrackingOn.Visibility = Windows.Visibility.Visible
            Me.gridTrackingOff.Visibility = Windows.Visibility.Hidden
            Me.groupBoxComposition.IsEnabled = True
            Me.FlarenetEditBoxBasis2.ValueStatus = EditBoxValueStatus.SpecifiedValue
            Me.FlarenetEditBoxFluidType2.ValueStatus = EditBoxValueStatus.SpecifiedValue

            ' With tracking on, the second panel's weight-or-fractions roles follow the table's
            ' stored basis. On a molecular-weight basis the weight is specified and the fractions
            ' gray; otherwise the reverse.
            If Me.m_PVTTable.BasisComposition.Basis.Value = Common.en_Basis.MolecularWeight Then
                Me.FlarenetEditBoxMolWt2.ValueStatus = EditBoxValueStatus.SpecifiedValue
                Me.userComposition2.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = Me.styleCal
            Else
                Me.FlarenetEditBoxMolWt2.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
                Me.userComposition2.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = Me.styleSpe
            End If
        Else
            Me.spTrackingOn.Visibility = Windows.Visibility.Hidden
            Me.gridTrackingOff.Visibility = Windows.Visibility.Visible
            Me.groupBoxComposition.IsEnabled = False
            Me.FlarenetEditBoxBasis2.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
            Me.FlarenetEditBoxMolWt2.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
            Me.FlarenetEditBoxFluidType2.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        End If
    End Sub

    ''' <summary>
    ''' Parses the typed text in the current culture. A negative value such as -0.1 sets
    ''' AcceptChanges False, discarding the edit. Zero or more is accepted and the composition is
    ''' marked valid.
    ''' </summary>
    Private Sub userComposition_EditModeEndingEvent(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.EditModeEndingEventArgs)
        Dim val As Double = Double.Parse(e.Editor.Value, System.Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture)
        If val < 0.0 Then
            e.AcceptChanges = False
        Else
            e.AcceptChanges = True
            MarkPropertyAsValid("Composition", True)
        End If
    End Sub

    Private Sub DisableControls()
        EnableBasisComboBox(False)
        EnableFluidTypeComboBox(False)
        EnableMolWtEditBox(False)
        Me.UltraButtonNormalize.IsEnabled = False
        Me.UltraButtonNormalize2.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Index 0 is the valve source and index 1 is user-defined, matching the order
    ''' BindCompositionSourceOptions adds. Valve mode shows the source's fractions read-only and
    ''' locks basis, fluid type and weight. User-defined mode unlocks basis and fluid type.
    ''' </summary>
    Private Sub lstCompositionSource_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Me.UltraButtonOK.IsEnabled = True
        If Me.lstCompositionSource.SelectedIndex = 0 Then
            'Associated with valve 
            m_composition = CType(Me.FlarenetEditBoxValve.Value, Composition)
            If m_composition IsNot Nothing Then LoadCompositions(True)
            EnableControls(False)
            EnableBasisComboBox(False)
            EnableFluidTypeComboBox(False)
            EnableMolWtEditBox(False)
            ' Selects the first item of the XamComboEditor named "comboBox" inside the valve box's
            ' template.
            CType(Me.FlarenetEditBoxValve.Template.FindName("comboBox", FlarenetEditBoxValve), XamComboEditor).SelectedIndex = 0 'Why is the default value for drop-down list missing in infragistics?

        Else
            ' Only when no composition is held yet does it fall back to the table's basis
            ' composition.
            If m_composition Is Nothing Then m_composition = m_PVTTable.BasisComposition
            EnableBasisComboBox(True)
            EnableFluidTypeComboBox(True)
            ' On a molecular-weight basis the fractions stay read-only and the weight box is the
            ' input.
            If m_composition.Basis.Value = Common.en_Basis.MolecularWeight Then
                EnableControls(False)
            Else
                EnableControls(True)
            End If
        End If

        If m_composition IsNot Nothing Then
            Me.FlarenetEditBoxBasis.Value = m_composition.Basis.Value
            Me.FlarenetEditBoxMolWt.Value = m_composition.MolWt.ToString(m_molwtFormat, Globalization.CultureInfo.CurrentCulture)
            ' Caches the basis for RefreshMolecularWeight, the fluid type handler and
            ' ValidateData.
            m_ismolwtBasis = IIf(m_composition.Basis.Value = Common.en_Basis.MolecularWeight, True, False)
        End If
        ' Second pass that sets value status and cell colour from the final selection.
        If Me.lstCompositionSource.SelectedIndex = 0 Then
            Me.FlarenetEditBoxBasis.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
            Me.FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
            Me.FlarenetEditBoxFluidType.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
            Me.userComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = Me.styleCal
        Else
            Me.FlarenetEditBoxBasis.ValueStatus = EditBoxValueStatus.SpecifiedValue
            Me.FlarenetEditBoxFluidType.ValueStatus = EditBoxValueStatus.SpecifiedValue

            If Me.FlarenetEditBoxBasis.Value = Common.en_Basis.MolecularWeight Then
                Me.FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.SpecifiedValue
            Else
                ' On a fraction basis the fraction cells are shown as specified (blue).
                Me.userComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = Me.styleSpe
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only in user-defined mode on a molecular-weight basis, where the fractions derive from
    ''' weight and fluid type. Text that does not parse as a number changes nothing.
    ''' </summary>
    Private Sub FlarenetEditBoxFluidType_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If Me.lstCompositionSource.SelectedIndex <> 0 AndAlso m_ismolwtBasis Then
            Dim molwt As Double = 0.0
            If Double.TryParse(Me.FlarenetEditBoxMolWt.Value, System.Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, molwt) Then
                Dim fluidtype As FlarenetFramework.Common.en_FluidType
                FlarenetFramework.Common.ConvertStringToEnum(Of FlarenetFramework.Common.en_FluidType)(Me.FlarenetEditBoxFluidType.Value, fluidtype)
                m_composition.FluidType = fluidtype
                ' Recomputes the composition's fractions from the typed weight and the chosen
                ' fluid type. If the routine returns a different weight, the box is updated to
                ' that returned value.
                Dim mw As Double = m_composition.CompositionFromMolWt(molwt, fluidtype, False, True)
                If mw <> molwt Then Me.FlarenetEditBoxMolWt.Value = mw
                LoadCompositions(False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' DataItemIndex is both the row index in m_dt and the component index. The value is therefore
    ''' written to the row and to the composition at that index. Example: rows 0.5, 0.3 and a third
    ''' edited to 0.2 give a total of "1.0".
    ''' </summary>
    Private Sub userComposition_EditModeEndedEvent(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.EditModeEndedEventArgs)
        Dim val As Double = CType(e.Editor.Value, Double)
        Dim index As Integer = e.Cell.Record.DataItemIndex
        Me.m_dt(index).Value = val
        m_composition.Fraction(index) = val
        Me.TotalFractions = CalculateTotalFractions.ToString("0.0", Globalization.CultureInfo.CurrentCulture)
        RefreshMolecularWeight()
    End Sub

    ''' <summary>
    ''' Only on a fraction basis, where the weight is derived from the fractions. On a
    ''' molecular-weight basis the weight is the user's input and is left as typed.
    ''' </summary>
    Private Sub RefreshMolecularWeight()
        If Not m_ismolwtBasis Then Me.FlarenetEditBoxMolWt.Value = m_composition.MolWt.ToString(m_molwtFormat, Globalization.CultureInfo.CurrentCulture)
    End Sub

    ''' <summary>
    ''' Copies the composition's fractions into the existing rows in place, so the grids' binding is
    ''' kept. The rows are expected to be one per component, as InitializeCompositionTable builds
    ''' them. They are built here only if m_dt is still Nothing.
    ''' </summary>
    Private Sub LoadCompositions(ByVal bvalve As Boolean)
        Dim comps As List(Of FlarenetFramework.Component) = FlarenetApplication.Instance.GetComponents
        If m_dt Is Nothing Then
            m_dt = New ObjectModel.ObservableCollection(Of TextValuePair)
            InitializeCompositionTable()
        End If

        For i As Integer = 0 To comps.Count - 1
            m_dt(i).Value = m_composition.Fraction(i)
        Next

        ' A valve composition belongs to its source, and on a molecular-weight basis the fractions
        ' are calculated; both are shown read-only.
        Me.userComposition.FieldLayouts(0).Fields(1).Settings.AllowEdit = Not bvalve AndAlso Not m_ismolwtBasis 'Disallow editing of Fraction
    End Sub

    ''' <summary>
    ''' Pass True for a fraction basis: fractions become editable and blue, and the weight is
    ''' disabled and calculated. Pass False for the reverse. Only the first grid and its Normalize
    ''' button are affected.
    ''' </summary>
    Private Sub EnableControls(ByVal benable As Boolean)
        Me.userComposition.FieldLayouts(0).Fields(1).Settings.AllowEdit = benable
        Me.FlarenetEditBoxMolWt.IsEnabled = Not benable
        Me.UltraButtonNormalize.IsEnabled = benable
        If benable Then
            Me.userComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = Me.styleSpe
            Me.FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            Me.userComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = Me.styleCal
            Me.FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
    End Sub

    Private Sub InitializeTotalFractions()
        TotalFractions = CalculateTotalFractions.ToString("0.0", Globalization.CultureInfo.CurrentCulture)
    End Sub

    ''' <summary>
    ''' Both grids are unbound before the rows are added and rebound after, so each picks up the
    ''' filled list. With no components they are bound to the empty list.
    ''' </summary>
    Private Sub InitializeCompositionTable()
        'Cache user defined composition
        Me.userComposition.DataSource = Nothing
        Me.userComposition2.DataSource = Nothing
        Dim comps As List(Of FlarenetFramework.Component) = FlarenetApplication.Instance.GetComponents
        If comps.Count = 0 Then
            Me.userComposition.DataSource = m_dt
            Me.userComposition2.DataSource = m_dt
            Exit Sub
        End If

        For i As Integer = 0 To comps.Count - 1
            ' Names are trimmed for display, and the starting fractions come from m_composition.
            m_dt.Add(New TextValuePair(comps(i).Name.Trim, m_composition.Fraction(i)))
        Next
        Me.userComposition.DataSource = m_dt
        Me.userComposition2.DataSource = m_dt
    End Sub

    Private Sub InitializeFluidTypeComboBox()
        Me.FlarenetEditBoxFluidType.Value = m_composition.FluidType
        If Me.lstCompositionSource.SelectedIndex = 0 Then
            EnableFluidTypeComboBox(False)
        End If
    End Sub

    Private Sub InitializeMolWtEditBox()
        Me.FlarenetEditBoxMolWt.Value = m_composition.MolWt.ToString(m_molwtFormat, Globalization.CultureInfo.CurrentCulture)
        If Me.lstCompositionSource.SelectedIndex = 0 Then
            EnableMolWtEditBox(False)
        End If
    End Sub

    Private Sub InitializeBasisComboBox()
        Me.FlarenetEditBoxBasis.Value = m_composition.Basis.Value
        If Me.lstCompositionSource.SelectedIndex = 0 Then
            EnableBasisComboBox(False)
        End If
        ' Parses the box value case-insensitively as a basis name. It only ever sets the flag to
        ' True; the flag starts as False.
        If [Enum].Parse(GetType(Common.en_Basis), CType(Me.FlarenetEditBoxBasis.Value, String), True) = Common.en_Basis.MolecularWeight Then m_ismolwtBasis = True
    End Sub

    ''' <summary>
    ''' Sums the row values. For example 0.25, 0.25 and 0.5 give 1.0, and no rows give 0.
    ''' </summary>
    Private Function CalculateTotalFractions() As Double
        Dim total As Double = 0.0
        For Each o As TextValuePair In m_dt
            total += CType(o.Value, Double)
        Next
        Return total
    End Function

    Private Sub EnableFluidTypeComboBox(ByVal benable As Boolean)
        Me.FlarenetEditBoxFluidType.IsEnabled = benable
    End Sub

    Private Sub EnableMolWtEditBox(ByVal benable As Boolean)
        Me.FlarenetEditBoxMolWt.IsEnabled = benable
        Me.FlarenetEditBoxMolWt2.IsEnabled = benable
    End Sub

    Private Sub EnableBasisComboBox(ByVal benable As Boolean)
        Me.FlarenetEditBoxBasis.IsEnabled = benable
    End Sub

    ''' <summary>
    ''' Adds two items whose Tag and localized text come from enum values 0 and 1. Their order fixes
    ''' the meaning of SelectedIndex 0 and 1 used everywhere in this class.
    ''' </summary>
    Private Sub BindCompositionSourceOptions()
        Dim listItem As ListBoxItem

        For i As Integer = 0 To 1
            listItem = New ListBoxItem
            listItem.Content = ResourceHelper.GetString(Common.EnumToString(CType(i, Common.en_PVTTableCompositionSource)))
            listItem.Tag = i
            Me.lstCompositionSource.Items.Add(listItem)
        Next

        ' Without any source unit op the valve option is meaningless. The list is then forced to
        ' user-defined and disabled, and the table's source is set directly on the live table.
        Dim nFlowSources As Integer = FlarenetFramework.FlarenetApplication.Instance.GetUnitOps.OfType(Of SourceBase).Count
        If nFlowSources = 0 Then
            Me.lstCompositionSource.SelectedIndex = 1 'select user defined
            Me.lstCompositionSource.IsEnabled = False 'disable list
            Me.m_PVTTable.CompositionSource = Common.en_PVTTableCompositionSource.UserDefined
            m_composition = m_PVTTable.BasisComposition
        Else
            ' In valve mode m_composition was already set by InitializeSourceList, which runs
            ' earlier in OnInitialized. Normalize is disabled because the fractions belong to the
            ' source.
            If Me.m_PVTTable.CompositionSource = Common.en_PVTTableCompositionSource.Valve Then
                Me.lstCompositionSource.SelectedIndex = 0 'select valve
                Me.UltraButtonNormalize.IsEnabled = False
                Me.UltraButtonNormalize2.IsEnabled = False
            Else
                Me.lstCompositionSource.SelectedIndex = 1 'select user defined
                m_composition = m_PVTTable.BasisComposition
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each entry shows localized text, and its value is the matching VLE method enum.
    ''' </summary>
    Private Sub InitializePropertyPackageMethod()
        Dim dt As IList(Of TextValuePair) = New List(Of TextValuePair)
        dt.Add(New TextValuePair(FnetResources.Resources.Enum_PengRobinson, Common.en_VLEMethod.PengRobinson))
        dt.Add(New TextValuePair(FnetResources.Resources.Enum_SoaveRedlichKwong, Common.en_VLEMethod.SoaveRedlichKwong))
        dt.Add(New TextValuePair(FnetResources.Resources.Enum_VaporPressure, Common.en_VLEMethod.VapourPressure))
        dt.Add(New TextValuePair(FnetResources.Resources.Enum_ModelDefault, Common.en_VLEMethod.UseModelDefault))
        Me.FlarenetEditBoxMethod.DataSource = dt
        Me.FlarenetEditBoxMethod.DisplayMember = "Text"
        Me.FlarenetEditBoxMethod.ValueMember = "Value"
    End Sub

    Private Sub InitializeCompositionalModel()
        Dim dt As IList(Of TextValuePair) = New List(Of TextValuePair)
        dt.Add(New TextValuePair(FnetResources.Resources.Enum_AdvectionOnly, Common.en_DynamicCompositionModel.AdvectionOnly))
        dt.Add(New TextValuePair(FnetResources.Resources.Enum_EquilibriumRelaxation, Common.en_DynamicCompositionModel.EquilibriumRelaxation))
        Me.FlarenetEditBoxCompositionalModel.DataSource = dt
        Me.FlarenetEditBoxCompositionalModel.DisplayMember = "Text"
        Me.FlarenetEditBoxCompositionalModel.ValueMember = "Value"
    End Sub

    ''' <summary>
    ''' Each entry shows a source's name and holds that source's composition object as its value.
    ''' Picking an entry therefore yields the composition directly.
    ''' </summary>
    Private Sub InitializeSourceList()
        Dim dt As IList(Of TextValuePair) = New List(Of TextValuePair)
        For Each src As SourceBase In FlarenetFramework.FlarenetApplication.Instance.GetUnitOps.OfType(Of SourceBase)
            dt.Add(New TextValuePair(src.Name, src.SrcData.Composition))
        Next
        Me.FlarenetEditBoxValve.DataSource = dt
        Me.FlarenetEditBoxValve.DisplayMember = "Text"
        Me.FlarenetEditBoxValve.ValueMember = "Value"
        If dt.Count <> 0 Then
            'This is intricate business. To create an entry for PVT table object, there must exist a source object in model.
            'Pay attention if there are multiple compositions on a single component fractions. Current design is going to allocate
            'a single composition (associate by name) to multiple PVT tables. This design and implementation may not be aligned with 
            'the designer's real intent.
            If Me.m_PVTTable.CompositionSource = Common.en_PVTTableCompositionSource.Valve Then
                ' If no source name is stored, or it matches no source, the first source in the
                ' model is associated and its name saved to the table. Later openings then find
                ' the same source. Names are matched without regard to case.
                If String.IsNullOrEmpty(m_PVTTable.AssociatedSourceName) Then
                    ' dt is non-empty here, so at least one source exists and FirstOrDefault
                    ' returns a source.
                    Dim src As SourceBase = FlarenetFramework.FlarenetApplication.Instance.GetUnitOps.OfType(Of SourceBase).FirstOrDefault
                    m_PVTTable.AssociatedSourceName = src.Name
                    m_composition = src.SrcData.Composition
                Else
                    ' Names are matched case-insensitively, and the first match wins.
                    Dim src As SourceBase = (From p In FlarenetFramework.FlarenetApplication.Instance.GetUnitOps.OfType(Of SourceBase) Where String.Compare(p.Name, m_PVTTable.AssociatedSourceName, True) = 0).FirstOrDefault
                    If src Is Nothing Then
                        src = FlarenetFramework.FlarenetApplication.Instance.GetUnitOps.OfType(Of SourceBase).FirstOrDefault
                        m_PVTTable.AssociatedSourceName = src.Name
                    End If
                    m_composition = src.SrcData.Composition
                End If
                ' The valve box shows the associated composition.
                Me.FlarenetEditBoxValve.Value = m_composition
            Else
                ' In user-defined mode the valve box starts empty.
                Me.FlarenetEditBoxValve.Value = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' A format with no "f", or an empty one, is returned unchanged. Otherwise the first character
    ''' is dropped and the rest is wrapped as a double mask. Example: "f5" becomes "{double:-10.5}".
    ''' </summary>
    Private Function RetrieveFormat() As String
        Dim res As String = XmlUtility.GetFormat("Composition", "Fraction")
        If String.IsNullOrEmpty(res) OrElse res.IndexOf("f") = -1 Then
            Return res
        Else
            res = res.Remove(0, 1)
            res = "{double:-10." & res & "}"
            Return res
        End If
    End Function

    ''' <summary>
    ''' Same panel logic as InitializeTrackingControls, but the basis is read from the second
    ''' panel's basis box instead of the stored table. Any change enables OK.
    ''' </summary>
    Private Sub comBoxTracking_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        If Me.comBoxTracking.SelectedItem = "On" Then
            Me.spTrackingOn.Visibility = Windows.Visibility.Visible
            Me.gridTrackingOff.Visibility = Windows.Visibility.Hidden
            Me.groupBoxComposition.IsEnabled = True
            Me.FlarenetEditBoxBasis2.ValueStatus = EditBoxValueStatus.SpecifiedValue
            Me.FlarenetEditBoxFluidType2.ValueStatus = EditBoxValueStatus.SpecifiedValue

            If Me.FlarenetEditBoxBasis2.Value = Common.en_Basis.MolecularWeight Then
                Me.FlarenetEditBoxMolWt2.ValueStatus = EditBoxValueStatus.SpecifiedValue
                Me.userComposition2.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = Me.styleCal
            Else
                Me.FlarenetEditBoxMolWt2.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
                Me.userComposition2.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = Me.styleSpe
            End If
        Else
            Me.spTrackingOn.Visibility = Windows.Visibility.Hidden
            Me.gridTrackingOff.Visibility = Windows.Visibility.Visible
            Me.groupBoxComposition.IsEnabled = False
            Me.FlarenetEditBoxBasis2.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
            Me.FlarenetEditBoxMolWt2.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
            Me.FlarenetEditBoxFluidType2.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        End If

        Me.UltraButtonOK.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Converts the box text to the enum, and InitialStart raises PropertyChanged only if the value
    ''' changed.
    ''' </summary>
    Private Sub FlarenetEditBoxInitial_ValueChanged(sender As Object, e As RoutedEventArgs) Handles FlarenetEditBoxInitial.ValueChanged
        Dim initialenum As FlarenetFramework.Common.en_DynamicInitMethod
        FlarenetFramework.Common.ConvertStringToEnum(Of FlarenetFramework.Common.en_DynamicInitMethod)( _
            Me.FlarenetEditBoxInitial.Value.ToString, initialenum)

        Me.InitialStart = initialenum
    End Sub

    ''' <summary>
    ''' Normalise rescales the composition. The rows are then reloaded, and the total is set to
    ''' "1.0" directly rather than summed again.
    ''' </summary>
    Private Sub UltraButtonNormalize_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        m_composition.Normalise()
        LoadCompositions(False)
        Dim value As Double = 1.0
        TotalFractions = value.ToString("0.0", Globalization.CultureInfo.CurrentCulture)
    End Sub

    ''' <summary>
    ''' Resets the table's bounds on the object, then reloads the four limit boxes from it so they
    ''' show the new values.
    ''' </summary>
    Private Sub UltraButtonDefault_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        m_PVTTable.SetDefaultTableBounds()
        Me.FlarenetEditBoxPresHighLimit.LoadPropertyValue(False)
        Me.FlarenetEditBoxPresLowLimit.LoadPropertyValue(False)
        Me.FlarenetEditBoxTempHighLimit.LoadPropertyValue(False)
        Me.FlarenetEditBoxTempLowLimit.LoadPropertyValue(False)
    End Sub

    ''' <summary>
    ''' Re-applies the fraction field's edit and colour rules once the grid's field layout exists,
    ''' because these settings live on FieldLayouts(0).
    ''' </summary>
    Private Sub userComposition_FieldLayoutInitialized(ByVal sender As Object, ByVal e As FieldLayoutInitializedEventArgs) Handles userComposition.FieldLayoutInitialized
        If lstCompositionSource.SelectedIndex = 0 Then
            Me.userComposition.FieldLayouts(0).Fields(1).Settings.AllowEdit = False
            Me.userComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = Me.styleCal
        Else
            If m_ismolwtBasis Then
                EnableControls(False)
            Else
                EnableControls(True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Picking a source stores its composition and source name on the table. It then shows that
    ''' source's fractions read-only along with its weight, basis and fluid type.
    ''' </summary>
    Private Sub FlarenetEditBoxValve_SelectionChanged(sender As Object, e As EventArgs) Handles FlarenetEditBoxValve.ValueChanged
        m_composition = CType(Me.FlarenetEditBoxValve.Value, Composition)
        m_PVTTable.AssociatedSourceName = m_composition.SourceName
        LoadCompositions(True)
        Me.FlarenetEditBoxMolWt.Value = m_composition.MolWt.ToString(m_molwtFormat, Globalization.CultureInfo.CurrentCulture)
        Me.FlarenetEditBoxBasis.Value = m_composition.Basis.Value
        Me.FlarenetEditBoxFluidType.Value = m_composition.FluidType
    End Sub

    ''' <summary>
    ''' Ignored in valve mode. Otherwise it writes the chosen basis into the composition and reloads
    ''' the rows, which sets AllowEdit from the new flag. EnableControls then swaps which of weight
    ''' and fractions is editable.
    ''' </summary>
    Private Sub FlarenetEditBoxBasis_SelectionChanged(sender As Object, e As EventArgs) Handles FlarenetEditBoxBasis.ValueChanged
        If Me.lstCompositionSource.SelectedIndex = 0 Then
            Exit Sub
        End If
        Dim basis As FlarenetFramework.Common.en_Basis
        FlarenetFramework.Common.ConvertStringToEnum(Of FlarenetFramework.Common.en_Basis) _
                 (Me.FlarenetEditBoxBasis.Value, basis)
        m_composition.Basis.Value = basis
        If basis = Common.en_Basis.MolecularWeight Then
            m_ismolwtBasis = True
        Else
            m_ismolwtBasis = False
        End If
        LoadCompositions(False)
        If m_ismolwtBasis Then
            EnableControls(False)
        Else
            EnableControls(True)
        End If
    End Sub

    ''' <summary>
    ''' Changes only the second panel's controls; the composition itself is not touched here.
    ''' </summary>
    Private Sub FlarenetEditBoxBasis2_SelectionChanged(sender As Object, e As EventArgs) Handles FlarenetEditBoxBasis2.ValueChanged
        If Me.lstCompositionSource.SelectedIndex = 0 Then
            Exit Sub
        End If

        If Me.comBoxTracking.SelectedItem = "On" Then
            If Me.FlarenetEditBoxBasis2.Value = Common.en_Basis.MolecularWeight Then
                Me.FlarenetEditBoxMolWt2.ValueStatus = EditBoxValueStatus.SpecifiedValue
                Me.FlarenetEditBoxMolWt2.IsEnabled = True
                Me.userComposition2.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = Me.styleCal
                Me.userComposition2.FieldLayouts(0).Fields(1).Settings.AllowEdit = False
                Me.UltraButtonNormalize2.IsEnabled = False
            Else
                Me.FlarenetEditBoxMolWt2.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
                Me.FlarenetEditBoxMolWt2.IsEnabled = False
                Me.userComposition2.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = Me.styleSpe
                Me.userComposition2.FieldLayouts(0).Fields(1).Settings.AllowEdit = True
                Me.UltraButtonNormalize2.IsEnabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validation messages are gathered into sb, and empty text means every box passed. If
    ''' validation reports anything, nothing is written and the dialog stays open. Save messages are
    ''' shown in a box, and the dialog closes only when there are none.
    ''' </summary>
    Private Sub OK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim sb As String = String.Empty
        sb.AppendLine(ValidateData(m_Solver, GetAllEditBoxes))
        If String.IsNullOrEmpty(sb) Then
            If Me.comBoxTracking.SelectedItem = "Off" Then
                Me.m_Solver.CompositionalTracking = Common.en_YesNo.No
            Else
                Me.m_Solver.CompositionalTracking = Common.en_YesNo.Yes
            End If

            If lstCompositionSource.SelectedIndex = 0 Then
                m_PVTTable.CompositionSource = Common.en_PVTTableCompositionSource.Valve
            Else
                m_PVTTable.CompositionSource = Common.en_PVTTableCompositionSource.UserDefined
            End If
            sb.AppendLine(SaveValues)
            ' In valve mode this is the source's own composition object, so the table and the
            ' source share it.
            m_PVTTable.BasisComposition = m_composition
            If String.IsNullOrEmpty(sb) Then
                DialogResult = True
                Close()
            Else
                MessageBox.Show(sb, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Restores the live table from the snapshot taken in the constructor before closing.
        m_PVTTable.CopyFrom(m_clonePVT)
        Close()
    End Sub

#Region "Validation methods"
    ''' <summary>
    ''' Valve and method boxes are never checked. The weight boxes are checked only on a
    ''' molecular-weight basis. Other boxes are checked only when dirty and bound to a property,
    ''' either on their own or with their coupled group.
    ''' </summary>
    Protected Overrides Function ValidateData(ByVal baseObject As BaseObject, ByVal editBox As FlarenetEditBox) As String
        Dim msg As String
        If editBox Is Me.FlarenetEditBoxValve Or editBox Is Me.FlarenetEditBoxMethod Then
            Return ""
        ElseIf editBox Is Me.FlarenetEditBoxMolWt Or editBox Is Me.FlarenetEditBoxMolWt2 Then
            Dim errmsg As String = String.Empty
            If m_ismolwtBasis Then
                Dim val As Double = 0.0
                ' Both weight boxes must parse. The first failure marks that box invalid and
                ' returns the error.
                If Not Double.TryParse(FlarenetEditBoxMolWt.Value, System.Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, val) Then
                    errmsg = FnetResources.ResourcesMessage.Message_ErrorInputValue
                    MarkPropertyAsValid(FlarenetEditBoxMolWt.PropertyName, String.IsNullOrEmpty(errmsg))
                    Return errmsg
                End If

                If Not Double.TryParse(FlarenetEditBoxMolWt2.Value, System.Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, val) Then
                    errmsg = FnetResources.ResourcesMessage.Message_ErrorInputValue
                    MarkPropertyAsValid(FlarenetEditBoxMolWt2.PropertyName, String.IsNullOrEmpty(errmsg))
                    Return errmsg
                Else
                    ' The stored weight goes through m_molwtFormat, so a change is detected at
                    ' display precision. For example, 28.9647 with format "0.00" compares as
                    ' 28.96.
                    Dim oldval As Double = m_composition.MolWt.ToString(m_molwtFormat, Globalization.CultureInfo.CurrentCulture)
                    If Common.CompareValue(val, oldval) <> 0 Then
                        Dim fluidtype As FlarenetFramework.Common.en_FluidType
                        FlarenetFramework.Common.ConvertStringToEnum(Of FlarenetFramework.Common.en_FluidType)(Me.FlarenetEditBoxFluidType.Value, fluidtype)
                        Dim newvalue As Double = m_composition.CompositionFromMolWt(val, fluidtype, False, True)
                        ' If the composition cannot match the requested weight, a warning is
                        ' returned and both boxes show the weight actually reached.
                        If newvalue <> val Then
                            errmsg = BaseObject.WarningMessageLeadingString + FnetResources.Resources.CompCalc_InvalidMolWt
                            Me.FlarenetEditBoxMolWt.Value = newvalue
                            Me.FlarenetEditBoxMolWt2.Value = newvalue
                        End If
                        LoadCompositions(False)
                    End If
                End If
            End If
            Return errmsg
        ElseIf Not editBox.IsDirty Then
            Return String.Empty
        ElseIf String.IsNullOrEmpty(editBox.PropertyName) Then
            Return String.Empty
        ElseIf editBox Is Me.FlarenetEditBoxMaxOuterLoopIteration Then
            ' The iteration count box only needs a numeric value.
            Dim bumeric As Boolean = IsNumeric(editBox.Value)
            Dim errmsg As String = Nothing
            If bumeric Then
                errmsg = ""
            Else
                errmsg = "Please specify a numeric value."
            End If

            MarkPropertyAsValid(editBox.PropertyName, String.IsNullOrEmpty(errmsg))
            Return errmsg

        Else
            ' Checks if the editbox is part of a group
            Dim matches = From p In Me.coupledEditBoxGroups Where p.Value.Contains(editBox)

            If matches.Count = 0 Then
                ' Individual validation routine
                msg = baseObject.Validate(editBox.PropertyName, editBox.Value, 0)
                MarkPropertyAsValid(editBox.PropertyName, String.IsNullOrEmpty(msg))
            Else
                ' Group Validation routine
                Dim msgs = String.Empty
                For Each match In matches
                    Dim cbMsgs(match.Value.Count - 1) As String
                    Dim vals(match.Value.Count - 1) As Object
                    For i = 0 To match.Value.Count - 1
                        vals(i) = match.Value(i).Value
                    Next
                    ' Validate returns one message per box, in the same order as vals.
                    baseObject.Validate(match.Key, vals, 0).CopyTo(cbMsgs, 0)
                    ' The property is first marked valid, then marked invalid if any box in the
                    ' group has a message.
                    MarkPropertyAsValid(match.Key, True)
                    For i = 0 To match.Value.Count - 1
                        If Not String.IsNullOrEmpty(cbMsgs(i)) Then
                            MarkPropertyAsValid(match.Key, False)
                        End If
                        ' Every box in the group shows its own warning or error, but only the
                        ' current box's message is returned.
                        match.Value(i).MarkWithWarningOrError(cbMsgs(i))
                        If match.Value(i) Is editBox Then
                            msgs.AppendLine(cbMsgs(i))
                        End If
                    Next
                Next

                msg = msgs
            End If
        End If
        Return msg
    End Function

#End Region

    ''' <summary>
    ''' Occurs when a property value changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged so bindings to TotalFractions, Format and InitialStart refresh.
    ''' </summary>
    Private Sub NotifyPropertychanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub


End Class
