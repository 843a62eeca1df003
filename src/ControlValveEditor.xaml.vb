' Editor window for one control valve, or for several at once, that shows the valve's source data
' in edit boxes, a composition grid, two calculated-summary grids and an inlet-pipe grid, and
' writes the edits back into the model on OK. The constructor takes snapshots of the valve, its
' source data, its inlet pipes and its dynamic boundary before anything changes, and RestoreData
' copies them back. OnInitialized then builds styles, controls, the composition grid and the pipe
' grid in a fixed order, because later steps use styles and lookups that earlier steps create.
' Composition edits go from the grid into SrcData.Composition through UpdateComposition, and
' LoadComposition copies the model back into the grid. Pipe commands flush every PipeSegment into
' its InletPipe before they change the pipe list and rebuild the grid. SaveData validates, saves
' and recalculates.
Imports FlarenetFramework
Imports Infragistics.Windows.Editors
Imports System.Globalization
Imports FnetResources
Imports System.Windows
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Partial Public Class ControlValveEditor

    Inherits FormEditorBase
    Implements System.ComponentModel.INotifyPropertyChanged



#Region "Declaration"
    ''' <summary>
    ''' The valve being edited, cast from m_UnitOperationObject in the constructor; edits go
    ''' straight into this object, so the snapshots below are the only way back.
    ''' </summary>
    Private mControlValve As ControlValve
    ''' <summary>
    ''' Snapshot of the valve taken before any edit; RestoreData copies it back, and the source data
    ''' is restored separately from cloneSrc.
    ''' </summary>
    Private cloneUOWithoutSrc As ControlValve
    ''' <summary>
    ''' Snapshot of the source data as it was at opening; besides RestoreData, UpdateComposition
    ''' compares against it to detect a changed composition, and the composition-clone button uses
    ''' it when the valve picks itself.
    ''' </summary>
    Private cloneSrc As SourceData
    ''' <summary>
    ''' Snapshot of the dynamic boundary condition; RestoreData copies it back every time, with no
    ''' null or count check.
    ''' </summary>
    Private cloneBoundary As DynamicSourceBoundaryCondition
    ''' <summary>
    ''' Numeric format strings for composition fractions and molecular weight, read in
    ''' InitializeControls before the grids that use them are built.
    ''' </summary>
    Private formatFraction As String = String.Empty
    Private formatMolWt As String = String.Empty
    ''' <summary>
    ''' Pipe-class sizes sorted numerically by nominal diameter; every PipeSegment receives this
    ''' same sequence.
    ''' </summary>
    Private _PipeSizeInfos As IEnumerable(Of PipeSizeInfo)
    ''' <summary>
    ''' Nominal-diameter choice lists keyed 0 to 3, as chosen by GetDiameterSourcesID;
    ''' Dictionary.Add throws on a key already present, so LoadDiametersInfo may fill it only once
    ''' per editor.
    ''' </summary>
    Private _NorminalDiameterDict As IDictionary(Of Integer, IEnumerable(Of String)) = New Dictionary(Of Integer, IEnumerable(Of String))

    ''' <summary>
    ''' Every non-null pipe size of the case, in its stored order, passed to each PipeSegment.
    ''' </summary>
    Private _AllPipeSizes As IEnumerable(Of PipeSizeInfo)
    ''' <summary>
    ''' Set by InitialComposition; while False, EnableMolWt keeps the molecular-weight box read-only
    ''' whatever the basis.
    ''' </summary>
    Private hasComponents As Boolean = True
    Private m_PresPoints As New ObservableCollection(Of DynamicSourceCurvePoints)
    Private m_MassPoints As New ObservableCollection(Of DynamicSourceCurvePoints)

#End Region


    ''' <summary>
    ''' Blue foreground marks specified values and gray marks calculated ones; GenerateStylesForGrid
    ''' creates both, and OnInitialized runs it before any grid code reads them.
    ''' </summary>
    Private styleSpe As Style
    Private styleCal As Style
    ''' <summary>
    ''' Combo styles for the pipe-class Yes/No column and the material column of the pipe grid,
    ''' built by IntializeComboBoxStylesForInlineSizing.
    ''' </summary>
    Private m_pcStyle As Style
    Private m_matStyle As Style
    ''' <summary>
    ''' Component name to unrounded fraction, rebuilt whenever the composition grid is loaded or
    ''' edited and summed for the total box; keys are component names, so two components with the
    ''' same name would make Add throw.
    ''' </summary>
    Private m_totalFractions As New Dictionary(Of String, Double)
    ''' <summary>
    ''' Backing list for the inlet-pipe grid; BuildPipingGrid refills it from the valve's
    ''' InletPipes, so values typed into it exist only here until WriteValueToFramework runs.
    ''' </summary>
    Private _pipeSegments As ObservableCollection(Of PipeSegment)
    ''' <summary>
    ''' Time format read once when the editor is created.
    ''' </summary>
    Private m_timeFormat As String = XmlUtility.GetFormat("DynamicSourceCurvePoints", "Time")
    ''' <summary>
    ''' The pipe grid binds to this through its DataContext; the setter raises PropertyChanged so a
    ''' new list reaches the grid.
    ''' </summary>
    Public Property PipeSegments() As ObservableCollection(Of PipeSegment)
        Get
            Return _pipeSegments
        End Get
        Set(ByVal value As ObservableCollection(Of PipeSegment))
            _pipeSegments = value
            NotifyPropertychanged("PipeSegments")
        End Set
    End Property

    ''' <summary>
    ''' Column header with the current length unit appended; pipeGrid_InitializeRecord reads it for
    ''' each record, so it follows the unit in force at that time.
    ''' </summary>
    Public ReadOnly Property HeaderOfLength() As String
        Get
            Return String.Format("Length ({0})", XmlUtility.GetUnitString("Length"))
        End Get
    End Property

    Public ReadOnly Property HeaderOfELChange() As String
        Get
            Return String.Format("Elevation Change ({0})", XmlUtility.GetUnitString("Length"))
        End Get
    End Property

    Public ReadOnly Property RoughnessLabel() As String
        Get
            Return String.Format("Roughness ({0})", XmlUtility.GetUnitString("SmallLength"))
        End Get
    End Property


    Public ReadOnly Property IDLabel() As String
        Get
            Return String.Format("Internal Diameter ({0})", XmlUtility.GetUnitString("SmallLength"))
        End Get
    End Property

    ''' <summary>
    ''' Raises PropertyChanged only when the value really changes.
    ''' </summary>
    Public Property TimeFormat() As String
        Get
            Return m_timeFormat
        End Get
        Set(ByVal value As String)
            If m_timeFormat <> value Then
                m_timeFormat = value
                NotifyPropertychanged("TimeFormat")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Number of components in the current case, read once in the constructor.
    ''' </summary>
    Public Property ComponentsCount As Integer

    Public Property CompositionFormat As String

    ''' <summary>
    ''' Orders nominal size strings by the number before the first space rather than as text. For
    ''' example "2 inch" gives 2 and "12 inch" gives 12, so "2 inch" sorts first, while a plain
    ''' string compare would put "12 inch" first.
    ''' </summary>
    Private Class NominalComparer
        Implements System.Collections.Generic.IComparer(Of String)

        ''' <summary>
        ''' Strings that do not parse all map to negative infinity, so they sort ahead of every
        ''' number and compare equal to each other.
        ''' </summary>
        Public Function Compare(x As String, y As String) As Integer Implements System.Collections.Generic.IComparer(Of String).Compare
            Dim xx = GetDoubleValue(x)
            Dim yy = GetDoubleValue(y)
            If xx < yy Then
                Return -1
            ElseIf xx = yy Then
                Return 0
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' Null or empty yields negative infinity, the same as an unparseable string.
        ''' </summary>
        Private Function GetDoubleValue(ByVal s As String) As Double
            If String.IsNullOrEmpty(s) Then
                Return Double.NegativeInfinity
            Else
                Dim i As Double
                ' Only the first space-separated token is parsed, with a decimal point allowed and
                ' no sign or thousands separator, in the invariant culture. So "1.5 inch" gives
                ' 1.5, while "-" gives negative infinity.
                Return IIf(Double.TryParse(s.Split(" "c).FirstOrDefault, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, i), i, Double.NegativeInfinity)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Part default values are written before InitializeComponent, so they exist before any control
    ''' that XAML creates. Dirty tracking is then suspended, and the snapshots are taken before any
    ''' edit can touch the valve.
    ''' </summary>
    Public Sub New(ByVal p_Nodes As System.Collections.Generic.List(Of FlarenetFramework.UnitOperationBase))
        MyBase.New(p_Nodes)
        ComponentsCount = FlarenetApplication.Instance.CurrentCase.GetComponents().Count
        CompositionFormat = XmlUtility.GetFormat("Composition", "Fraction")
        GeneratePartDefaultValue(p_Nodes)
        Me.InitializeComponent()

        ' From here on, changes the editor makes to the valve do not mark the scenario dirty;
        ' SaveData turns dirty tracking back on before it writes.
        FlarenetApplication.Instance.CurrentCase.ScenManager.DisableDirty()

        mControlValve = CType(Me.m_UnitOperationObject, ControlValve)
        cloneUOWithoutSrc = CType(mControlValve.Clone(), ControlValve)

        cloneSrc = CType(mControlValve.SrcData.Clone(), SourceData)

        ' The inlet-pipe copy is kept inside the valve itself; RestoreData brings it back through
        ' CopyClonedInletPipes.
        mControlValve.CloneInletPipes()

        cloneBoundary = CType(mControlValve.DynamicBoundary.Clone(), DynamicSourceBoundaryCondition)

    End Sub

    ''' <summary>
    ''' Both styles target CellValuePresenter and differ only in foreground brush, which is how the
    ''' composition grid shows whether fractions are entered or calculated.
    ''' </summary>
    Private Sub GenerateStylesForGrid()
        styleSpe = New Style()
        styleSpe.TargetType = GetType(CellValuePresenter)
        Dim setter As New Setter(Control.ForegroundProperty, Brushes.Blue)
        styleSpe.Setters.Add(setter)

        styleCal = New Style()
        styleCal.TargetType = GetType(CellValuePresenter)
        Dim setter2 As New Setter(Control.ForegroundProperty, Brushes.Gray)
        styleCal.Setters.Add(setter2)
    End Sub

    ''' <summary>
    ''' Fills the shared "ControlValve" entries of DefaultValue.DefaultValueDictionary from the user
    ''' preferences, and only when exactly one valve is being edited. Roughness follows the valve's
    ''' material: the carbon-steel preference for carbon steel and the stainless preference for
    ''' anything else.
    ''' </summary>
    Private Sub GeneratePartDefaultValue(ByVal p_Nodes As System.Collections.Generic.List(Of FlarenetFramework.UnitOperationBase))
        If p_Nodes.Count = 1 Then
            Dim valve As ControlValve = CType(p_Nodes(0), ControlValve)
            Dim preference As Preference = FlarenetApplication.Instance.GetPreferences()

            DefaultValue.DefaultValueDictionary("ControlValve")("Material") = preference.DefaultMaterial.ToString()
            If valve.Material = Common.en_Material.CarbonSteel Then
                DefaultValue.DefaultValueDictionary("ControlValve")("Roughness") = preference.DefaultCsRoughness.ToString()
            Else
                DefaultValue.DefaultValueDictionary("ControlValve")("Roughness") = preference.DefaultSsRoughness.ToString()
            End If


            'UsePipeClass
            If preference.DefaultUseClass = Common.en_YesNo.No Then
                DefaultValue.DefaultValueDictionary("ControlValve")("UsePipeClass") = Common.en_YesNo.No.ToString()
                ' Without pipe classes, the default prefers a "12 inch" size of schedule "40" for
                ' carbon steel or "40S" otherwise, among sizes of the valve's material.
                Dim piSize As String = "12 inch"
                Dim schedule As String = If(valve.Material = Common.en_Material.CarbonSteel, "40", "40S")
                Dim pipeSizeInfos = FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.FindAll(Function(p) p IsNot Nothing AndAlso p.Material = valve.Material)
                Dim pipeSizeInfo = pipeSizeInfos.Find(Function(p) p.Nominal = piSize And p.Schedule = schedule)
                If pipeSizeInfo Is Nothing Then
                    ' If that exact size is missing, the first size of the same material in the
                    ' full list is used; if the material has no sizes at all, the diameter
                    ' defaults stay untouched.
                    pipeSizeInfo = FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.Find(Function(p) p IsNot Nothing AndAlso p.Material = valve.Material)
                End If
                If pipeSizeInfo IsNot Nothing Then
                    DefaultValue.DefaultValueDictionary("ControlValve")("NominalDiameter") = pipeSizeInfo.Nominal.ToString()
                    DefaultValue.DefaultValueDictionary("ControlValve")("Schedule") = pipeSizeInfo.Schedule.ToString()
                    DefaultValue.DefaultValueDictionary("ControlValve")("InternalDiameter") = pipeSizeInfo.InternalDiameter.ToString()
                End If
            Else
                DefaultValue.DefaultValueDictionary("ControlValve")("UsePipeClass") = Common.en_YesNo.Yes.ToString()
                ' With pipe classes, the default is the first pipe-class size of the valve's
                ' material when sorted by the Nominal string as text.
                Dim pipeSizeInfo = FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList.Values.Where(Function(p) p IsNot Nothing).Where(Function(p) p.Material = valve.Material).OrderBy(Function(p) p.Nominal).FirstOrDefault()
                If pipeSizeInfo IsNot Nothing Then
                    DefaultValue.DefaultValueDictionary("ControlValve")("NominalDiameter") = pipeSizeInfo.Nominal.ToString()
                    DefaultValue.DefaultValueDictionary("ControlValve")("Schedule") = pipeSizeInfo.Schedule.ToString()
                    DefaultValue.DefaultValueDictionary("ControlValve")("InternalDiameter") = pipeSizeInfo.InternalDiameter.ToString()
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Copies the opening snapshots back into the live valve. The valve and its source data are
    ''' restored only when SrcData exists, inlet pipes only when the valve currently has at least
    ''' one, and the dynamic boundary always.
    ''' </summary>
    Protected Overrides Sub RestoreData()
        MyBase.RestoreData()
        'Edit to valve
        If mControlValve.SrcData IsNot Nothing Then
            mControlValve.CopyFrom(cloneUOWithoutSrc)
            mControlValve.SrcData.CopyFrom(cloneSrc)
        End If

        If mControlValve.InletPipesCount() > 0 Then
            mControlValve.CopyClonedInletPipes()
        End If
        mControlValve.DynamicBoundary.CopyFrom(cloneBoundary)


    End Sub

    ''' <summary>
    ''' Order matters here: grid styles come first, then controls and composition, then combo
    ''' styles, command bindings and the pipe grid, because each later step uses what an earlier one
    ''' created.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)
        GenerateStylesForGrid()

        ' Name, outlet, ignore and the two calculation buttons refer to a single valve, so they
        ' are hidden when several valves are edited; the diameter lookups are still loaded for the
        ' shared edit boxes.
        If IsMultipleEdit Then
            Me.FlarenetEditBoxName.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxOutlet.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxOutletAt.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxIgnore.Visibility = Visibility.Hidden
            Me.UltraButtonMABP.Visibility = Visibility.Hidden
            Me.UltraButtonOutletTemperature.Visibility = Visibility.Hidden
            InitializeControlsWhenMultipleEdit(GetAllEditBoxes())
            LoadDiametersInfo()
        Else
            InitializeControls()
        End If

        Dim uo As ControlValve = CType(Me.m_UnitOperationObject, ControlValve)
        ' The basis box text is parsed case-insensitively and pushed into the model before the
        ' composition grid is built. The composition grid is a single-valve part: in multiple
        ' edit the box holds "*" and none of this runs.
        If Not IsMultipleEdit Then
            uo.SrcData.Composition.Basis.Value = CType([Enum].Parse(GetType(Common.en_Basis), CStr(Me.FlarenetEditBoxBasis.Value), True), Common.en_Basis)

            Me.InitialComposition()
            ' Mole basis locks the fraction column and frees the molecular-weight box; any other
            ' basis does the reverse.
            If uo.SrcData.Composition.Basis.Value = Common.en_Basis.Mole Then
                EnableControls(False)
            Else
                EnableControls(True)
            End If
        End If

        ' Must run before BuildPipingGrid, because pipeGrid_InitializeRecord assigns m_matStyle
        ' and m_pcStyle to the material and pipe-class columns.
        IntializeComboBoxStylesForInlineSizing()


        ' Routed commands from ValveFormBase are bound here; each CanExecute handler reads
        ' RecordCount or the active pipe-grid item.
        Me.CommandBindings.Add(New CommandBinding(ValveFormBase.InsertCommand, AddressOf ExecutedInsertCommand, AddressOf CanExecuteInsertCommand))
        Me.CommandBindings.Add(New CommandBinding(ValveFormBase.InsertBeforeCommand, AddressOf ExecutedInsertBeforeCommand, AddressOf CanExecuteInsertBeforeCommand))
        Me.CommandBindings.Add(New CommandBinding(ValveFormBase.DeleteCommand, AddressOf ExecutedDeleteCommand, AddressOf CanExecuteDeleteCommand))
        Me.CommandBindings.Add(New CommandBinding(ValveFormBase.FittingCommand, AddressOf ExecutedFittingCommand, AddressOf CanExecuteFittingCommand))

        ' The pipe grid binds to PipeSegments through this DataContext.
        pipeGrid.DataContext = Me


        ' The inlet pipes are a single-valve part too.
        If Not IsMultipleEdit Then BuildPipingGrid()
        ' The last argument True registers for events already marked handled, so a combo inside a
        ' grid cell still reaches OnSelectedItemChanged.
        pipeGrid.AddHandler(XamComboEditor.SelectedItemChangedEvent, New RoutedEventHandler(AddressOf OnSelectedItemChanged), True)

    End Sub

    ''' <summary>
    ''' Formats are read first because InitialSummaryGrid and InitialComposition format values with
    ''' them; the outlet boxes are wired as connection combo boxes before the base class loads the
    ''' edit boxes.
    ''' </summary>
    Protected Overrides Sub InitializeControls()

        formatFraction = XmlUtility.GetFormat("Composition", "Fraction")
        formatMolWt = XmlUtility.GetFormat("Composition", "MolWt")
        Me.InitialSummaryGrid()
        Me.InitialComposition()
        MyBase.InitialFlarenetEditBoxAsConnectionComboBox(Me.FlarenetEditBoxOutlet, Me.FlarenetEditBoxOutletAt, Nothing, Nothing, Nothing, Nothing)
        MyBase.InitializeControls()
        LoadDiametersInfo()
        ' When the Auto box is False the allowable backpressure appears as a read-only calculated
        ' value, and when True as a specified value; MABPAuto and the backpressure ValueChanged
        ' handler use the same mapping.
        If Not Me.FlarenetEditBoxAllowableBackpressureAuto.Value Then
            Me.FlarenetEditBoxAllowableBackpressure.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            Me.FlarenetEditBoxAllowableBackpressure.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If


        ' On a Mole basis the molecular weight is an input and the composition follows from it, so
        ' the box is marked specified; otherwise it is calculated from the fractions.
        If (Me.FlarenetEditBoxBasis.Value = Common.en_Basis.Mole) Then
            Me.FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.SpecifiedValue
        Else
            Me.FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        End If

    End Sub

    ''' <summary>
    ''' Fills the diameter lookups shared by every PipeSegment. Keys 0 and 1 come from the first two
    ''' tables of the nominal dataset, sorted numerically, with "-" in front. Keys 2 and 3 are
    ''' deferred LINQ queries over the pipe-class list, so they are evaluated again each time they
    ''' are enumerated or counted.
    ''' </summary>
    Private Sub LoadDiametersInfo()
        Dim ds = DataServices.PipeDataService.GetNominalInfoFromNominalDataset()

        _AllPipeSizes = FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.Where(Function(p) p IsNot Nothing)
        Dim pipeClassPipeSize = FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList.Where(Function(p) p.Value IsNot Nothing).Select(Function(p) p.Value)
        Dim sortedPipeClassPipeSize = pipeClassPipeSize.OrderBy(Function(p) p.Nominal, New NominalComparer())

        '0 : Carbon Steel Schedule
        '1 : Stainless Steel Schedule
        '2 : Carbon Steel Class 
        '3 : Stainless Steel Class

        Dim nominals As List(Of String) = ds.Tables(0).Rows.Cast(Of System.Data.DataRow)().Select(Function(p) p.Item(0)).Cast(Of String)().OrderBy(Function(p) p, New NominalComparer()).ToList()
        ' "-" is the no-selection entry; pipeGrid_InitializeRecord unlocks the internal-diameter
        ' cell only when both Schedule and ND hold "-".
        nominals.Insert(0, "-")
        _NorminalDiameterDict.Add(0, nominals)
        nominals = ds.Tables(1).Rows.Cast(Of System.Data.DataRow)().Select(Function(p) p.Item(0)).Cast(Of String)().OrderBy(Function(p) p, New NominalComparer()).ToList()
        nominals.Insert(0, "-")
        _NorminalDiameterDict.Add(1, nominals)
        ' Pipe-class lists get no "-" entry, so a pipe-class segment always has a real nominal
        ' size to pick.
        _NorminalDiameterDict.Add(2, sortedPipeClassPipeSize.Where(Function(p) p.Material = Common.en_Material.CarbonSteel).Select(Function(p) p.Nominal))
        _NorminalDiameterDict.Add(3, sortedPipeClassPipeSize.Where(Function(p) p.Material = Common.en_Material.StainlessSteel).Select(Function(p) p.Nominal))
        _PipeSizeInfos = sortedPipeClassPipeSize
    End Sub

    ''' <summary>
    ''' Maps the pipe-class flag and material to a key of _NorminalDiameterDict; for example, True
    ''' with stainless steel gives 3. A material that is neither steel leaves the Integer default,
    ''' 0.
    ''' </summary>
    Private Function GetDiameterSourcesID(ByVal usePipeClass As Boolean, ByVal material As Common.en_Material) As Integer
        Dim defDiaSrcID As Integer
        If usePipeClass Then
            If material = Common.en_Material.CarbonSteel Then
                defDiaSrcID = 2
            ElseIf material = Common.en_Material.StainlessSteel Then
                defDiaSrcID = 3
            End If
        Else
            If material = Common.en_Material.CarbonSteel Then
                defDiaSrcID = 0
            ElseIf material = Common.en_Material.StainlessSteel Then
                defDiaSrcID = 1
            End If
        End If

        Return defDiaSrcID
    End Function



    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged for the given property name; bindings on PipeSegments and TimeFormat
    ''' rely on it.
    ''' </summary>
    Private Sub NotifyPropertychanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub


    ''' <summary>
    ''' Builds a new two-column table with one row per component, in component order, so row i
    ''' always matches Fraction(i). It also rebuilds m_totalFractions and the total. If SrcData is
    ''' Nothing, the grid keeps its previous source.
    ''' </summary>
    Private Sub InitialComposition()
        Dim table As New DataTable()
        Dim components As List(Of FlarenetFramework.Component) = FlarenetApplication.Instance.GetComponents()

        Dim uo As ControlValve = CType(Me.m_UnitOperationObject, ControlValve)
        Dim sourceData As SourceData = uo.SrcData
        hasComponents = components.Count > 0

        ' EnableMolWt(True) makes the box read-only; the caller then sets the final state from the
        ' basis through EnableControls.
        EnableMolWt(True)

        If sourceData IsNot Nothing Then
            table.Columns.Add("Components", GetType(String))
            table.Columns.Add("Fraction", GetType(Double))

            m_totalFractions.Clear()

            For i As Integer = 0 To components.Count - 1
                Dim dr As DataRow = table.NewRow()
                dr.Item(0) = components(i).Name
                ' The cell shows the fraction rounded to formatFraction, while m_totalFractions
                ' keeps the unrounded value, so the total is summed at full precision.
                dr.Item(1) = uo.SrcData.Composition.Fraction(i).ToString(Me.formatFraction, CultureInfo.CurrentCulture.NumberFormat)
                table.Rows.Add(dr)
                m_totalFractions.Add(components(i).Name, sourceData.Composition.Fraction(i))


            Next
            UltraGridComposition.DataSource = table.DefaultView
            Me.txtTotal.Value = (GetTotalFraction()).ToString(Me.formatFraction, CultureInfo.CurrentCulture.NumberFormat)
        End If

    End Sub

    ''' <summary>
    ''' Plain sum of m_totalFractions; with no components it returns 0.
    ''' </summary>
    Private Function GetTotalFraction() As Double
        Dim total As Double = 0.0
        For Each kvp As KeyValuePair(Of String, Double) In m_totalFractions
            total += kvp.Value
        Next
        Return total
    End Function

    ''' <summary>
    ''' Rebuilds the totals from the grid cells rather than the model, so the total shows the values
    ''' as typed.
    ''' </summary>
    Private Sub UpdateTotalFraction()
        Dim dt As DataTable = CType(UltraGridComposition.DataSource, DataView).Table
        m_totalFractions.Clear()
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim name As String = dt.Rows(i).Item(0).ToString()
            Dim value As Double = System.Convert.ToDouble(dt.Rows(i).Item(1))
            m_totalFractions.Add(name, value)
        Next
        Me.txtTotal.Value = (GetTotalFraction()).ToString(Me.formatFraction, CultureInfo.CurrentCulture.NumberFormat)
    End Sub
    ''' <summary>
    ''' The model is updated and normalised first, but the grid is not reloaded, so typed fractions
    ''' of 0.5 and 0.7 show a total of 1.2 until the Normalise button reloads the grid from the
    ''' model.
    ''' </summary>
    Private Sub UltraGridComposition_RecordUpdated(ByVal sender As System.Object, ByVal e As RecordUpdatedEventArgs) Handles UltraGridComposition.RecordUpdated
        Me.UpdateComposition()
        Me.UpdateTotalFraction()
    End Sub

    ''' <summary>
    ''' Component names are never editable; whether fractions are editable follows the basis through
    ''' EnableControls, and the fraction cells get the "compositionStyle" editor style.
    ''' </summary>
    Private Sub UltraGridComposition_FieldLayoutInitialized(ByVal sender As Object, ByVal e As FieldLayoutInitializedEventArgs) Handles UltraGridComposition.FieldLayoutInitialized
        If UltraGridComposition.FieldLayouts.Count > 0 Then
            UltraGridComposition.FieldLayouts(0).Fields(0).Settings.AllowEdit = New Nullable(Of Boolean)(False)
        End If

        If (CType(m_UnitOperationObject, ControlValve).SrcData.Composition.Basis.Value = Common.en_Basis.Mole) Then
            Me.EnableControls(False)
        Else
            Me.EnableControls(True)
        End If

        UltraGridComposition.FieldLayouts(0).FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed
        UltraGridComposition.FieldLayouts(0).Fields(0).DisallowModificationViaClipboard = True

        UltraGridComposition.FieldLayouts(0).Fields(1).Settings.EditorStyle = CType(UltraGridComposition.TryFindResource("compositionStyle"), Style)
        Me.CustomizeGrid(Me.UltraGridComposition)

        ' The specified or calculated look of the fraction column is applied again after
        ' CustomizeGrid, using the basis shown in the basis box.
        If FlarenetEditBoxBasis.Value = Common.en_Basis.Mole Then
            UltraGridComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = styleCal
        Else
            UltraGridComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = styleSpe
        End If

    End Sub

    ''' <summary>
    ''' Fractions use a text editor, so free text reaches UltraGridComposition_EditModeEnding and is
    ''' checked there.
    ''' </summary>
    Private Sub UltraGridComposition_InitializeRecord(ByVal sender As System.Object, ByVal e As InitializeRecordEventArgs) Handles UltraGridComposition.InitializeRecord
        Dim rd As DataRecord = CType(e.Record, DataRecord)
        If rd IsNot Nothing Then
            rd.Cells(0).EditorStyle = SetupTextColorStyle(Brushes.Blue)
            rd.Cells(1).EditorType = GetType(XamTextEditor)
            rd.Cells(1).EditorStyle = SetupTextColorStyle(Brushes.Blue)

        End If
    End Sub

    ''' <summary>
    ''' True means the fractions are the inputs: the column is editable and blue, Normalise is
    ''' enabled and the molecular-weight box is read-only. False is the Mole-basis state. Clipboard
    ''' operations are allowed either way.
    ''' </summary>
    Private Sub EnableControls(ByVal status As Boolean)
        UltraGridComposition.FieldLayouts(0).Fields(1).Settings.AllowEdit = New Nullable(Of Boolean)(status)
        If status Then
            UltraGridComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = styleSpe
        Else
            UltraGridComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = styleCal
        End If
        UltraGridComposition.FieldLayoutSettings.AllowClipboardOperations = New Nullable(Of AllowClipboardOperations)(AllowClipboardOperations.All)
        EnableMolWt(status)
        UltraButtonNormalise.IsEnabled = status
    End Sub

    ''' <summary>
    ''' The argument is applied directly as IsReadOnly, so True locks the box; with no components in
    ''' the case the box stays locked.
    ''' </summary>
    Private Sub EnableMolWt(ByVal status As Boolean)
        If Not hasComponents Then
            FlarenetEditBoxMolWt.IsReadOnly = True
        Else
            FlarenetEditBoxMolWt.IsReadOnly = status
        End If
    End Sub

    ''' <summary>
    ''' In cultures whose decimal separator is a comma, a typed "." is turned into ",", so "0.25"
    ''' becomes "0,25" before the checks. Non-numeric and negative values are rejected and zero is
    ''' accepted; an accepted value clears the invalid mark on the composition.
    ''' </summary>
    Private Sub UltraGridComposition_EditModeEnding(ByVal sender As System.Object, ByVal e As EditModeEndingEventArgs) Handles UltraGridComposition.EditModeEnding
        If CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator.Equals(",") Then
            Dim s As String = e.Editor.Text
            If s.Contains(".") Then
                e.Editor.Text = s.Replace(".", ",")

            End If
        End If
        If Not IsNumeric(e.Editor.Value) Then
            e.AcceptChanges = False
        ElseIf Double.Parse(CStr(e.Editor.Value), NumberStyles.Any, System.Globalization.CultureInfo.CurrentCulture) < 0.0 Then
            e.AcceptChanges = False

        Else
            e.AcceptChanges = True


            Me.MarkPropertyAsValid("Composition", True)
        End If
    End Sub

    ''' <summary>
    ''' Both tables use string columns and hold calculated values only. The end table takes its
    ''' Property column and Downstream values from EndDownPropertyDisplayNameList, then fills
    ''' Upstream row by row from EndUpPropertyDisplayNameList.
    ''' </summary>
    Private Sub InitialSummaryGrid()


        Dim sourceData As SourceData = CType(Me.m_UnitOperationObject, ControlValve).SrcData
        Dim columnsList As New List(Of String)
        columnsList.Add("Property")
        columnsList.Add("Value")

        Dim dt As New DataTable()

        For Each columnName As String In columnsList
            dt.Columns.Add(columnName, GetType(String))
        Next

        Dim dt2 As New DataTable()
        columnsList.Clear()
        columnsList.Add("Property")
        columnsList.Add("Upstream")
        columnsList.Add("Downstream")
        Dim j As Integer

        For Each columnName As String In columnsList
            dt2.Columns.Add(columnName, GetType(String))
        Next
        ' Without source data both summary grids stay unbound.
        If sourceData IsNot Nothing Then



            For Each propertyName As String In OverallPropertyDisplayNameList()

                Dim dr As DataRow = dt.NewRow()

                dr.Item(0) = FlarenetEditBox.GetPropertyWithUnits(propertyName, sourceData)
                dr.Item(1) = FlarenetEditBox.ProcessValue(sourceData.GetPropertyValue(propertyName, BaseObject.StageType.Calculated))
                dt.Rows.Add(dr)

            Next

            For Each propertyName As String In EndDownPropertyDisplayNameList()

                Dim dr2 As DataRow = dt2.NewRow()


                dr2.Item(0) = FlarenetEditBox.GetPropertyWithUnits(propertyName, sourceData)
                dr2.Item(2) = FlarenetEditBox.ProcessValue(sourceData.GetPropertyValue(propertyName, BaseObject.StageType.Calculated))

                dt2.Rows.Add(dr2)

            Next
            ' Row j receives the j-th upstream property, so row 0 pairs InletPressure with
            ' PresCalc, and rows 4 to 6 have no upstream value; the upstream list must not be
            ' longer than the downstream one, or Rows(j) goes out of range.
            j = 0
            For Each propertyName As String In EndUpPropertyDisplayNameList()

                dt2.NewRow()


                dt2.Rows(j).Item(1) = FlarenetEditBox.ProcessValue(sourceData.GetPropertyValue(propertyName, BaseObject.StageType.Calculated))
                j += 1

            Next

            UltraGridOverallSummary.DataSource = dt.DefaultView

            Me.CustomizeGrid(UltraGridOverallSummary)

            UltraGridEndSummary.DataSource = dt2.DefaultView
            Me.CustomizeGrid(UltraGridEndSummary)
        End If
    End Sub

    ''' <summary>
    ''' Row order here fixes the row indices that
    ''' UltraGridOverallSummary_InitializeCellValuePresenter tests, so reordering changes which rows
    ''' can turn red.
    ''' </summary>
    Private Function OverallPropertyDisplayNameList() As List(Of String)
        Dim propertyNames As New List(Of String)
        propertyNames.Add("MassFlow")
        propertyNames.Add("MolarFlow")
        propertyNames.Add("MolWt")
        propertyNames.Add("StaticPresDropForSummary")
        propertyNames.Add("TotalPresDropForSummary")
        propertyNames.Add("StaticPresDrop")
        propertyNames.Add("NonRecoverablePresDrop")
        Return propertyNames

    End Function

    ''' <summary>
    ''' Each entry pairs by position with the same row of EndDownPropertyDisplayNameList in the end
    ''' summary.
    ''' </summary>
    Private Function EndUpPropertyDisplayNameList() As List(Of String)
        Dim propertyNames As New List(Of String)
        propertyNames.Add("InletPressure")
        propertyNames.Add("InletPresTotalCalc")
        propertyNames.Add("Tempincalc")
        propertyNames.Add("InletVelocity")

        Return propertyNames
    End Function

    ''' <summary>
    ''' Row positions match the highlight cases: 0 and 1 are pressures, 2 temperature, 3 velocity, 4
    ''' Mach and 5 RhoV2; the SPLCalc row falls under Case Else and is never highlighted.
    ''' </summary>
    Private Function EndDownPropertyDisplayNameList() As List(Of String)
        Dim propertyNames As New List(Of String)
        propertyNames.Add("PresCalc")
        propertyNames.Add("PresTotalCalc")
        propertyNames.Add("TempCalc")
        propertyNames.Add("VelCalc")
        propertyNames.Add("MachNo")
        propertyNames.Add("RhoV2Calc")
        propertyNames.Add("SPLCalc")

        Return propertyNames
    End Function

    ''' <summary>
    ''' Paints only the Value column red, for rows 6 and 7 when the source data reports a
    ''' pressure-drop problem; empty cells are skipped.
    ''' </summary>
    Private Sub UltraGridOverallSummary_InitializeCellValuePresenter(ByVal sender As System.Object, ByVal e As InitializeCellValuePresenterEventArgs) Handles UltraGridOverallSummary.InitializeCellValuePresenter
        If TypeOf e.CellValuePresenter.Value Is DBNull Then Exit Sub
        Dim pipe As SourceBase = DirectCast(Me.m_UnitOperationObject, SourceBase)
        Dim highLight As Boolean = False
        Dim sc As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
        If (e.CellValuePresenter.Field.Index = 1) Then

            Select Case e.CellValuePresenter.Record.Index
                Case 6, 7
                    highLight = pipe.SrcData.HasProblemDp
                Case Else


            End Select
        End If

        If highLight Then
            e.CellValuePresenter.Foreground = Brushes.Red
        End If
    End Sub

    ''' <summary>
    ''' Only the Downstream column is checked, so Upstream values are never highlighted.
    ''' </summary>
    Private Sub UltraGridEndSummary_InitializeCellValuePresenter(ByVal sender As System.Object, ByVal e As InitializeCellValuePresenterEventArgs) Handles UltraGridEndSummary.InitializeCellValuePresenter
        If TypeOf e.CellValuePresenter.Value Is DBNull Then Exit Sub
        Dim pipe As SourceBase = DirectCast(Me.m_UnitOperationObject, SourceBase)
        Dim highLight As Boolean = False
        Dim sc As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
        If (e.CellValuePresenter.Field.Index = 2) Then


            Select Case e.CellValuePresenter.Record.Index
                Case 0, 1
                    highLight = pipe.SrcData.HasProblemPres
                Case 2
                    highLight = pipe.SrcData.HasProblemTemp
                Case 3
                    highLight = pipe.SrcData.HasProblemVel
                Case 4
                    ' The Mach row turns red for either a Mach or a choke problem.
                    highLight = IIf(pipe.SrcData.HasProblemMach Or pipe.SrcData.HasProblemChoke, True, False)
                Case 5
                    highLight = pipe.SrcData.HasProblemRhoV2
                Case Else


            End Select
        End If

        If highLight Then
            e.CellValuePresenter.Foreground = Brushes.Red
        End If

    End Sub

    ''' <summary>
    ''' Unlike InitialComposition, this rewrites the rows already bound, by index, so the grid must
    ''' already hold at least one row per component.
    ''' </summary>
    Private Sub LoadComposition()
        Dim dt As DataTable = CType(UltraGridComposition.DataSource, DataView).Table
        Dim components As List(Of FlarenetFramework.Component) = FlarenetApplication.Instance.GetComponents()
        Dim uo As ControlValve = CType(Me.m_UnitOperationObject, ControlValve)
        m_totalFractions.Clear()
        For i As Integer = 0 To components.Count - 1
            Dim dr As DataRow = dt.Rows(i)
            dr.Item(0) = components(i).Name

            dr.Item(1) = uo.SrcData.Composition.Fraction(i).ToString(Me.formatFraction, CultureInfo.CurrentCulture)
            m_totalFractions.Add(components(i).Name, uo.SrcData.Composition.Fraction(i))
        Next
        Me.txtTotal.Value = (GetTotalFraction()).ToString(Me.formatFraction, CultureInfo.CurrentCulture.NumberFormat)
    End Sub

    ''' <summary>
    ''' Writes grid fractions into the model, with empty cells as 0, normalises, refreshes the
    ''' molecular weight, and returns True if any fraction differs from the opening snapshot. The
    ''' basis is switched to the snapshot's basis for the comparison and then put back.
    ''' </summary>
    Private Function UpdateComposition() As Boolean
        Dim components As List(Of FlarenetFramework.Component) = FlarenetApplication.Instance.GetComponents()
        Dim uo As ControlValve = CType(Me.m_UnitOperationObject, ControlValve)
        Dim dt As DataTable = CType(UltraGridComposition.DataSource, DataView).Table
        ' Row i is written to Fraction(i), which relies on the grid keeping the component order of
        ' InitialComposition.
        For i As Integer = 0 To dt.Rows.Count - 1
            If String.IsNullOrEmpty(dt.Rows(i).Item(1).ToString()) Then
                uo.SrcData.Composition.Fraction(i) = 0
            Else
                uo.SrcData.Composition.Fraction(i) = CDbl(dt.Rows(i).Item(1))
            End If

        Next
        uo.SrcData.Composition.Normalise()
        Me.RefreshMolecularWeight()
        Dim b As Boolean = False
        Dim basis As Common.en_Basis = uo.SrcData.Composition.Basis.Value
        If (basis <> cloneSrc.Composition.Basis.Value) Then
            uo.SrcData.Composition.Basis.Value = cloneSrc.Composition.Basis.Value
        End If
        For i = 0 To uo.SrcData.Composition.FractionArray.GetLength(0) - 1
            If (uo.SrcData.Composition.FractionArray(i) <> cloneSrc.Composition.FractionArray(i)) Then
                b = True
                Exit For
            End If
        Next
        uo.SrcData.Composition.Basis.Value = basis
        Return b
    End Function

    ''' <summary>
    ''' Returns False, leaving the dialog open, when any validation message comes back. Multiple
    ''' edit saves every node through SaveWhenMultipleEdit. Single edit validates all boxes, then
    ''' commits connections, composition, edit-box values and pipe segments. Both paths end by
    ''' recalculating the source data and marking the case dirty.
    ''' </summary>
    Private Function SaveData() As Boolean
        Dim errorMsg As String = String.Empty
        If Me.IsMultipleEdit Then
            For Each entity As FlarenetFramework.BaseObject In m_Nodes
                errorMsg.AppendLine(Me.SaveWhenMultipleEdit(entity, GetAllEditBoxes))
            Next
            If Not String.IsNullOrEmpty(errorMsg) Then
                Return False
            End If
            ' Dirty tracking, suspended since the constructor, is turned back on before the saved
            ' values are written.
            FlarenetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
            FlarenetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
            Me.OnNodeUpdated(New List(Of UnitOperationBase)(m_Nodes.Cast(Of UnitOperationBase)()))
        Else


            errorMsg.AppendLine(Me.ValidateData(m_UnitOperationObject, GetAllEditBoxes))


            If Not String.IsNullOrEmpty(errorMsg) Then
                Return False
            Else
                FlarenetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
                FlarenetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
                ' The valve leaves edit mode before its editing connections are promoted to saved
                ' ones.
                m_UnitOperationObject.IsInEditMode = False
                m_UnitOperationObject.SaveConnectionsFromEditingToSaved()
                ' The scenario is marked dirty only when the composition differs from the opening
                ' snapshot.
                If UpdateComposition() Then
                    FlarenetApplication.Instance.CurrentCase.ScenManager.CurrentScenario.Dirty = True

                End If


                errorMsg.AppendLine(Me.SaveValues())


                Me.OnNodeUpdated(m_UnitOperationObject)
                ' Grid edits live only in the PipeSegment objects until they are written into
                ' their InletPipes here.
                If PipeSegments IsNot Nothing Then
                    For Each item In PipeSegments
                        item.WriteValueToFramework()
                    Next
                End If
            End If
        End If
        ' The current scenario's source data for this valve is recalculated after every successful
        ' save.
        RefreshCalcInletTemp()

        ' Cleared on each successful save, in both the multiple and the single path.
        Me.m_closeFromCancel = False
        FlarenetApplication.Instance.CurrentCase.IsDirty = True
        Return True

    End Function


    ''' <summary>
    ''' The window closes with a True result only after SaveData succeeds; otherwise it stays open
    ''' for correction.
    ''' </summary>
    Private Sub UltraButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonOK.Click
        If Not SaveData() Then
            Exit Sub
        End If
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Both outlet boxes share this handler, and the base class keeps the connection pair
    ''' consistent.
    ''' </summary>
    Private Sub FlarenetEditBoxUpstreamNode_ComboBoxSelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles FlarenetEditBoxOutlet.ValueChanged, FlarenetEditBoxOutletAt.ValueChanged
        MyBase.FlarenetEditBoxConnectionComboBoxSelectionChanged(CType(sender, FlarenetEditBox), Me.FlarenetEditBoxOutlet, Me.FlarenetEditBoxOutletAt, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Copies the whole valve and its source data from another valve, reloads the edit boxes and
    ''' the composition grid, then saves at once. Picking this same valve does nothing.
    ''' </summary>
    Private Sub UltraButtonCloneFrom_Click() Handles UltraButtonCloneFrom.Click
        Dim uos = FlarenetApplication.Instance.CurrentCase.GetUnitOperations(Of ControlValve)()
        Dim cloneDialog = New CloneSourceFromDialog()
        cloneDialog.ShowInTaskbar = False
        cloneDialog.Owner = Me
        cloneDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        cloneDialog.SetItemsSource(uos, mControlValve)
        If cloneDialog.ShowDialog() Then
            Dim selectedUOWithSrc = cloneDialog.SelectedItem
            If selectedUOWithSrc IsNot mControlValve Then
                mControlValve.CopyFrom(selectedUOWithSrc, False)
                mControlValve.SrcData.CopyFrom(selectedUOWithSrc.SrcData)
                MyBase.LoadValues(False)
                Me.LoadComposition()
                SaveData()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Saves first so the copy includes pending edits, then copies this valve's source data, looked
    ''' up by UID, into every chosen scenario.
    ''' </summary>
    Private Sub UltraButtonCopyTo_Click() Handles UltraButtonCopyTo.Click
        SaveData()
        Dim scens = FlarenetApplication.Instance.CurrentCase.GetScenarios()
        Dim copyDialog = New CopyToFormDialog()
        copyDialog.ShowInTaskbar = False
        copyDialog.Owner = Me
        copyDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Dim currentScen = FlarenetApplication.Instance.CurrentCase.CurrentScenario
        copyDialog.SetItemsSource(scens, currentScen)
        If copyDialog.ShowDialog() Then
            For Each scen In copyDialog.SelectedItems
                scen.GetSourceData(mControlValve.UID).CopyFrom(mControlValve.SrcData)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Copies only the composition. Picking this same valve restores the composition from the
    ''' opening snapshot. The basis, molecular-weight and fluid-type boxes are reloaded afterwards
    ''' because the copied composition carries its own values.
    ''' </summary>
    Private Sub UltraButtonClone_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles UltraButtonClone.Click
        Dim uos = FlarenetApplication.Instance.CurrentCase.GetUnitOperations(Of ControlValve)()
        Dim cloneDialog = New CloneSourceFromDialog()
        cloneDialog.Title = "Clone Composition Source From"
        cloneDialog.ShowInTaskbar = False
        cloneDialog.Owner = Me
        cloneDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        cloneDialog.SetItemsSource(uos, mControlValve)
        If cloneDialog.ShowDialog() Then
            Dim selectedUOWithSrc = cloneDialog.SelectedItem
            Dim selectedComp As FlarenetFramework.Composition
            If selectedUOWithSrc Is mControlValve Then
                selectedComp = cloneSrc.Composition
            Else
                selectedComp = selectedUOWithSrc.SrcData.Composition
            End If

            mControlValve.SrcData.Composition.CopyFrom(selectedComp)
            LoadComposition()

            Me.FlarenetEditBoxBasis.LoadPropertyValue(False)
            Me.FlarenetEditBoxMolWt.LoadPropertyValue(False)
            Me.FlarenetEditBoxFluidType.LoadPropertyValue(False)
        End If
    End Sub

    ''' <summary>
    ''' Pushes the grid into the model, which normalises it, then reloads the grid from the
    ''' normalised model.
    ''' </summary>
    Private Sub UltraButtonNormalise_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonNormalise.Click
        Me.UpdateComposition()
        Me.LoadComposition()
    End Sub

    ''' <summary>
    ''' Parses the basis text case-insensitively, rebuilds the composition table, and then switches
    ''' which of fractions and molecular weight is the input.
    ''' </summary>
    Private Sub ChangeBasis(ByVal sender As Object, ByVal e As EventArgs) Handles FlarenetEditBoxBasis.ValueChanged
        Dim uo As ControlValve = CType(Me.m_UnitOperationObject, ControlValve)
        uo.SrcData.Composition.Basis.Value = CType([Enum].Parse(GetType(Common.en_Basis), CStr(Me.FlarenetEditBoxBasis.Value), True), Common.en_Basis)
        Me.InitialComposition()

        If uo.SrcData.Composition.Basis.Value = Common.en_Basis.Mole Then
            EnableControls(False)
            Me.FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.SpecifiedValue
        Else
            EnableControls(True)
            Me.FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        End If
    End Sub

    ''' <summary>
    ''' Single edit only; the backpressure is recalculated only while the Auto box is False, the
    ''' state in which it is shown as calculated.
    ''' </summary>
    Private Sub FlarenetEditBoxInletPressure_textchanged(ByVal sender As Object, ByVal e As EventArgs) Handles FlarenetEditBoxInletPressure.ValueChanged
        If IsMultipleEdit Then Return
        If Not Me.FlarenetEditBoxAllowableBackpressureAuto.Value Then
            RefreshAllowableBackpressure()
        End If
    End Sub

    ''' <summary>
    ''' Calculate runs with the case switched to SI units, and the user's unit set is put back
    ''' afterwards.
    ''' </summary>
    Private Sub RefreshCalcInletTemp()
        Dim scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
        Dim pipeData = scenario.GetSourceData(mControlValve.UID)
        Dim currentUnit = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(FlarenetFramework.Common.en_Units.SI)
        pipeData.Calculate(True, True, False)
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(currentUnit)
    End Sub

    ''' <summary>
    ''' False recalculates the backpressure and locks the box as calculated; True lets the user type
    ''' a specified value.
    ''' </summary>
    Private Sub MABPAuto(ByVal sender As Object, ByVal e As EventArgs) Handles FlarenetEditBoxAllowableBackpressureAuto.ValueChanged
        If Not Me.FlarenetEditBoxAllowableBackpressureAuto.Value Then
            RefreshAllowableBackpressure()
            Me.FlarenetEditBoxAllowableBackpressure.IsReadOnly = True
            Me.FlarenetEditBoxAllowableBackpressure.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue

        Else

            Me.FlarenetEditBoxAllowableBackpressure.IsReadOnly = False
            Me.FlarenetEditBoxAllowableBackpressure.ValueStatus = EditBoxValueStatus.SpecifiedValue

        End If
    End Sub

    ''' <summary>
    ''' Validates every edit box and, only when there are no messages, saves the values, updates the
    ''' valve and reloads the backpressure box; on any message it does nothing.
    ''' </summary>
    Private Sub RefreshAllowableBackpressure()
        Dim errorMsg As String = String.Empty
        errorMsg.AppendLine(Me.ValidateData(m_UnitOperationObject, GetAllEditBoxes))

        If String.IsNullOrEmpty(errorMsg) Then
            errorMsg = Me.SaveValues()

            If String.IsNullOrEmpty(errorMsg) Then
                CType(Me.m_UnitOperationObject, ControlValve).UpdateValues()
                Me.FlarenetEditBoxAllowableBackpressure.LoadPropertyValue(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a recalculation with the Auto box True, the value is marked calculated, though it
    ''' stays editable.
    ''' </summary>
    Private Sub MABPSet(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonMABP.Click
        Me.RefreshAllowableBackpressure()
        If Me.FlarenetEditBoxAllowableBackpressureAuto.Value Then
            Me.FlarenetEditBoxAllowableBackpressure.ValueStatus = EditBoxValueStatus.CalculatedValue
        End If
    End Sub

    ''' <summary>
    ''' Runs the downstream-temperature calculation only when validation and saving succeed and the
    ''' inlet pressure, inlet temperature specification and allowable backpressure box values are
    ''' all numeric. A failed save is shown in a message box.
    ''' </summary>
    Private Sub OutletTemperatureSet(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonOutletTemperature.Click
        Dim errorMsg As String = String.Empty

        Dim inletPressureString As String = FlarenetEditBoxInletPressure.Value
        Dim IntletTempSpecificType As String = FlarenetEditBoxIntletTemperatureSpecification.Value
        Dim allowableBackpressureString As String = FlarenetEditBoxAllowableBackpressure.Value
        Dim errMsgFromValidateData = Me.ValidateData(m_UnitOperationObject, GetAllEditBoxes)

        If String.IsNullOrEmpty(errMsgFromValidateData) Then
            errorMsg = Me.SaveValues()

            Dim sizing As New Sizing()

            If String.IsNullOrEmpty(errorMsg) Then
                If IsNumeric(inletPressureString) AndAlso IsNumeric(IntletTempSpecificType) AndAlso IsNumeric(allowableBackpressureString) Then

                    sizing.UpdateSrcDownstreamTemp(m_UnitOperationObject, False, True)

                    Me.FlarenetEditBoxOutletTemperature.Value = ProcessValue(CType(CType(Me.m_UnitOperationObject, ControlValve).SrcData.OutletTemperature.Value, Double?), Me.FlarenetEditBoxOutletTemperature.PropertyName)
                End If
            Else
                MessageBox.Show(errorMsg, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            ' Set after the value is assigned, so it overrides the specified status that
            ' FlarenetEditBoxOutletTemperature_ValueChanged would otherwise leave.
            Me.FlarenetEditBoxOutletTemperature.ValueStatus = EditBoxValueStatus.CalculatedValue
        End If
    End Sub

    ''' <summary>
    ''' Only the molecular-weight box gets special handling; every other box goes to the base class.
    ''' On a Mole basis with components, a changed value re-derives the composition, and if the
    ''' model cannot reach the typed weight, the box receives the weight it can reach and a
    ''' warning-prefixed message is returned.
    ''' </summary>
    Protected Overrides Function ValidateData(ByVal baseObject As FlarenetFramework.BaseObject, ByVal editBox As FlarenetEditBox) As String
        Dim errorMsg As String

        If editBox Is Me.FlarenetEditBoxMolWt Then
            Dim uo As ControlValve = CType(Me.m_UnitOperationObject, ControlValve)
            Dim errMsgFromValidateData As String = String.Empty

            If uo.SrcData.Composition.Basis.Value = Common.en_Basis.Mole And FlarenetApplication.Instance.GetComponents().Count > 0 Then

                Dim inputMolWt As Double = 0.0

                ' An unparseable entry marks the box invalid and returns the input-value error.
                If Not Double.TryParse(CStr(Me.FlarenetEditBoxMolWt.Value), NumberStyles.Any, CultureInfo.CurrentCulture, inputMolWt) Then
                    errMsgFromValidateData = ResourcesMessage.Message_ErrorInputValue
                    Me.MarkPropertyAsValid(Me.FlarenetEditBoxMolWt.PropertyName, String.IsNullOrEmpty(errMsgFromValidateData))
                    errorMsg = errMsgFromValidateData
                Else

                    ' The stored weight is formatted the same way as the box before comparing, so
                    ' a value that differs only by display rounding does not count as a change.
                    Dim oldMolWt As Double = CType(baseObject.FormatValue("SrcData.Composition.MolWt", uo.SrcData.Composition.MolWt), Double)

                    If Common.CompareValue(inputMolWt, oldMolWt) <> 0 Then
                        Dim fludTyep As FlarenetFramework.Common.en_FluidType
                        Common.ConvertStringToEnum(Of FlarenetFramework.Common.en_FluidType)(Me.FlarenetEditBoxFluidType.Value, fludTyep)
                        Dim newMolWt As Double = uo.SrcData.Composition.CompositionFromMolWt(inputMolWt, fludTyep, False, True)

                        If newMolWt <> inputMolWt Then
                            errMsgFromValidateData = FlarenetFramework.BaseObject.WarningMessageLeadingString + FnetResources.Resources.CompCalc_InvalidMolWt


                            Me.FlarenetEditBoxMolWt.Value = newMolWt
                        End If

                        ' The grid is reloaded because CompositionFromMolWt has rewritten the
                        ' fractions.
                        Me.LoadComposition()
                    End If
                End If
            End If

            errorMsg = errMsgFromValidateData
        Else
            errorMsg = MyBase.ValidateData(baseObject, editBox)
        End If

        Return errorMsg
    End Function

    ''' <summary>
    ''' Only outside the Mole basis, where the weight follows from the fractions; on a Mole basis
    ''' the box is user input and is left as typed.
    ''' </summary>
    Private Sub RefreshMolecularWeight()
        Dim uo As ControlValve = CType(Me.m_UnitOperationObject, ControlValve)

        If uo.SrcData.Composition.Basis.Value <> Common.en_Basis.Mole Then

            Me.FlarenetEditBoxMolWt.Value = uo.SrcData.Composition.MolWt.ToString(Me.formatMolWt, CultureInfo.CurrentCulture)

        End If

    End Sub

    ''' <summary>
    ''' On a Mole basis a new fluid type re-derives the composition from the weight already in the
    ''' box; the box is corrected if that weight cannot be reached, and the grid is reloaded.
    ''' </summary>
    Private Sub FlarenetEditBoxFluidType_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim uo As ControlValve = CType(Me.m_UnitOperationObject, ControlValve)
        If uo.SrcData.Composition.Basis.Value = Common.en_Basis.Mole Then
            Dim inputMolWt As Double = 0.0
            If Double.TryParse(CStr(Me.FlarenetEditBoxMolWt.Value), NumberStyles.Any, CultureInfo.CurrentCulture, inputMolWt) Then
                Dim fludTyep As FlarenetFramework.Common.en_FluidType
                Common.ConvertStringToEnum(Of FlarenetFramework.Common.en_FluidType)(Me.FlarenetEditBoxFluidType.Value, fludTyep)
                Dim newMolWt As Double = uo.SrcData.Composition.CompositionFromMolWt(inputMolWt, fludTyep, False, True)
                If newMolWt <> inputMolWt Then
                    Me.FlarenetEditBoxMolWt.Value = newMolWt
                End If
                Me.LoadComposition()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the box status in step with the Auto box, using the same mapping as
    ''' InitializeControls.
    ''' </summary>
    Private Sub FlarenetEditBoxAllowableBackpressure_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If IsMultipleEdit Then Return
        If Not Me.FlarenetEditBoxAllowableBackpressureAuto.Value Then
            Me.FlarenetEditBoxAllowableBackpressure.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else

            Me.FlarenetEditBoxAllowableBackpressure.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
    End Sub

    ''' <summary>
    ''' Any change marks the outlet temperature as specified; OutletTemperatureSet sets calculated
    ''' afterwards.
    ''' </summary>
    Private Sub FlarenetEditBoxOutletTemperature_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.FlarenetEditBoxOutletTemperature.ValueStatus = EditBoxValueStatus.SpecifiedValue
    End Sub


#Region "Pipe Segment"
    ''' <summary>
    ''' Every segment is flushed first because BuildPipingGrid discards the PipeSegment objects and
    ''' rebuilds them from the InletPipes, so unflushed edits would be lost.
    ''' </summary>
    Private Sub ExecutedInsertCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' create a new inlet pipe and append it
        If Me.PipeSegments IsNot Nothing Then
            For Each i In Me.PipeSegments
                i.WriteValueToFramework()
            Next
        End If

        Dim inletPipe As New InletPipe("", True)
        Me.mControlValve.AddInletPipe(inletPipe, -1)

        BuildPipingGrid()
        Me.UltraButtonOK.IsEnabled = True
    End Sub

    ''' <summary>
    ''' RecordCount is -1 before the pipe list exists, so insertion is then allowed.
    ''' </summary>
    Private Sub CanExecuteInsertCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.RecordCount < SourceBase.SupportedPipes
    End Sub

    ''' <summary>
    ''' The active segment's index equals its InletPipe index, because BuildPipingGrid adds segments
    ''' in GetInletPipe order, so the new pipe lands just before it.
    ''' </summary>
    Private Sub ExecutedInsertBeforeCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' create a new inlet pipe and insert before active
        Dim activatePipe As PipeSegment = CType(Me.pipeGrid.ActiveDataItem, PipeSegment)
        If activatePipe Is Nothing Then Exit Sub
        If Me.PipeSegments IsNot Nothing Then
            For Each i In Me.PipeSegments
                i.WriteValueToFramework()
            Next
        End If

        Dim index As Integer = Me.PipeSegments.IndexOf(activatePipe)

        Dim inletPipe As New InletPipe("", True)
        Me.mControlValve.AddInletPipe(inletPipe, index)

        BuildPipingGrid()
        Me.UltraButtonOK.IsEnabled = True
    End Sub

    Private Sub CanExecuteInsertBeforeCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.RecordCount < SourceBase.SupportedPipes AndAlso Me.IsAnyRecordSelected
    End Sub

    ''' <summary>
    ''' Flushes all segments, removes the active segment's InletPipe from the valve, then rebuilds
    ''' the grid.
    ''' </summary>
    Private Sub ExecutedDeleteCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim segment As PipeSegment = CType(Me.pipeGrid.ActiveDataItem, PipeSegment)
        If segment Is Nothing Then Exit Sub
        If Me.PipeSegments IsNot Nothing Then
            For Each i In Me.PipeSegments
                i.WriteValueToFramework()
            Next
        End If


        mControlValve.DeleteInletPipe(segment.InletPipe)

        BuildPipingGrid()
        Me.UltraButtonOK.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Requires more than one row, so at least one inlet pipe always remains.
    ''' </summary>
    Private Sub CanExecuteDeleteCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.RecordCount > 1 AndAlso Me.IsAnyRecordSelected
    End Sub

    ''' <summary>
    ''' The dialog works on the segment's InletPipe; its K1 and K2 are then copied back into the
    ''' segment as formatted strings, whatever the dialog result.
    ''' </summary>
    Private Sub ExecutedFittingCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim segment As PipeSegment = CType(Me.pipeGrid.ActiveDataItem, PipeSegment)
        If segment Is Nothing Then Exit Sub

        Dim fittingsDialog As New Fittings(segment.InletPipe)
        fittingsDialog.Owner = Me
        fittingsDialog.ShowDialog()

        segment.K1 = fittingsDialog.K1.ToString(XmlUtility.GetFormat("Pipe", "FittingsLossOffset"), CultureInfo.CurrentCulture)
        segment.K2 = fittingsDialog.K2.ToString(XmlUtility.GetFormat("Pipe", "FittingsLossMultiply"), CultureInfo.CurrentCulture)


        Me.UltraButtonOK.IsEnabled = True
    End Sub

    Private Sub CanExecuteFittingCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.IsAnyRecordSelected
    End Sub

    Private Function IsAnyRecordSelected() As Boolean
        Dim b As Boolean
        If Me.pipeGrid.ActiveDataItem Is Nothing Then
            b = False
        Else
            b = True
        End If
        Return b
    End Function

    ''' <summary>
    ''' Returns -1 when PipeSegments has not been created yet, 0 when it is empty.
    ''' </summary>
    Private Function RecordCount() As Integer
        Dim num As Integer = -1
        If Me.PipeSegments IsNot Nothing Then
            num = Me.PipeSegments.Count
        End If
        Return num
    End Function

    ''' <summary>
    ''' Both styles build on the pipe grid's "comboStyle" resource; each adds a fixed items
    ''' provider, one with the two steel materials and one with Yes and No.
    ''' </summary>
    Private Sub IntializeComboBoxStylesForInlineSizing()
        m_matStyle = New Style()
        m_matStyle.TargetType = GetType(XamComboEditor)
        m_matStyle.BasedOn = CType(pipeGrid.Resources("comboStyle"), Style)
        Dim st As Setter = New Setter()
        st.Property = XamComboEditor.ItemsProviderProperty
        Dim cidp As ComboBoxItemsProvider = New ComboBoxItemsProvider()
        Dim lst As List(Of ComboBoxDataItem) = New List(Of ComboBoxDataItem)()
        lst.Add(New ComboBoxDataItem(CObj(Common.en_Material.CarbonSteel), FnetResources.Resources.Enum_CarbonSteel))
        lst.Add(New ComboBoxDataItem(CObj(Common.en_Material.StainlessSteel), FnetResources.Resources.Enum_StainlessSteel))
        cidp.ItemsSource = lst
        st.Value = cidp
        m_matStyle.Setters.Add(st)

        m_pcStyle = New Style()
        m_pcStyle.TargetType = GetType(XamComboEditor)
        m_pcStyle.BasedOn = CType(pipeGrid.Resources("comboStyle"), Style)
        Dim stYesNo As Setter = New Setter()
        stYesNo.Property = XamComboEditor.ItemsProviderProperty
        Dim cidpYesNo As ComboBoxItemsProvider = New ComboBoxItemsProvider()
        Dim lstYesNo As List(Of ComboBoxDataItem) = New List(Of ComboBoxDataItem)()
        lstYesNo.Add(New ComboBoxDataItem(CObj(Common.en_YesNo.Yes), FnetResources.Resources.Enum_Yes))
        lstYesNo.Add(New ComboBoxDataItem(CObj(Common.en_YesNo.No), FnetResources.Resources.Enum_No))
        cidpYesNo.ItemsSource = lstYesNo
        stYesNo.Value = cidpYesNo
        m_pcStyle.Setters.Add(stYesNo)
    End Sub

    ''' <summary>
    ''' Commits a combo selection as soon as it changes while in edit mode, so
    ''' pipeGrid_EditModeEnding validates it at once instead of when the cell loses focus.
    ''' </summary>
    Private Sub OnSelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
        Dim xe As XamComboEditor = CType(e.OriginalSource, XamComboEditor)
        If xe.IsInEditMode AndAlso xe.HasValueChanged Then
            xe.EndEditMode(True, True) ' save changes
            Me.UltraButtonOK.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Clears and refills the same collection when one exists, so the grid keeps its bound
    ''' instance. Every segment shares the diameter lookups, and the first row is made active so
    ''' Insert-before, Delete and Fittings have a target.
    ''' </summary>
    Private Sub BuildPipingGrid()
        If PipeSegments Is Nothing Then
            PipeSegments = New ObservableCollection(Of PipeSegment)()
        Else
            PipeSegments.Clear()
        End If

        Dim sourceBaseObject As SourceBase = DirectCast(m_UnitOperationObject, SourceBase)
        For index As Integer = 0 To sourceBaseObject.InletPipesCount() - 1
            Dim pipe As InletPipe = sourceBaseObject.GetInletPipe(index)
            Dim segment As New PipeSegment(pipe, _PipeSizeInfos, _AllPipeSizes, _NorminalDiameterDict, False)
            PipeSegments.Add(segment)
        Next

        NotifyPropertychanged("PipeSegments")
        ' The Integer count converts to Boolean, so any non-zero count activates the first row.
        If PipeSegments.Count Then
            Me.pipeGrid.ActiveDataItem = PipeSegments.First()
        End If


    End Sub

    ''' <summary>
    ''' Runs for each record: sets unit-bearing headers and combo editors on fixed field positions,
    ''' then gives the nominal-diameter and schedule cells this segment's own item lists. The
    ''' internal-diameter cell is read-only by default.
    ''' </summary>
    Private Sub pipeGrid_InitializeRecord(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.InitializeRecordEventArgs)
        CType(pipeGrid.FieldLayouts(0).Fields(1), FieldItem).Label = HeaderOfLength
        CType(pipeGrid.FieldLayouts(0).Fields(2), FieldItem).Label = HeaderOfELChange
        CType(pipeGrid.FieldLayouts(0).Fields(9), FieldItem).Label = RoughnessLabel
        CType(pipeGrid.FieldLayouts(0).Fields(12), FieldItem).Label = IDLabel
        CType(pipeGrid.FieldLayouts(0).Fields(8), Field).EditorType = GetType(XamComboEditor)
        CType(pipeGrid.FieldLayouts(0).Fields(8), Field).EditorStyle = m_matStyle
        CType(pipeGrid.FieldLayouts(0).Fields(13), Field).EditorType = GetType(XamComboEditor)
        CType(pipeGrid.FieldLayouts(0).Fields(13), Field).EditorStyle = m_pcStyle
        Dim record As Infragistics.Windows.DataPresenter.DataRecord = CType(e.Record, Infragistics.Windows.DataPresenter.DataRecord)
        Dim segment As PipeSegment = CType(record.DataItem, PipeSegment)

        Dim style As New Style()
        style.TargetType = GetType(XamComboEditor)
        style.BasedOn = CType(Me.Resources("comboStyle"), Style)
        Dim setter As New Setter()
        setter.Property = XamComboEditor.ItemsSourceProperty

        setter.Value = segment.NDSource
        style.Setters.Add(setter)
        record.Cells(10).EditorType = GetType(XamComboEditor)
        record.Cells(10).EditorStyle = style

        Dim styleSchedule As New Style()
        styleSchedule.TargetType = GetType(XamComboEditor)
        styleSchedule.BasedOn = CType(Me.Resources("comboStyle"), Style)
        Dim setterSchedule As New Setter()
        setterSchedule.Property = XamComboEditor.ItemsSourceProperty

        setterSchedule.Value = segment.ScheduleSource
        styleSchedule.Setters.Add(setterSchedule)
        record.Cells(11).EditorType = GetType(XamComboEditor)
        record.Cells(11).EditorStyle = styleSchedule

        Dim realInput2Style = New Style()
        realInput2Style.BasedOn = CType(Me.Resources("realFieldStyle"), Style)
        realInput2Style.TargetType = GetType(XamTextEditor)
        realInput2Style.Setters.Add(New Setter(ValueEditor.IsReadOnlyProperty, True))

        Dim dtrNd As MultiDataTrigger = New MultiDataTrigger()
        Dim bindScheduleBase As Binding = New Binding()
        With bindScheduleBase
            .Path = New PropertyPath("Schedule")
            .Source = segment
            .Mode = BindingMode.OneWay
        End With


        Dim bindNDBase As Binding = New Binding()
        With bindNDBase
            .Path = New PropertyPath("ND")
            .Source = segment
            .Mode = BindingMode.OneWay
        End With


        ' A MultiDataTrigger needs every condition to hold, so the internal diameter becomes
        ' editable only when both Schedule and ND are "-".
        dtrNd.Conditions.Add(New System.Windows.Condition(bindScheduleBase, "-"))
        dtrNd.Conditions.Add(New System.Windows.Condition(bindNDBase, "-"))

        dtrNd.Setters.Add(New Setter(ValueEditor.IsReadOnlyProperty, False))
        realInput2Style.Triggers.Add(dtrNd)
        record.Cells(12).EditorStyle = realInput2Style

    End Sub

    ''' <summary>
    ''' Switching pipe class to Yes is rejected when the choice list for the segment's material is
    ''' empty; switching to No is always accepted. Every other field is checked by the segment.
    ''' </summary>
    Private Sub pipeGrid_EditModeEnding(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.EditModeEndingEventArgs)
        Dim fieldName As String = CType(e.Cell.Field, FieldItem).Name
        Dim segment As PipeSegment = CType(e.Cell.Record.DataItem, PipeSegment)
        If segment IsNot Nothing Then
            Dim errMsg As String = String.Empty
            If fieldName = "UsePipeClass" Then
                If e.Editor.Value = Common.en_YesNo.Yes Then
                    Dim material = segment.Material
                    ' use pipe class
                    If _NorminalDiameterDict(GetDiameterSourcesID(True, material)).Count <= 0 Then
                        MessageBox.Show(ResourcesMessage.Message_Incomplete_PipeClass)
                        errMsg = ResourcesMessage.Message_Incomplete_PipeClass
                    End If
                End If
            Else
                errMsg = segment.ValidateData(fieldName, e.Editor.Value)
            End If

            ' Changes are rejected and OK is disabled first, then both are restored only when
            ' there is no message, so a rejected edit keeps OK disabled until a later valid edit.
            e.AcceptChanges = False

            Me.UltraButtonOK.IsEnabled = False

            If String.IsNullOrEmpty(errMsg) Then
                e.AcceptChanges = True
                Me.UltraButtonOK.IsEnabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the full cell text as a tooltip only when it does not fit. For example, in an 80-pixel
    ''' cell, text measuring 76 pixels is not below the 75-pixel limit, so the tooltip appears.
    ''' </summary>
    Private Sub cvp_OnMouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs)
        ' An exact type match is required, so subclasses of CellValuePresenter are ignored.
        If sender.GetType IsNot GetType(CellValuePresenter) Then
            e.Handled = True
            Exit Sub

        End If


        Dim cvp As CellValuePresenter = DirectCast(sender, CellValuePresenter)
        If cvp Is Nothing OrElse cvp.Value Is Nothing Then
            e.Handled = True
            Exit Sub
        End If

        ' Text width is measured with the cell's own font family, size and brush, so the
        ' measurement matches what the cell draws.
        Dim formattedText As New FormattedText(
            cvp.Value.ToString,
            System.Globalization.CultureInfo.CurrentCulture,
            FlowDirection.LeftToRight,
            New Typeface(cvp.FontFamily.ToString()),
            cvp.FontSize,
            cvp.Foreground)
        If formattedText.Width < cvp.ActualWidth - 5 Then
            cvp.ToolTip = Nothing
        Else
            cvp.ToolTip = cvp.Value.ToString
        End If
        e.Handled = True
    End Sub


#End Region

End Class
