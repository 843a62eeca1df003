' Drives a WPF dialog that edits one pipe, or several pipes at once, and writes the edits back to
' the pipe objects. When the dialog opens, it fills the pipe defaults, binds the fitting commands
' and loads diameter lookup tables. It then keeps nominal diameter, schedule, internal diameter
' and wall thickness consistent as the material or pipe-class choice changes. Fittings picked from
' a database list are summed into a loss offset and multiplier. Result summary grids are built
' with fixed row orders that the cell-colouring handlers rely on. OK saves values, connections and
' fittings, then raises a node-updated notification.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports FlarenetFramework

''' <summary>
''' Handles both single and multiple edit through IsMultipleEdit from the base class. It also raises
''' PropertyChanged so bindings can follow the diameter and schedule source lists and the read-only
''' flags.
''' </summary>
Public Class PipeEditor
    Inherits FormEditorBase
    Implements ComponentModel.INotifyPropertyChanged

    'Region Data member
    Private isFittingsDirty As Boolean = False
    ''' <summary>
    ''' Running sum of KOffset over the selected fittings, rebuilt by RefreshCalculatedFittingLoss
    ''' and reset to 0 when the selected list becomes empty through Delete.
    ''' </summary>
    Private fittingLossOffset As Double = 0
    ''' <summary>
    ''' Running sum of KMultipler over the selected fittings, kept in step with fittingLossOffset.
    ''' </summary>
    Private fittingLossMultipler As Double = 0
    ''' <summary>
    ''' Non-null pipe-class sizes, ordered by NominalComparer. This backs dictionary keys 2 and 3
    ''' and the pipe-class lookups of schedule, internal diameter and wall thickness.
    ''' </summary>
    Private _PipeSizeInfos As IEnumerable(Of FlarenetFramework.PipeSizeInfo)
    ''' <summary>
    ''' Nominal-diameter lists keyed by the id from GetDiameterSourcesID: 0 is carbon steel without
    ''' class, 1 is stainless without class, 2 is carbon steel with class, 3 is stainless with
    ''' class.
    ''' </summary>
    Private _NorminalDiameterDict As IDictionary(Of Integer, IEnumerable(Of String)) = New Dictionary(Of Integer, IEnumerable(Of String))
    ''' <summary>
    ''' Every non-null size of the current case, regardless of pipe class. It is used for lookups
    ''' when pipe class is off, and for the AIV branch diameter.
    ''' </summary>
    Private _AllPipeSizes As IEnumerable(Of FlarenetFramework.PipeSizeInfo)
    ''' <summary>
    ''' Nominal-diameter choices currently offered; the setter raises PropertyChanged so bound views
    ''' refresh.
    ''' </summary>
    Private _NorminalDiameterSources As IEnumerable(Of String)
    ''' <summary>
    ''' Schedule choices offered for the current material, diameter and class setting.
    ''' </summary>
    Private _ScheduleSources As IEnumerable(Of String)
    ''' <summary>
    ''' True whenever a real nominal diameter is chosen, meaning the value is looked up; false for
    ''' "-", where the user types the value.
    ''' </summary>
    Private _IsInternalDiameterReadonly As Boolean
    ''' <summary>
    ''' Mirrors _IsInternalDiameterReadonly; every place that sets one sets the other to the same
    ''' value.
    ''' </summary>
    Private _IsWallThicknessReadonly As Boolean

    ''' <summary>
    ''' Receives every node being edited; more than one node puts the base class into multiple-edit
    ''' mode.
    ''' </summary>
    Public Sub New(ByVal p_Nodes As List(Of FlarenetFramework.UnitOperationBase))
        ' Runs the base constructor first so that m_Nodes and the edited object exist before
        ' defaults are generated.
        MyBase.New(p_Nodes)

        ' This call is required by the designer.
        GeneratePartDefaultValue(p_Nodes)
        InitializeComponent()

        ' Binds the shared Add command to this window's handlers. The same pattern follows for
        ' Delete and Clear, so buttons and double-clicks reach the handlers below.
        Me.CommandBindings.Add(New CommandBinding(PipeEditor.AddCommand, New ExecutedRoutedEventHandler(AddressOf ExecutedAddCommand), New CanExecuteRoutedEventHandler(AddressOf CanExecuteAddCommand)))
        Me.CommandBindings.Add(New CommandBinding(PipeEditor.DeleteCommand, New ExecutedRoutedEventHandler(AddressOf ExecutedDeleteCommand), New CanExecuteRoutedEventHandler(AddressOf CanExecuteDeleteCommand)))
        Me.CommandBindings.Add(New CommandBinding(PipeEditor.ClearCommand, New ExecutedRoutedEventHandler(AddressOf ExecutedClearCommand), New CanExecuteRoutedEventHandler(AddressOf CanExecuteClearCommand)))

        ' In dynamic mode, the connection and Ignore boxes are blocked at PreviewMouseDown, before
        ' the control itself can react to the click.
        AddHandler Me.FlarenetEditBoxUpstreamNode.PreviewMouseDown, AddressOf CheckDynamicMode
        AddHandler Me.FlarenetEditBoxUpstreamNodeAt.PreviewMouseDown, AddressOf CheckDynamicMode
        AddHandler Me.FlarenetEditBoxDownstreamNode.PreviewMouseDown, AddressOf CheckDynamicMode
        AddHandler Me.FlarenetEditBoxDownstreamNodeAt.PreviewMouseDown, AddressOf CheckDynamicMode
        AddHandler Me.FlarenetEditBoxIgnore.PreviewMouseDown, AddressOf CheckDynamicMode

        ' Toggling point of failure re-evaluates whether the AIV branch connection group is
        ' enabled.
        AddHandler Me.FlarenetEditBoxHasPointoffailure.ValueChanged, AddressOf CheckEnableofAIVParemeters

        ' A new branch nominal selection recomputes the branch outer diameter stored on the pipe.
        AddHandler Me.FlarenetEditBoxBranchConnectionSelectionItems.ValueChanged, AddressOf FlarenetEditBoxBranchConnectionSelectionItemsValueChanged
        ' Turning the branch connection on or off enables the selection box and sets or writes
        ' -32767 to the branch diameter.
        AddHandler Me.FlarenetEditBoxBranchConnection.ValueChanged, AddressOf FlarenetEditBoxBranchConnectionValueChanged

        ' The custom attenuation box is enabled only while the standard attenuation override is
        ' on.
        AddHandler Me.FlarenetEditBoxOverrideStdAttenuation.ValueChanged, AddressOf CheckEnableofOverrideStdAttenuation

        ' Insert code required on object creation below this point.
    End Sub

    ''' <summary>
    ''' Only a single-node edit changes defaults; with several nodes the dictionary keeps its
    ''' previous values. The method writes into the process-wide DefaultValueDictionary("Pipe"), so
    ''' later pipe editors see these values until they are overwritten.
    ''' </summary>
    Private Sub GeneratePartDefaultValue(ByVal p_Nodes As List(Of FlarenetFramework.UnitOperationBase))
        If p_Nodes.Count = 1 Then
            ' Relies on the single node being a Pipe; the assignment converts it without a check.
            Dim pipeInstance As FlarenetFramework.Pipe = p_Nodes(0)
            Dim preference As FlarenetFramework.Preference = FlarenetFramework.FlarenetApplication.Instance.GetPreferences()
            ' Carbon steel takes the carbon-steel preferences, and every other material takes the
            ' stainless preferences.
            If pipeInstance.Material = FlarenetFramework.Common.en_Material.CarbonSteel Then
                FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("Roughness") = preference.DefaultCsRoughness.ToString()
                FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("ThermalConductivity") = preference.DefaultCsThermalConductivity.ToString()
            Else
                FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("Roughness") = preference.DefaultSsRoughness.ToString()
                FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("ThermalConductivity") = preference.DefaultSsThermalConductivity.ToString()
            End If

            ' Without pipe class, the default size is looked up in the full size table; with pipe
            ' class, it comes from the pipe-class list.
            If (preference.DefaultUseClass = FlarenetFramework.Common.en_YesNo.No) Then
                FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("UsePipeClass") = FlarenetFramework.Common.en_YesNo.No.ToString()
                ' Keeps only non-null sizes of the pipe's material, so the Find below only sees
                ' candidates of that material.
                Dim sizeList = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.FindAll(Function(p As FlarenetFramework.PipeSizeInfo) (p IsNot Nothing) AndAlso p.Material = pipeInstance.Material)
                Dim size = "12 inch"
                ' The preferred default is nominal "12 inch" with schedule "40" for carbon steel
                ' or "40S" for other materials.
                Dim Schedule = If(pipeInstance.Material = FlarenetFramework.Common.en_Material.CarbonSteel, "40", "40S")
                Dim defaultSizeInfor = sizeList.Find(Function(p As FlarenetFramework.PipeSizeInfo) (p.Nominal = size) And p.Schedule = Schedule)
                ' If the preferred size is absent, the first size of the same material in table
                ' order is used.
                If defaultSizeInfor Is Nothing Then
                    defaultSizeInfor = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.Find(Function(p As FlarenetFramework.PipeSizeInfo) (p IsNot Nothing) AndAlso p.Material = pipeInstance.Material)
                End If

                ' If no size matches the material at all, the previous NominalDiameter and
                ' Schedule defaults stay unchanged.
                If defaultSizeInfor IsNot Nothing Then
                    FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("NominalDiameter") = defaultSizeInfor.Nominal.ToString()
                    FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("Schedule") = defaultSizeInfor.Schedule.ToString()
                End If
            Else
                FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("UsePipeClass") = FlarenetFramework.Common.en_YesNo.Yes.ToString()

                Dim allPipeSizeInfo = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList.Values
                Dim rightPipeSizeInfo = (From p In allPipeSizeInfo Where p IsNot Nothing Where p.Material = pipeInstance.Material)

                ' Ordering here uses plain string order, not NominalComparer, so "10 inch" sorts
                ' before "2 inch" and would be the default.
                Dim defaultSizeInfo = (From p In rightPipeSizeInfo Order By p.Nominal).FirstOrDefault()

                If defaultSizeInfo IsNot Nothing Then
                    FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("NominalDiameter") = defaultSizeInfo.Nominal.ToString()
                    FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("Schedule") = defaultSizeInfo.Schedule.ToString()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Setting Handled on the preview event stops the press from reaching the edit box, so the user
    ''' sees the message and the field does not open.
    ''' </summary>
    Private Sub CheckDynamicMode(sender As Object, e As MouseButtonEventArgs)
        If FlarenetFramework.FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic_Ignore)
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Removing before adding keeps repeated Loaded events from stacking extra subscriptions of the
    ''' material handler.
    ''' </summary>
    Private Sub PipeEditor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RemoveHandler FlarenetEditBoxMaterial.ValueChanged, New RoutedEventHandler(AddressOf FlarenetEditBoxMaterial_ComboBoxSelectionChanged)
        AddHandler FlarenetEditBoxMaterial.ValueChanged, New RoutedEventHandler(AddressOf FlarenetEditBoxMaterial_ComboBoxSelectionChanged)
    End Sub
    ''' <summary>
    ''' Multiple edit saves every node through SaveWhenMultipleEdit. Single edit validates, saves
    ''' values, saves connections and saves fittings. Both paths raise OnNodeUpdated before checking
    ''' errors, so the objects are already written when an error message keeps the dialog open.
    ''' </summary>
    Private Sub UltraButtonOK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles UltraButtonOK.Click
        If Me.IsMultipleEdit = True Then
            Dim errorMessageAll = String.Empty
            ' Each node is saved with the same set of edit boxes, so one change is applied to
            ' every selected pipe.
            For Each p_Node In Me.m_Nodes

                errorMessageAll.AppendLine(SaveWhenMultipleEdit(p_Node, Me.GetAllEditBoxes()))
            Next
            ' A single notification covers all edited nodes, built as a new list copied from
            ' m_Nodes.
            Me.OnNodeUpdated(New List(Of FlarenetFramework.UnitOperationBase)(From n As FlarenetFramework.UnitOperationBase In Me.m_Nodes))
            If String.IsNullOrEmpty(errorMessageAll) Then
                ' Clearing m_closeFromCancel before Close tells the base class that the window is
                ' closing through OK, not Cancel.
                Me.m_closeFromCancel = False
                Me.DialogResult = True
                Me.Close()
            Else
                MessageBox.Show(errorMessageAll, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            Return
        End If

        Dim errorMessage As String = String.Empty
        errorMessage.AppendLine(Me.ValidateData(Me.m_UnitOperationObject, Me.GetAllEditBoxes()))
        ' Edit mode ends before connections are moved from the editing set to the saved set and
        ' before values are written.
        Me.m_UnitOperationObject.IsInEditMode = False
        Me.m_UnitOperationObject.SaveConnectionsFromEditingToSaved()
        errorMessage.AppendLine(Me.SaveValues())

        ' Fittings are written after SaveValues and before OnNodeUpdated, so listeners see the new
        ' fitting list.
        SaveFittings()

        Me.OnNodeUpdated(Me.m_UnitOperationObject)
        If String.IsNullOrEmpty(errorMessage) Then
            Me.m_closeFromCancel = False
            Me.DialogResult = True
            Me.Close()
        Else
            MessageBox.Show(errorMessage, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the pipe's fittings with exactly the Fitting items of the selected list, in display
    ''' order. The fitting objects themselves are added, so the pipe shares the instances shown in
    ''' the list.
    ''' </summary>
    Private Sub SaveFittings()
        Dim pipe As FlarenetFramework.Pipe = Me.m_UnitOperationObject

        pipe.Fittings.Clear()

        For Each fitting In UltraListViewTo.Items.OfType(Of FlarenetFramework.Fitting)()
            pipe.Fittings.Add(fitting)
        Next
    End Sub

    ''' <summary>
    ''' After the base initialization, multiple edit hides every control tied to one pipe's
    ''' identity, connections, sizing and fittings, and initializes only the shared boxes. Single
    ''' edit loads controls, existing fittings and the AIV and heat-transfer enable states.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)
        If Me.IsMultipleEdit Then
            Me.FlarenetEditBoxPipeName.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxUpstreamNode.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxUpstreamNodeAt.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxDownstreamNode.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxDownstreamNodeAt.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxIgnore.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxFittingsLoss.Visibility = Visibility.Collapsed

            Me.FlarenetEditBoxMaterial.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxNominalDiameter.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxUsePipeClass.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxSchedule.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxInternalDiameter.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxWallThickness.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxFittingsLossOffset.Visibility = Visibility.Collapsed
            Me.FlarenetEditBoxFittingsLossMultiply.Visibility = Visibility.Collapsed

            Me.UltraLabelPlusSign.Visibility = Visibility.Collapsed
            Me.UltraListViewFrom.Visibility = Visibility.Collapsed
            Me.UltraListViewTo.Visibility = Visibility.Collapsed
            Me.UltraLabelDatabaseFittings.Visibility = Visibility.Collapsed
            Me.UltraLabelSelectedFittings.Visibility = Visibility.Collapsed
            Me.UltraButtonAdd.Visibility = Visibility.Collapsed
            Me.UltraButtonDelete.Visibility = Visibility.Collapsed
            Me.UltraButtonPaste.Visibility = Visibility.Collapsed

            Me.InitializeControlsWhenMultipleEdit(Me.GetAllEditBoxes())
        Else
            Me.InitializeControls()
            Me.InitExistingFittings()
            ' Passing True makes the AIV setup load the stored branch selection from the pipe,
            ' which the event-driven calls do not do.
            InitAIVParemeters(True)
            InitCustomAIVAttenuation(True)
            InitHTXEnabled()
        End If


    End Sub

    ''' <summary>
    ''' The order matters. LoadDiametersInfo must fill the lookup dictionary before
    ''' InitializeDiameterInfo reads it. Both run after the base has loaded the box values, so this
    ''' code can override them.
    ''' </summary>
    Protected Overrides Sub InitializeControls()
        InitialGridSummary()
        InitialListBox()
        InitialFlarenetEditBoxAsConnectionComboBox(Me.FlarenetEditBoxUpstreamNode, Me.FlarenetEditBoxUpstreamNodeAt, _
                                                   Me.FlarenetEditBoxDownstreamNode, Me.FlarenetEditBoxDownstreamNodeAt, Nothing, Nothing)
        MyBase.InitializeControls()

        Me.LoadDiametersInfo()
        Me.InitializeDiameterInfo()
        ' A nominal of "-" means no table size, so internal diameter and wall thickness become
        ' user-entered values; any real size makes them read-only and calculated.
        If Me.FlarenetEditBoxNominalDiameter.Value = "-" Then
            Me.FlarenetEditBoxInternalDiameter.ValueStatus = EditBoxValueStatus.SpecifiedValue
            Me.FlarenetEditBoxWallThickness.ValueStatus = EditBoxValueStatus.SpecifiedValue
        Else
            Me.FlarenetEditBoxInternalDiameter.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
            Me.FlarenetEditBoxWallThickness.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        End If

        ' Fitting loss is only shown as text built from offset and multiplier, never edited
        ' directly.
        Me.FlarenetEditBoxFittingsLoss.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
    End Sub

    ''' <summary>
    ''' Rebuilds the database fitting list from the fittings table. Columns Description, id, Offset
    ''' and Multiply each become a Fitting created for this pipe.
    ''' </summary>
    Private Sub InitialListBox()
        Me.UltraListViewFrom.Items.Clear()

        Dim lowList As DataTable = DataServices.FittingsDataService.GetFittingTable()

        For Each row As DataRow In lowList.Rows
            Dim fitting As New FlarenetFramework.Fitting(CType(Me.m_UnitOperationObject, FlarenetFramework.Pipe), row("Description"))
            fitting.ID = row("id")
            fitting.KOffset = row("Offset")
            fitting.KMultipler = row("Multiply")
            Me.UltraListViewFrom.Items.Add(fitting)
        Next
    End Sub

    ''' <summary>
    ''' Settable only inside the class; raises the notification when a different list reference is
    ''' assigned.
    ''' </summary>
    Public Property NorminalDiameterSources As IEnumerable(Of String)
        Get
            Return _NorminalDiameterSources
        End Get
        Private Set(ByVal value As IEnumerable(Of String))
            ' The comparison is by reference, so assigning a new list with the same contents still
            ' notifies.
            If value IsNot _NorminalDiameterSources Then
                _NorminalDiameterSources = value
                NotifyPropertychanged("NorminalDiameterSources")
            End If
        End Set
    End Property

    Public Property ScheduleSources As IEnumerable(Of String)
        Get
            Return _ScheduleSources
        End Get
        Private Set(ByVal value As IEnumerable(Of String))
            If value IsNot _ScheduleSources Then
                _ScheduleSources = value
                NotifyPropertychanged("ScheduleSources")
            End If
        End Set
    End Property

    Public Property IsInternalDiameterReadonly As Boolean
        Get
            Return _IsInternalDiameterReadonly
        End Get
        Set(ByVal value As Boolean)
            ' Notifies only on a real change of value, so repeated assignments of the same flag
            ' stay silent.
            If value <> _IsInternalDiameterReadonly Then
                _IsInternalDiameterReadonly = value
                NotifyPropertychanged("IsInternalDiameterReadonly")
            End If
        End Set
    End Property

    Public Property IsWallThicknessReadonly As Boolean
        Get
            Return _IsWallThicknessReadonly
        End Get
        Set(ByVal value As Boolean)
            If value <> _IsWallThicknessReadonly Then
                _IsWallThicknessReadonly = value
                NotifyPropertychanged("IsWallThicknessReadonly")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds the four nominal-diameter lists. Keys 0 and 1 come from the first column of dataset
    ''' tables 0 and 1, each sorted and led by "-". Keys 2 and 3 come from the pipe-class sizes.
    ''' Dictionary.Add throws on a repeated key, so this may run only once per editor instance.
    ''' </summary>
    Private Sub LoadDiametersInfo()
        Dim dataset As DataSet = DataServices.PipeDataService.GetNominalInfoFromNominalDataset()

        ' The Where query is deferred, so it reads AllPipeSizes each time it is enumerated, not
        ' once here.
        Me._AllPipeSizes = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.Where(Function(p As FlarenetFramework.PipeSizeInfo) p IsNot Nothing)

        ' Sorting by NominalComparer puts "2 inch" before "10 inch". Sizes with equal or
        ' unparsable nominals keep no guaranteed relative order.
        Me._PipeSizeInfos = (From p In FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList Where p.Value IsNot Nothing Select p.Value).OrderBy(Function(p) p.Nominal, New NominalComparer())

        ' Every first-column value must be a String; otherwise Cast throws when the list is
        ' enumerated.
        Dim carbonSteelNominals = (From p As DataRow In dataset.Tables(0).Rows Select p(0)).Cast(Of String)()
        Dim carbonSteelList As List(Of String) = carbonSteelNominals.OrderBy(Function(p) p, New NominalComparer()).ToList()
        ' A leading "-" lets the user choose no table size, which switches the dimension boxes to
        ' user-entered values.
        carbonSteelList.Insert(0, "-")
        _NorminalDiameterDict.Add(0, carbonSteelList)

        Dim stainlessNominals = (From p As DataRow In dataset.Tables(1).Rows Select p(0)).Cast(Of String)()
        Dim stainlessList As List(Of String) = stainlessNominals.OrderBy(Function(p) p, New NominalComparer()).ToList()
        stainlessList.Insert(0, "-")
        _NorminalDiameterDict.Add(1, stainlessList)

        ' This query is also deferred and filters _PipeSizeInfos by material when read. Pipe-class
        ' lists carry no "-" entry.
        _NorminalDiameterDict.Add(2, From p In _PipeSizeInfos Where p.Material = FlarenetFramework.Common.en_Material.CarbonSteel Select p.Nominal)
        _NorminalDiameterDict.Add(3, From p In _PipeSizeInfos Where p.Material = FlarenetFramework.Common.en_Material.StainlessSteel Select p.Nominal)
    End Sub

    ''' <summary>
    ''' Loads the pipe's stored nominal and internal diameter into the boxes, sets the read-only
    ''' flags and selects the source lists. Wall thickness is left as the base initialization loaded
    ''' it.
    ''' </summary>
    Private Sub InitializeDiameterInfo()
        Dim p As FlarenetFramework.Pipe = Me.m_UnitOperationObject
        Dim mate = p.Material
        Dim usePipeClass = p.UsePipeClass

        Me.FlarenetEditBoxNominalDiameter.Value = p.NominalDiameter
        Me.FlarenetEditBoxInternalDiameter.Value = GetFormatedInternalDiameter(p.InternalDiameter.Value)

        ' A real nominal locks both dimension fields, and "-" unlocks them; the flags always move
        ' together.
        Me.IsInternalDiameterReadonly = IIf(p.NominalDiameter = "-", False, True)
        Me.IsWallThicknessReadonly = IIf(p.NominalDiameter = "-", False, True)

        ' CBool converts the stored class setting. For example, class Yes with StainlessSteel
        ' selects key 3.
        Me.NorminalDiameterSources = Me._NorminalDiameterDict(GetDiameterSourcesID(CBool(usePipeClass), mate))

        Me.ScheduleSources = GetScheduleSources(p.NominalDiameter, CBool(usePipeClass), mate)
        ' With pipe class, a stored schedule that is not offered for this nominal is replaced by
        ' the first offered schedule, which is Nothing if none exists. Without pipe class, the
        ' stored schedule is shown as is, even when it is not in the list.
        If CBool(usePipeClass) Then
            If Not Me.ScheduleSources.Contains(p.Schedule) Then
                Me.FlarenetEditBoxSchedule.Value = Me.ScheduleSources.FirstOrDefault()
            End If
        Else
            Me.FlarenetEditBoxSchedule.Value = p.Schedule
        End If
    End Sub
    ''' <summary>
    ''' Maps class usage and material to the dictionary key. A material that is neither carbon nor
    ''' stainless steel leaves sourceID at its default 0, the carbon-steel non-class list.
    ''' </summary>
    Private Function GetDiameterSourcesID(ByVal usePipeClass As Boolean, ByVal material As FlarenetFramework.Common.en_Material) As Integer
        Dim sourceID As Integer
        If usePipeClass = True Then
            If material = FlarenetFramework.Common.en_Material.CarbonSteel Then
                sourceID = 2
            ElseIf material = FlarenetFramework.Common.en_Material.StainlessSteel Then
                sourceID = 3
            End If
        Else
            If material = FlarenetFramework.Common.en_Material.CarbonSteel Then
                sourceID = 0
            ElseIf material = FlarenetFramework.Common.en_Material.StainlessSteel Then
                sourceID = 1
            End If
        End If

        Return sourceID
    End Function
    ''' <summary>
    ''' Pipe class: schedules of matching material and nominal from the class list, which may be
    ''' empty. Without class: "-" gives exactly {"-"}, and otherwise schedules come from the full
    ''' size table. The queries are deferred and re-read on each enumeration.
    ''' </summary>
    Private Function GetScheduleSources(ByVal diameter As String, ByVal usePipeClass As Boolean, ByVal material As FlarenetFramework.Common.en_Material) As IEnumerable(Of String)
        Dim schedules As IEnumerable(Of String)
        If usePipeClass = True Then
            schedules = (From p In Me._PipeSizeInfos Where p.Material = material AndAlso p.Nominal = diameter Select p.Schedule)
        Else
            If diameter = "-" Then
                schedules = New List(Of String) From {"-"}
            Else
                schedules = (From p In Me._AllPipeSizes Where p.Material = material And p.Nominal = diameter Select p.Schedule)
            End If
        End If
        Return schedules
    End Function
    ''' <summary>
    ''' Finds the first size matching material, nominal and schedule in the table chosen by the
    ''' class setting. It returns the formatted internal diameter, or Nothing when no row matches,
    ''' for example nominal "-" or a schedule not listed for that size.
    ''' </summary>
    Private Function GetInternalDiameter(ByVal diameter As String, ByVal schedule As String, ByVal usePipeClass As Boolean, ByVal material As FlarenetFramework.Common.en_Material) As String
        Dim size As FlarenetFramework.PipeSizeInfo
        If usePipeClass = True Then
            size = (From p In Me._PipeSizeInfos Where p.Material = material AndAlso p.Nominal = diameter AndAlso p.Schedule = schedule).FirstOrDefault()
        Else
            size = (From p In Me._AllPipeSizes Where p.Material = material And p.Nominal = diameter AndAlso p.Schedule = schedule).FirstOrDefault()
        End If
        If size IsNot Nothing Then
            Return GetFormatedInternalDiameter(size.InternalDiameter.Value)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same lookup as GetInternalDiameter but returns the formatted wall thickness, or Nothing when
    ''' no row matches.
    ''' </summary>
    Private Function GetWallThickness(ByVal diameter As String, ByVal schedule As String, ByVal usePipeClass As Boolean, ByVal material As FlarenetFramework.Common.en_Material) As String
        Dim size As FlarenetFramework.PipeSizeInfo
        If usePipeClass = True Then
            size = (From p In Me._PipeSizeInfos Where p.Material = material AndAlso p.Nominal = diameter AndAlso p.Schedule = schedule).FirstOrDefault()
        Else
            size = (From p In Me._AllPipeSizes Where p.Material = material And p.Nominal = diameter AndAlso p.Schedule = schedule).FirstOrDefault()
        End If
        If size IsNot Nothing Then
            Return GetFormatedWallThickness(size.Thickness.Value)
        Else
            Return Nothing
        End If
    End Function
    Private Function GetFormatedInternalDiameter(ByVal value As Double) As String
        ' The numeric format string comes from the Pipe InternalDiameter setting and is placed
        ' inside a composite-format placeholder.
        Return String.Format("{0:" & FlarenetFramework.XmlUtility.GetFormat("Pipe", "InternalDiameter") & "}", value)
    End Function
    Private Function GetFormatedWallThickness(ByVal value As Double) As String
        Return String.Format("{0:" & FlarenetFramework.XmlUtility.GetFormat("Pipe", "WallThickness") & "}", value)
    End Function

    ''' <summary>
    ''' Runs the full cascade after a material or class change: nominal list, then nominal, then
    ''' schedule list, then schedule, then dimensions and read-only flags. For example, switching to
    ''' non-class when the current nominal is absent from list 0 or 1 selects its first entry "-",
    ''' so schedule becomes "-" and both lookups return Nothing.
    ''' </summary>
    Private Sub ResetAllDiameterInfos()
        ' Enum.Parse throws if the material box text is not an en_Material name.
        Dim m = [Enum].Parse(GetType(FlarenetFramework.Common.en_Material), FlarenetEditBoxMaterial.Value)
        Dim usePipeClass = Me.GetIsUsePipeClass()
        Dim diameter As String = FlarenetEditBoxNominalDiameter.Value
        Dim schedule As String = FlarenetEditBoxSchedule.Value

        Me.NorminalDiameterSources = Me._NorminalDiameterDict(GetDiameterSourcesID(usePipeClass, m))
        If Not Me.NorminalDiameterSources.Contains(diameter) Then
            ' When the current diameter is not offered in the new list, the first entry replaces
            ' it, both locally and in the box.
            diameter = Me.NorminalDiameterSources.FirstOrDefault()
            Me.FlarenetEditBoxNominalDiameter.Value = diameter
        End If

        Me.ScheduleSources = GetScheduleSources(diameter, usePipeClass, m)
        If Not Me.ScheduleSources.Contains(schedule) Then
            ' The schedule check uses the diameter chosen just above, so a replaced diameter also
            ' brings a matching schedule.
            schedule = Me.ScheduleSources.FirstOrDefault()
            Me.FlarenetEditBoxSchedule.Value = schedule
        End If

        Dim internalDiameter = GetInternalDiameter(diameter, schedule, usePipeClass, m)
        Me.FlarenetEditBoxInternalDiameter.Value = internalDiameter

        Dim wallThickness = GetWallThickness(diameter, schedule, usePipeClass, m)
        Me.FlarenetEditBoxWallThickness.Value = wallThickness

        ' Unlike the selection handlers, this cascade leaves ValueStatus untouched and updates
        ' only the read-only flags.
        Dim iSReadonly = IIf(diameter = "-", False, True)
        Me.IsInternalDiameterReadonly = iSReadonly
        Me.IsWallThicknessReadonly = iSReadonly
    End Sub

    ''' <summary>
    ''' Parses the class box text as en_YesNo. Only Yes counts as true, and a text that is not a
    ''' member name throws.
    ''' </summary>
    Private Function GetIsUsePipeClass() As Boolean
        Return IIf([Enum].Parse(GetType(FlarenetFramework.Common.en_YesNo), FlarenetEditBoxUsePipeClass.Value) = FlarenetFramework.Common.en_YesNo.Yes, True, False)
    End Function

    ''' <summary>
    ''' A schedule change recomputes the dimensions from the table for a real nominal. For "-", the
    ''' boxes become user-specified and keep whatever the user typed.
    ''' </summary>
    Private Sub FlarenetEditBoxSchedule_ComboBoxSelectionChanged(sender As Object, e As EventArgs) Handles FlarenetEditBoxSchedule.ValueChanged
        Dim m = [Enum].Parse(GetType(FlarenetFramework.Common.en_Material), FlarenetEditBoxMaterial.Value)
        Dim usePipeClass = Me.GetIsUsePipeClass()
        Dim schedule As String = FlarenetEditBoxSchedule.Value
        Dim diameter As String = FlarenetEditBoxNominalDiameter.Value

        FlarenetEditBoxInternalDiameter.ValueStatus = IIf(diameter = "-", EditBoxValueStatus.SpecifiedValue, EditBoxValueStatus.ReadOnlyCalculatedValue)
        FlarenetEditBoxWallThickness.ValueStatus = IIf(diameter = "-", EditBoxValueStatus.SpecifiedValue, EditBoxValueStatus.ReadOnlyCalculatedValue)
        Me.IsInternalDiameterReadonly = IIf(diameter = "-", False, True)
        Me.IsWallThicknessReadonly = IIf(diameter = "-", False, True)

        If diameter <> "-" Then
            Dim internalDiameter = GetInternalDiameter(diameter, schedule, usePipeClass, m)
            Me.FlarenetEditBoxInternalDiameter.Value = internalDiameter

            Dim wallThickness = GetWallThickness(diameter, schedule, usePipeClass, m)
            Me.FlarenetEditBoxWallThickness.Value = wallThickness
        End If
    End Sub

    ''' <summary>
    ''' A nominal change first refreshes the schedule list and keeps the current schedule only if it
    ''' is still offered. It then sets the dimension status and, for a real nominal, looks up both
    ''' dimensions with the possibly replaced schedule.
    ''' </summary>
    Private Sub FlarenetEditBoxNominalDiameter_ComboBoxSelectionChanged(sender As Object, e As EventArgs) Handles FlarenetEditBoxNominalDiameter.ValueChanged
        Dim m = [Enum].Parse(GetType(FlarenetFramework.Common.en_Material), FlarenetEditBoxMaterial.Value)
        Dim usePipeClass = Me.GetIsUsePipeClass()
        Dim diameter As String = FlarenetEditBoxNominalDiameter.Value
        Dim schedule As String = FlarenetEditBoxSchedule.Value

        Me.ScheduleSources = GetScheduleSources(diameter, usePipeClass, m)
        If Not Me.ScheduleSources.Contains(schedule) Then
            schedule = Me.ScheduleSources.FirstOrDefault()
            Me.FlarenetEditBoxSchedule.Value = schedule
        End If

        FlarenetEditBoxInternalDiameter.ValueStatus = IIf(diameter = "-", EditBoxValueStatus.SpecifiedValue, EditBoxValueStatus.ReadOnlyCalculatedValue)
        FlarenetEditBoxWallThickness.ValueStatus = IIf(diameter = "-", EditBoxValueStatus.SpecifiedValue, EditBoxValueStatus.ReadOnlyCalculatedValue)
        Me.IsInternalDiameterReadonly = IIf(diameter = "-", False, True)
        Me.IsWallThicknessReadonly = IIf(diameter = "-", False, True)

        If diameter <> "-" Then
            Dim internalDiameter = GetInternalDiameter(diameter, schedule, usePipeClass, m)
            Me.FlarenetEditBoxInternalDiameter.Value = internalDiameter

            Dim wallThickness = GetWallThickness(diameter, schedule, usePipeClass, m)
            Me.FlarenetEditBoxWallThickness.Value = wallThickness
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the shared defaults for the new material, then loads that material's default
    ''' roughness and thermal conductivity from preferences into the boxes, then reruns the diameter
    ''' cascade.
    ''' </summary>
    Private Sub FlarenetEditBoxMaterial_ComboBoxSelectionChanged(sender As Object, e As EventArgs) Handles FlarenetEditBoxMaterial.ValueChanged

        Me.MaterialSelectedChanged()

        If [Enum].Parse(GetType(FlarenetFramework.Common.en_Material), FlarenetEditBoxMaterial.Value) = FlarenetFramework.Common.en_Material.CarbonSteel Then
            FlarenetEditBoxRoughness.Value = ProcessValue(FlarenetFramework.FlarenetApplication.Instance.GetPreferences().DefaultCsRoughness.Value, FlarenetEditBoxRoughness.PropertyName)
            FlarenetEditBoxThermalConductivity.Value = ProcessValue(FlarenetFramework.FlarenetApplication.Instance.GetPreferences().DefaultCsThermalConductivity, FlarenetEditBoxThermalConductivity.PropertyName)
        Else
            FlarenetEditBoxRoughness.Value = ProcessValue(FlarenetFramework.FlarenetApplication.Instance.GetPreferences().DefaultSsRoughness.Value, FlarenetEditBoxRoughness.PropertyName)
            FlarenetEditBoxThermalConductivity.Value = ProcessValue(FlarenetFramework.FlarenetApplication.Instance.GetPreferences().DefaultSsThermalConductivity, FlarenetEditBoxThermalConductivity.PropertyName)
        End If
        ResetAllDiameterInfos()
    End Sub

    ''' <summary>
    ''' Switching class usage changes which nominal list applies, so the full cascade runs.
    ''' </summary>
    Private Sub FlarenetEditBoxUsePipeClass_ComboBoxSelectionChanged(sender As Object, e As EventArgs) Handles FlarenetEditBoxUsePipeClass.ValueChanged
        Me.ResetAllDiameterInfos()
    End Sub

#Region "INotifyPropertyChanged interface implementation"


    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The names passed in are literal strings that must match the property names exactly; renaming
    ''' a property means updating its string.
    ''' </summary>
    Private Sub NotifyPropertychanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(name))
    End Sub
#End Region

    ''' <summary>
    ''' One handler serves all four connection boxes. Passing sender tells the base which box
    ''' changed, and the two Nothing slots match the two unused slots given at initialization.
    ''' </summary>
    Private Sub FlarenetEditBoxUpstreamNode_ComboBoxSelectionChanged(sender As Object, e As EventArgs) Handles FlarenetEditBoxUpstreamNode.ValueChanged, FlarenetEditBoxUpstreamNodeAt.ValueChanged, FlarenetEditBoxDownstreamNode.ValueChanged, FlarenetEditBoxDownstreamNodeAt.ValueChanged
        Me.FlarenetEditBoxConnectionComboBoxSelectionChanged(sender, Me.FlarenetEditBoxUpstreamNode, Me.FlarenetEditBoxUpstreamNodeAt, Me.FlarenetEditBoxDownstreamNode, Me.FlarenetEditBoxDownstreamNodeAt, Nothing, Nothing)
    End Sub

    ' Add Goes from up to down
    Public Shared ReadOnly AddCommand As New RoutedUICommand
    ''' <summary>
    ''' Adds every selected database fitting to the selected list. A fitting already in that list is
    ''' cloned for this pipe, so each entry is its own instance; a first-time add shares the
    ''' database list's object. The sums are then recomputed and shown.
    ''' </summary>
    Private Sub ExecutedAddCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)

        For Each fitting As FlarenetFramework.Fitting In UltraListViewFrom.SelectedItems
            Dim fittingnew As FlarenetFramework.Fitting
            If UltraListViewTo.Items.IndexOf(fitting) > -1 Then
                fittingnew = DirectCast(fitting.Clone(Me.m_UnitOperationObject), FlarenetFramework.Fitting)
            Else
                fittingnew = fitting
            End If

            Me.UltraListViewTo.Items.Add(fittingnew)
        Next
        Me.RefreshCalculatedFittingLoss()
        ApplyFittingLoss()
        FlarenetEditBoxFittingsLossOffset.IsReadOnly = False
        FlarenetEditBoxFittingsLossMultiply.IsReadOnly = False

        ' The status is set after ApplyFittingLoss writes the values, so it overrides any
        ' SpecifiedValue set by the value-change handlers during those writes.
        FlarenetEditBoxFittingsLossOffset.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxFittingsLossMultiply.ValueStatus = EditBoxValueStatus.CalculatedValue

        ' Every call in this file passes False, which marks FittingLoss as valid.
        DirtyFittings(False)
    End Sub

    Private Sub CanExecuteAddCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.UltraListViewFrom.SelectedItems.Count >= 1
    End Sub

    ' Delete Goes from up to down
    Public Shared ReadOnly DeleteCommand As New RoutedUICommand
    ''' <summary>
    ''' Removes the selected fittings from the selected list. When the list ends up empty, the
    ''' offset and multiplier become user-specified again and the stored sums return to 0.
    ''' </summary>
    Private Sub ExecutedDeleteCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' BeginInit and EndInit wrap the removals so the list view treats them as one batch.
        Me.UltraListViewTo.BeginInit()
        ' ToList copies the selection first, so removing items does not alter the collection being
        ' enumerated.
        For Each fitting As FlarenetFramework.Fitting In Me.UltraListViewTo.SelectedItems.OfType(Of FlarenetFramework.Fitting)().ToList()
            Dim index As Integer = Me.UltraListViewTo.Items.IndexOf(fitting)
            Me.UltraListViewTo.Items.RemoveAt(index)
        Next
        Me.UltraListViewTo.EndInit()
        Me.RefreshCalculatedFittingLoss()
        ApplyFittingLoss()
        FlarenetEditBoxFittingsLossOffset.IsReadOnly = False
        FlarenetEditBoxFittingsLossMultiply.IsReadOnly = False

        FlarenetEditBoxFittingsLossOffset.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxFittingsLossMultiply.ValueStatus = EditBoxValueStatus.CalculatedValue

        ' Only an emptied list reverts to SpecifiedValue. Clear, by contrast, leaves the boxes at
        ' CalculatedValue with zero sums.
        If Me.UltraListViewTo.Items.Count = 0 Then
            FlarenetEditBoxFittingsLossOffset.IsReadOnly = False
            FlarenetEditBoxFittingsLossMultiply.IsReadOnly = False
            FlarenetEditBoxFittingsLossOffset.ValueStatus = EditBoxValueStatus.SpecifiedValue
            FlarenetEditBoxFittingsLossMultiply.ValueStatus = EditBoxValueStatus.SpecifiedValue
            Me.fittingLossOffset = 0
            Me.fittingLossMultipler = 0
        End If

        DirtyFittings(False)
    End Sub

    Private Sub CanExecuteDeleteCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = Me.UltraListViewTo.SelectedItems.Count >= 1
    End Sub

    ' Clear Goes from up to down
    Public Shared ReadOnly ClearCommand As New RoutedUICommand
    ''' <summary>
    ''' Empties the selected list. Recomputing then yields sums of 0, which are written into both
    ''' loss boxes.
    ''' </summary>
    Private Sub ExecutedClearCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Me.UltraListViewTo.Items.Clear()
        Me.RefreshCalculatedFittingLoss()
        ApplyFittingLoss()
        FlarenetEditBoxFittingsLossOffset.IsReadOnly = False
        FlarenetEditBoxFittingsLossMultiply.IsReadOnly = False
        FlarenetEditBoxFittingsLossOffset.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxFittingsLossMultiply.ValueStatus = EditBoxValueStatus.CalculatedValue
        DirtyFittings(False)
    End Sub

    Private Sub CanExecuteClearCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' Clear is available only while at least one fitting is selected into the list.
        e.CanExecute = Me.UltraListViewTo.Items.Count > 0
    End Sub

    ''' <summary>
    ''' Double-clicking goes through the command, so the same CanExecute check and handler apply as
    ''' for the Add button.
    ''' </summary>
    Private Sub UltraListViewFrom_DoubleClick(sender As Object, e As EventArgs) Handles UltraListViewFrom.MouseDoubleClick
        If AddCommand.CanExecute(Nothing, Me.UltraButtonAdd) Then
            AddCommand.Execute(Nothing, Me.UltraButtonAdd)
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking the selected list deletes through the Delete command, with the button as
    ''' target.
    ''' </summary>
    Private Sub UltraListViewTo_DoubleClick(sender As Object, e As EventArgs) Handles UltraListViewTo.MouseDoubleClick
        If DeleteCommand.CanExecute(Nothing, Me.UltraButtonDelete) Then
            DeleteCommand.Execute(Nothing, Me.UltraButtonDelete)
        End If
    End Sub

    ''' <summary>
    ''' Stores the dirty flag and reports FittingLoss as valid exactly when the fittings are not
    ''' dirty.
    ''' </summary>
    Private Sub DirtyFittings(ByVal isDirty As Boolean)
        Me.isFittingsDirty = isDirty
        If isDirty Then
            Dim dse As New System.Windows.Media.Effects.DropShadowEffect
            dse.Color = Windows.Media.Colors.Red
            dse.ShadowDepth = 0
            dse.BlurRadius = 10
        End If
        MarkPropertyAsValid("FittingLoss", Not isFittingsDirty)
    End Sub

    ''' <summary>
    ''' Shows the pipe's stored fittings in the selected list. Existing fittings lock the offset and
    ''' multiplier as calculated; no fittings leaves them user-specified.
    ''' </summary>
    Private Sub InitExistingFittings()
        Dim p As FlarenetFramework.Pipe = Me.m_UnitOperationObject

        Me.UltraListViewTo.Items.Clear()
        For Each fitting As FlarenetFramework.Fitting In p.Fittings
            Me.UltraListViewTo.Items.Add(fitting)
        Next
        ' Only the sums are refreshed here, not written into the boxes, so the offset and
        ' multiplier boxes keep the values loaded by the base initialization.
        RefreshCalculatedFittingLoss()

        If p.Fittings.Count > 0 Then
            FlarenetEditBoxFittingsLossOffset.IsReadOnly = True
            FlarenetEditBoxFittingsLossMultiply.IsReadOnly = True
            FlarenetEditBoxFittingsLossOffset.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
            FlarenetEditBoxFittingsLossMultiply.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            FlarenetEditBoxFittingsLossOffset.IsReadOnly = False
            FlarenetEditBoxFittingsLossMultiply.IsReadOnly = False
            FlarenetEditBoxFittingsLossOffset.ValueStatus = EditBoxValueStatus.SpecifiedValue
            FlarenetEditBoxFittingsLossMultiply.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
    End Sub

    ''' <summary>
    ''' Totals the list's offsets and multipliers. For example, fittings with offsets 0.5 and 0.3
    ''' and multipliers 10 and 20 give 0.8 and 30.
    ''' </summary>
    Private Sub RefreshCalculatedFittingLoss()
        Me.fittingLossOffset = 0
        Me.fittingLossMultipler = 0

        For Each fitiing As FlarenetFramework.Fitting In Me.UltraListViewTo.Items
            Me.fittingLossOffset += fitiing.KOffset
            Me.fittingLossMultipler += fitiing.KMultipler
        Next

        ' This text uses the boxes' current values, not the new sums; callers that follow with
        ' ApplyFittingLoss overwrite it with the sums.
        Me.FlarenetEditBoxFittingsLoss.Value = String.Format("{0} + {1} Ft", FlarenetEditBoxFittingsLossOffset.Value, FlarenetEditBoxFittingsLossMultiply.Value)
    End Sub

    ''' <summary>
    ''' Formats both sums with the Pipe format strings in the current culture, writes them into the
    ''' offset and multiplier boxes and builds the combined text, for example "0.8 + 30 Ft".
    ''' </summary>
    Private Sub ApplyFittingLoss()

        Dim offsetText As String = Me.fittingLossOffset.ToString(XmlUtility.GetFormat("Pipe", "FittingsLossOffset"), System.Globalization.CultureInfo.CurrentCulture)
        Dim multiplierText As String = Me.fittingLossMultipler.ToString(XmlUtility.GetFormat("Pipe", "FittingsLossMultiply"), System.Globalization.CultureInfo.CurrentCulture)

        Me.FlarenetEditBoxFittingsLossOffset.Value = offsetText
        Me.FlarenetEditBoxFittingsLossMultiply.Value = multiplierText

        Me.FlarenetEditBoxFittingsLoss.Value = String.Format("{0} + {1} Ft", offsetText, multiplierText)
    End Sub

    ''' <summary>
    ''' Builds the overall and end summary tables from the pipe's result. Without a result, neither
    ''' grid receives a data source. Row order follows the two property-name lists, and the
    ''' colouring handlers depend on that order.
    ''' </summary>
    Private Sub InitialGridSummary()
        Dim p As FlarenetFramework.Pipe = Me.m_UnitOperationObject
        Dim res As FlarenetFramework.Result = p.ResObj
        Dim solver As FlarenetFramework.Solver = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.CurrentSolver
        Dim columnHeaderMapping As New List(Of String)

        columnHeaderMapping.Add("Property")
        columnHeaderMapping.Add("Value")

        Dim overallDataTable As New DataTable

        For Each title As String In columnHeaderMapping
            overallDataTable.Columns.Add(title, GetType(String))
        Next

        Dim endSummaryDataTable As New DataTable

        columnHeaderMapping.Clear()

        columnHeaderMapping.Add("Property")
        columnHeaderMapping.Add("Upstream")
        columnHeaderMapping.Add("Downstream")

        For Each title As String In columnHeaderMapping
            endSummaryDataTable.Columns.Add(title, GetType(String))
        Next

        If res IsNot Nothing Then
            Dim resultType = GetType(FlarenetFramework.Result)
            For Each propertyName In OveralPropertyDisplayNameList()
                Dim overallRow = overallDataTable.NewRow()
                If propertyName.Equals("CalculationBasis") Then
                    overallRow(0) = "Calculation Basis"
                    ' The pseudo-row shows "Rated flow" only when the solver rates tail-pipe flow
                    ' and this pipe is a tail pipe; otherwise it shows "Mass flow".
                    If solver.RatedFlowTailPipe AndAlso p.Tailpipe = FlarenetFramework.Common.en_YesNo.Yes Then
                        overallRow(1) = "Rated flow"
                    Else
                        overallRow(1) = "Mass flow"
                    End If

                    overallDataTable.Rows.Add(overallRow)

                Else
                    overallRow(0) = FlarenetEditBox.GetPropertyWithUnits(propertyName, res)
                    Dim properInfo As Reflection.PropertyInfo = resultType.GetProperty(propertyName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                    ' Other overall rows show the calculated-stage value of the named result
                    ' property.
                    overallRow(1) = FlarenetEditBox.ProcessValue(res.GetPropertyValue(propertyName, BaseObject.StageType.Calculated))

                    overallDataTable.Rows.Add(overallRow)
                End If
            Next

            For Each propertyName In EndPropertyDisplayNameList()
                Dim endSummaryRow = endSummaryDataTable.NewRow()
                endSummaryRow(0) = FlarenetEditBox.GetPropertyWithUnits(propertyName, res)

                Dim properInfo As Reflection.PropertyInfo = resultType.GetProperty(propertyName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                ' End properties are indexed. Index 0 fills the upstream column and index 1 fills
                ' the downstream column.
                endSummaryRow(1) = FlarenetEditBox.ProcessValue(res.FormatValue(propertyName, properInfo.GetValue(res, {0})))
                endSummaryRow(2) = FlarenetEditBox.ProcessValue(res.FormatValue(propertyName, properInfo.GetValue(res, {1})))

                endSummaryDataTable.Rows.Add(endSummaryRow)
            Next

            Me.UltraGridOverallSummary.DataSource = overallDataTable.Rows
            CustomizeGrid(Me.UltraGridOverallSummary)
            Me.UltraGridEndSummary.DataSource = endSummaryDataTable.Rows
            CustomizeGrid(Me.UltraGridEndSummary)

        End If
    End Sub

    ''' <summary>
    ''' The order fixes the overall grid rows: Noise at position 6 is what the overall colouring
    ''' handler checks, so inserting a name earlier shifts that check.
    ''' </summary>
    Private Function OveralPropertyDisplayNameList() As List(Of String)
        Dim overallSummaryPropertyName As New List(Of String)

        overallSummaryPropertyName.Add("MassFlow")
        overallSummaryPropertyName.Add("RatedFlow")
        ' The route is introduced make ratedflow and massflow inputs based on data entry preferences
        overallSummaryPropertyName.Add("CalculationBasis") 'the is not real property, but I let it as a place holder
        overallSummaryPropertyName.Add("MolarFlow")
        overallSummaryPropertyName.Add("dP")
        overallSummaryPropertyName.Add("TotalPresDrop")
        overallSummaryPropertyName.Add("Noise")
        overallSummaryPropertyName.Add("FrictionFactor")
        overallSummaryPropertyName.Add("Reynolds")
        overallSummaryPropertyName.Add("EquivlengthForPipeSummary")
        overallSummaryPropertyName.Add("Duty")
        overallSummaryPropertyName.Add("WallTemperature")
        overallSummaryPropertyName.Add("ExtTemperature")
        overallSummaryPropertyName.Add("HtcOverall")
        overallSummaryPropertyName.Add("HtcConvExternal")
        overallSummaryPropertyName.Add("HtcRadExt")
        overallSummaryPropertyName.Add("HtcInternal")

        Return overallSummaryPropertyName
    End Function

    ''' <summary>
    ''' The order fixes the end grid rows: Temperature 2, Velocity 3, MachNo 4, RhoV2 5, FlowRegime
    ''' 7 and SPL 8 are the indexes the end colouring handler tests.
    ''' </summary>
    Private Function EndPropertyDisplayNameList() As List(Of String)
        Dim endSummaryPropertyName As New List(Of String)

        endSummaryPropertyName.Add("PresProp")
        endSummaryPropertyName.Add("PresTotal")
        endSummaryPropertyName.Add("Temperature")
        endSummaryPropertyName.Add("Velocity")
        endSummaryPropertyName.Add("MachNo")
        endSummaryPropertyName.Add("RhoV2")
        endSummaryPropertyName.Add("Energy")
        endSummaryPropertyName.Add("FlowRegime")
        endSummaryPropertyName.Add("SPL")
        Return endSummaryPropertyName
    End Function

    Private Sub UltraGridOverallSummary_InitializeCellValuePresenter(sender As Object, e As Infragistics.Windows.DataPresenter.Events.InitializeCellValuePresenterEventArgs) Handles UltraGridOverallSummary.InitializeCellValuePresenter
        ' DBNull cells are left alone. The Value column of the Noise row turns red when the result
        ' flags a noise problem.
        If Not (TypeOf e.CellValuePresenter.Value Is System.DBNull) Then

            Dim p As FlarenetFramework.Pipe = Me.m_UnitOperationObject
            Dim setProbToRedText As Boolean = False
            Dim currentScenario As String = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.CurrentScenario

            ' result is Noise
            If e.CellValuePresenter.Field.Index = 1 AndAlso e.CellValuePresenter.Record.Index = 6 Then
                setProbToRedText = p.ResObj.ProbNoise
            End If

            If setProbToRedText Then
                e.CellValuePresenter.Foreground = Brushes.Red
            End If
        End If

    End Sub

    ''' <summary>
    ''' Colours the upstream and downstream cells by record index. Field index 1 or 2 minus 1 gives
    ''' the result array index 0 or 1.
    ''' </summary>
    Private Sub UltraGridEndSummary_InitializeCellValuePresenter(sender As Object, e As Infragistics.Windows.DataPresenter.Events.InitializeCellValuePresenterEventArgs) Handles UltraGridEndSummary.InitializeCellValuePresenter
        If Not (TypeOf e.CellValuePresenter.Value Is System.DBNull) Then

            Dim p As FlarenetFramework.Pipe = Me.m_UnitOperationObject
            Dim setProbToRedText As Boolean = False
            Dim setProbToOrangeText As Boolean = False
            Dim currentScenario As String = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.CurrentScenario

            If e.CellValuePresenter.Field.Index = 1 OrElse e.CellValuePresenter.Field.Index = 2 Then

                If e.CellValuePresenter.Record.Index = 2 Then
                    ' result is Temp and record is valid if VapFrac != 1 and VapFrac != 0
                    setProbToRedText = p.ResObj.ProbTemp(e.CellValuePresenter.Field.Index - 1)

                ElseIf e.CellValuePresenter.Record.Index = 3 Then
                    ' result is gas velocity and record is invalid if NoV exists and NoL exists
                    setProbToRedText = IIf(p.ResObj.ProbVelVap(e.CellValuePresenter.Field.Index - 1) OrElse p.ResObj.ProbVelLiq(e.CellValuePresenter.Field.Index - 1), True, False)

                ElseIf e.CellValuePresenter.Record.Index = 4 Then ' result is Mach No and record is invalid if NoV exists
                    ' Mach number turns red if the end is choked or its Mach number is flagged.
                    setProbToRedText = IIf(p.ResObj.ProbChoked(e.CellValuePresenter.Field.Index - 1) OrElse p.ResObj.ProbMachNo(e.CellValuePresenter.Field.Index - 1), True, False)

                ElseIf e.CellValuePresenter.Record.Index = 5 Then ' result is RhoV2 and record is invalid if NoV exists
                    setProbToRedText = p.ResObj.ProbRhoV2(e.CellValuePresenter.Field.Index - 1)

                ElseIf e.CellValuePresenter.Record.Index = 7 Then
                    ' FlowRegime turns red from the single slug flag, the same for both ends.
                    setProbToRedText = p.ResObj.ProbSlugs
                ElseIf e.CellValuePresenter.Record.Index = 8 Then
                    ' SPL turns red for any AIV screening result other than NoScreening and
                    ' NoScreeningScenario4. Scenario 4 turns orange instead, and NoScreening stays
                    ' uncoloured.
                    setProbToRedText = ((p.ResObj.ProbAIV <> FlarenetFramework.Common.en_ScreeningResult.NoScreening) AndAlso (p.ResObj.ProbAIV <> FlarenetFramework.Common.en_ScreeningResult.NoScreeningScenario4))
                    setProbToOrangeText = ((Not setProbToRedText) AndAlso p.ResObj.ProbAIV = FlarenetFramework.Common.en_ScreeningResult.NoScreeningScenario4)
                End If
            End If

            If setProbToRedText = True Then
                e.CellValuePresenter.Foreground = Brushes.Red
            ElseIf setProbToOrangeText = True Then
                e.CellValuePresenter.Foreground = Brushes.Orange
            End If
        End If
    End Sub

#Region "Customize Material defaul infor "
    ''' <summary>
    ''' Does the same default generation as GeneratePartDefaultValue, but keyed to the material
    ''' currently shown in the edit box instead of the stored pipe material.
    ''' </summary>
    Private Sub MaterialSelectedChanged()
        Dim _preference As FlarenetFramework.Preference = FlarenetFramework.FlarenetApplication.Instance.GetPreferences()

        If Me.FlarenetEditBoxMaterial.Value = FlarenetFramework.Common.en_Material.CarbonSteel Then
            FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("Roughness") = _preference.DefaultCsRoughness.ToString()
            FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("ThermalConductivity") = _preference.DefaultCsThermalConductivity.ToString()
        Else
            FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("Roughness") = _preference.DefaultSsRoughness.ToString()
            FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("ThermalConductivity") = _preference.DefaultSsThermalConductivity.ToString()
        End If
        If (_preference.DefaultUseClass = FlarenetFramework.Common.en_YesNo.No) Then
            FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("UsePipeClass") = FlarenetFramework.Common.en_YesNo.No.ToString()
            ' Filters by the box's material, so defaults follow the user's unsaved material
            ' choice.
            Dim sizeList = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.FindAll(Function(p As FlarenetFramework.PipeSizeInfo) (p IsNot Nothing) AndAlso p.Material = FlarenetEditBoxMaterial.Value)
            Dim size = "12 inch"
            Dim Schedule = If(FlarenetEditBoxMaterial.Value = FlarenetFramework.Common.en_Material.CarbonSteel, "40", "40S")
            Dim defaultSizeInfor = sizeList.Find(Function(p As FlarenetFramework.PipeSizeInfo) (p.Nominal = size) And p.Schedule = Schedule)
            If defaultSizeInfor Is Nothing Then
                defaultSizeInfor = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.Find(Function(p As FlarenetFramework.PipeSizeInfo) (p IsNot Nothing) AndAlso p.Material = FlarenetEditBoxMaterial.Value)
            End If

            If defaultSizeInfor IsNot Nothing Then
                FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("NominalDiameter") = defaultSizeInfor.Nominal.ToString()
                FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("Schedule") = defaultSizeInfor.Schedule.ToString()
            End If
        Else
            FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("UsePipeClass") = FlarenetFramework.Common.en_YesNo.Yes.ToString()

            Dim allPipeSizeInfo = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList.Values
            Dim rightPipeSizeInfo = (From p In allPipeSizeInfo Where p IsNot Nothing Where p.Material = FlarenetEditBoxMaterial.Value)

            Dim defaultSizeInfo = (From p In rightPipeSizeInfo Order By p.Nominal).FirstOrDefault()

            If defaultSizeInfo IsNot Nothing Then
                FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("NominalDiameter") = defaultSizeInfo.Nominal.ToString()
                FlarenetFramework.DefaultValue.DefaultValueDictionary("Pipe")("Schedule") = defaultSizeInfo.Schedule.ToString()
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' While the box is editable, any change marks the multiplier as user-specified.
    ''' </summary>
    Private Sub FlarenetEditBoxFittingsLossMultiply_ValueChanged(sender As Object, e As RoutedEventArgs)
        If FlarenetEditBoxFittingsLossMultiply.IsReadOnly = False Then
            FlarenetEditBoxFittingsLossMultiply.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
    End Sub

    ''' <summary>
    ''' While the box is editable, any change marks the offset as user-specified.
    ''' </summary>
    Private Sub FlarenetEditBoxFittingsLossOffset_ValueChanged(sender As Object, e As RoutedEventArgs)
        If FlarenetEditBoxFittingsLossOffset.IsReadOnly = False Then
            FlarenetEditBoxFittingsLossOffset.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
    End Sub

    Private Sub CheckEnableofAIVParemeters(sender As Object, e As RoutedEventArgs)
        InitAIVParemeters()
    End Sub

    ''' <summary>
    ''' The connection group is enabled only when point of failure is on and the solver uses
    ''' multiple-AIV screening. Flag is True only at window setup, when the stored branch nominal is
    ''' loaded and the selection box is enabled from the branch connection box.
    ''' </summary>
    Private Sub InitAIVParemeters(Optional ByVal Flag As Object = False)
        Dim p As FlarenetFramework.Pipe = Me.m_UnitOperationObject
        Dim res As FlarenetFramework.Result = p.ResObj

        If FlarenetEditBoxHasPointoffailure.Value = True And FlarenetFramework.FlarenetApplication.Instance.GetSolver().AIVScreeningSelection = FlarenetFramework.Common.en_AIVScreeningSelection.MultipleAIV Then

            CoonectionSelectionGroup.IsEnabled = True

        Else
            CoonectionSelectionGroup.IsEnabled = False
        End If

        If Flag Then
            FlarenetEditBoxBranchConnectionSelectionItems.Value = p.AIVBranchNominalDiameter

            FlarenetEditBoxBranchConnectionSelectionItems.IsEnabled = Me.FlarenetEditBoxBranchConnection.Value

        End If
    End Sub
    Private Sub CheckEnableofOverrideStdAttenuation(sender As Object, e As RoutedEventArgs)
        InitCustomAIVAttenuation()
    End Sub

    ''' <summary>
    ''' At setup, Flag True loads the stored override setting; every call then enables the custom
    ''' attenuation box from the override value.
    ''' </summary>
    Private Sub InitCustomAIVAttenuation(Optional ByVal Flag As Object = False)
        Dim p As FlarenetFramework.Pipe = Me.m_UnitOperationObject

        If Flag Then
            FlarenetEditBoxOverrideStdAttenuation.Value = p.OverrideStdAttenuation
        End If

        FlarenetEditBoxCustomAIVAttenuation.IsEnabled = FlarenetEditBoxOverrideStdAttenuation.Value

    End Sub

    Private Sub InitHTXEnabled()
        EnableHTX()
    End Sub

    Private Sub CheckEnableOfHTX(sender As Object, e As RoutedEventArgs) Handles FlarenetEditBoxHorizontalPipes.ValueChanged, FlarenetEditBoxInclinedPipes.ValueChanged, FlarenetEditBoxVerticalPipes.ValueChanged
        EnableHTX()
    End Sub

    ''' <summary>
    ''' Heat transfer cannot be changed in multiple edit. Otherwise the pipe decides from the three
    ''' pressure-drop methods. A disallowed combination forces a Yes back to No before the box is
    ''' disabled.
    ''' </summary>
    Private Sub EnableHTX()
        If Me.IsMultipleEdit = True Then
            Me.FlarenetEditBoxHeatTransferEnabled.IsEnabled = False
            Exit Sub
        End If

        Dim horizPressMethod As FlarenetFramework.Common.en_HorizontalPressureMethod = Me.FlarenetEditBoxHorizontalPipes.Value
        Dim VertPressMethod As FlarenetFramework.Common.en_VerticalPressureMethod = Me.FlarenetEditBoxVerticalPipes.Value
        Dim InclPressMethod As FlarenetFramework.Common.en_InclinedPressureMethod = Me.FlarenetEditBoxInclinedPipes.Value

        Dim p As FlarenetFramework.Pipe = Me.m_UnitOperationObject
        Dim FlagHTX As Boolean = Not p.ShouldDisableHTX(horizPressMethod, VertPressMethod, InclPressMethod)

        If FlagHTX = False And Me.FlarenetEditBoxHeatTransferEnabled.Value = FlarenetFramework.Common.en_YesNo.Yes Then
            Me.FlarenetEditBoxHeatTransferEnabled.Value = FlarenetFramework.Common.en_YesNo.No
        End If

        Me.FlarenetEditBoxHeatTransferEnabled.IsEnabled = FlagHTX
    End Sub

    Private Sub FlarenetEditBoxBranchConnectionSelectionItemsValueChanged(sender As Object, e As RoutedEventArgs)
        UpdateAIVBranchDiameter()
    End Sub

    ''' <summary>
    ''' The branch diameter is written to the pipe at once, outside the OK save path.
    ''' </summary>
    Private Sub FlarenetEditBoxBranchConnectionValueChanged(sender As Object, e As RoutedEventArgs)
        FlarenetEditBoxBranchConnectionSelectionItems.IsEnabled = Me.FlarenetEditBoxBranchConnection.Value

        If Me.FlarenetEditBoxBranchConnection.Value Then
            UpdateAIVBranchDiameter()
        Else
            Dim p As FlarenetFramework.Pipe = Me.m_UnitOperationObject

            p.AIVBranchDiameter.Value = -32767
        End If

    End Sub

    ''' <summary>
    ''' Stores the chosen branch nominal on the pipe and derives its outer diameter from the first
    ''' size in the full table with that nominal, of any material. For example, internal diameter
    ''' 10.02 with thickness 0.365 gives 10.02 + 2 × 0.365 = 10.75. If no size matches, or either
    ''' value is -32767, the branch diameter is set to -32767.
    ''' </summary>
    Private Sub UpdateAIVBranchDiameter()
        Dim p As FlarenetFramework.Pipe = Me.m_UnitOperationObject

        p.AIVBranchNominalDiameter = FlarenetEditBoxBranchConnectionSelectionItems.Value

        ' Reads _AllPipeSizes, which LoadDiametersInfo assigns; before that call the field is
        ' Nothing.
        Dim pipeSize As FlarenetFramework.PipeSizeInfo = _AllPipeSizes.FirstOrDefault(Function(pi As FlarenetFramework.PipeSizeInfo) pi.Nominal = p.AIVBranchNominalDiameter)
        If pipeSize IsNot Nothing Then
            If pipeSize.InternalDiameter.Value <> -32767 AndAlso pipeSize.Thickness.Value <> -32767 Then
                p.AIVBranchDiameter.Value = pipeSize.InternalDiameter.Value + 2 * pipeSize.Thickness.Value
                Return
            End If
        End If

        p.AIVBranchDiameter.Value = -32767
    End Sub

    ''' <summary>
    ''' Orders nominal strings by the number before the first space, so "2 inch" sorts before "10
    ''' inch".
    ''' </summary>
    Private Class NominalComparer
        Implements IComparer(Of String)

        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements IComparer(Of String).Compare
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

        Private Function GetDoubleValue(ByVal s As String) As Double
            Dim value As Double
            If String.IsNullOrEmpty(s) Then
                value = Double.NegativeInfinity
            Else
                Dim parsed As Double
                ' Parsing allows a decimal point but no sign, thousands separator or fraction. "-"
                ' and "3/4 inch" therefore map to negative infinity and sort first, tied with one
                ' another.
                value = IIf(Double.TryParse(s.Split(" "c).FirstOrDefault(), Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, parsed), parsed, Double.NegativeInfinity)
            End If
            Return value
        End Function
    End Class
End Class
