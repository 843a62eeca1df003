' Edits a solver's calculation options: fitting roughness, vapor and liquid temperature limits,
' source outlet temperature methods, per-scenario calculate flags, default sizing methods and AIV
' screening settings with a user-editable curve. OnInitialized loads the solver's values into the
' controls and only then attaches handlers. The AIV curve points live in a working list that is
' turned into a DataTable for the grid after every add or delete, and read back from the grid
' after every record update. Screening and mixed-phase radio changes write to the solver at once.
' OK_Click validates and writes back the rest, raises UpdateCalculationModeEvent and closes.
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports BelneLia.Visualisation.Controls.Plot.Wpf
Imports FlarenetFramework
Imports Common = FlarenetFramework.Common

Imports FnetUtilities

Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events

''' <summary>
''' Calculation options
''' </summary>
Partial Public Class CalculationOptionsEditor
    Inherits FormBase

#Region "Variables"

    ''' <summary>
    ''' The object being edited. The screening and mixed-phase radio handlers write to it directly;
    ''' everything else is written in OK_Click.
    ''' </summary>
    Private _solver As Solver
    ''' <summary>
    ''' Set only when the application returns a non-empty scenario list. OK_Click matches grid rows
    ''' back to these scenarios by UID, and skips that step while this is Nothing.
    ''' </summary>
    Private _scenarios As IList(Of Scenario)

    ''' <summary>
    ''' Working copy of the custom AIV curve points. It is filled from the solver on load and
    ''' changed by the grid and the Add and Delete buttons. It reaches the solver only in OK_Click,
    ''' after the solver's points are cleared.
    ''' </summary>
    Dim TableItemsCollection As New List(Of Flarenetframework.AIVCurvePt)

#End Region

#Region "Events Handlers"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="CalculationOptionsEditor"/> class.
    ''' </summary>
    Sub New(solver As Solver)
        ' MyBase.New must be the first statement of a VB constructor, so the base class receives
        ' solver before the null check runs.
        MyBase.New(solver)
        'Initialialises the window
        If (solver Is Nothing) Then
            Throw New ArgumentNullException(FnetResources.ResourcesMessage.Message_Exception_Solver)
        End If

        Me._solver = solver

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Loading happens here rather than in the constructor. By now InitializeComponent has created
    ''' the named controls.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)

        InitializeControls()

        ' Yes selects pipe roughness; any other value selects fixed roughness.
        If Me._solver.UsePipeRoughnessForFitting = Common.en_YesNo.Yes Then
            pipeRoughness.IsChecked = True
        Else
            fixedRoughness.IsChecked = True
        End If
        ' The cs boxes hold the vapor-phase limits and the ss boxes the liquid-phase limits.
        ' OK_Click writes them back with the same mapping.
        Me.csMinTemp.Value = _solver.MinTemp(Common.en_Phase.F00_Vapor).Value
        Me.csMaxTemp.Value = _solver.MaxTemp(Common.en_Phase.F00_Vapor).Value
        Me.ssMinTemp.Value = _solver.MinTemp(Common.en_Phase.F01_Liquid).Value
        Me.ssMaxTemp.Value = _solver.MaxTemp(Common.en_Phase.F01_Liquid).Value

        InitializeSourcesOutletTemp()

        PopulateScenariosGrid()

        ' Called once here for the initial VLE value, and again from the VLE ValueChanged handler
        ' attached below.
        RepopulateEnthalpyEditBox()


        ' The list must be filled before InitializeAIV, because that method binds the grid from
        ' it.
        For Each cusPts In Me._solver.CustomAIVCurve.Points
            TableItemsCollection.Add(cusPts)
        Next

        InitializeDefaultSizingOptions()
        InitializeAIV()
        ' Subscribe for VLE value changed event to update Enthalpy combo box options.
        AddHandler vleEditBox.ValueChanged, Sub(ByVal args As Object, ByVal eventArgs As RoutedEventArgs) RepopulateEnthalpyEditBox()
        ' Handlers are attached only after all initial values are set. For example, the screening
        ' radios checked by InitializeAIV do not run ScreeningMethod_ValueChanged.
        AddHandler pipeRoughness.Click, New RoutedEventHandler(AddressOf OnPipeRoughnessClick)
        AddHandler fixedRoughness.Click, New RoutedEventHandler(AddressOf OnPipeFixedRoughnessClick)
        AddHandler CheckBox_Calculate.ValueChanged, New RoutedEventHandler(AddressOf CheckBox_Calculate_ValueChanged)
        AddHandler Btn_Add.Click, New RoutedEventHandler(AddressOf Btn_Add_Click)
        AddHandler Btn_Delete.Click, New RoutedEventHandler(AddressOf Btn_Delete_Click)
        'Handles screening Method Radio button event.
        AddHandler Radio_PublishedCure.Checked, New RoutedEventHandler(AddressOf ScreeningMethod_ValueChanged)
        AddHandler Radio_EnergyInstituteGuidelines2e.Checked, New RoutedEventHandler(AddressOf ScreeningMethod_ValueChanged)
        AddHandler Radio_CurveUser.Checked, New RoutedEventHandler(AddressOf ScreeningMethod_ValueChanged)
        AddHandler Radio_FixedAPI.Checked, New RoutedEventHandler(AddressOf ScreeningMethod_ValueChanged)
        AddHandler Radio_FixedUser.Checked, New RoutedEventHandler(AddressOf ScreeningMethod_ValueChanged)

        ' Activating a record enables Delete. BindGrid_Curve disables it again after each rebind,
        ' so Delete always refers to a record chosen after the latest rebuild.
        AddHandler UltraGridCurve.RecordActivated, AddressOf UltraGridCurve_RecordActivated
        ' Any edited record causes the working list to be rebuilt from the grid rows.
        AddHandler UltraGridCurve.RecordUpdated, AddressOf UltraGridCurve_RecordUpdated
    End Sub
    Private Sub Btn_Delete_Click(sender As Object, e As RoutedEventArgs)
        OkButton.IsEnabled = True
        ' The grid is rebuilt from this list in list order, so the active record's data item index
        ' is also the list index, however the grid is sorted. Delete is only enabled once a record
        ' has been activated.
        TableItemsCollection.RemoveAt(CType(UltraGridCurve.ActiveRecord, DataRecord).DataItemIndex)
        BindGrid_Curve()
    End Sub
    Private Sub Btn_Add_Click(sender As Object, e As RoutedEventArgs)
        OkButton.IsEnabled = True
        ' A new point starts with D/t 100 and dB 155. The arguments follow the same order as the
        ' grid columns, matching how UltraGridCurve_RecordUpdated builds points.
        Dim newCurvePt As Flarenetframework.AIVCurvePt = New Flarenetframework.AIVCurvePt(100, 155)
        TableItemsCollection.Add(newCurvePt)
        BindGrid_Curve()
    End Sub
    ''' <summary>
    ''' Both AIV groups follow the Calculate checkbox. The radios are set from the solver's enums,
    ''' and unrecognised values fall back to the first mixed-phase item and to FixedAPI.
    ''' </summary>
    Private Sub InitializeAIV()
        ' Calculation option of AIV
        Me.Group_ScreeningMethod.IsEnabled = CheckBox_Calculate.Value
        Select Case Me._solver.AIVMixedPhaseOption
            Case Common.en_AIVMixedPhaseOption.ReportOutletToSource
                SourceItemGroup_Item1.IsChecked = True
                Exit Select
            Case Common.en_AIVMixedPhaseOption.UseOverflowValues
                SourceItemGroup_Item2.IsChecked = True
                Exit Select
            Case Common.en_AIVMixedPhaseOption.OnlyConsiderVapor
                SourceItemGroup_Item3.IsChecked = True
                Exit Select
            Case Else
                Me.SourceItemGroup_Item1.IsChecked = True
                Exit Select
        End Select

        ' Calculation source of AIV
        Me.Group_Source.IsEnabled = CheckBox_Calculate.Value
        ' The screening radios have no Checked handlers yet, so InitOPtionStatus is called
        ' explicitly below to set the item panels.
        Select Case Me._solver.AIVScreeningSelection
            Case Common.en_AIVScreeningSelection.FixedAPI
                Me.Radio_FixedAPI.IsChecked = True
                Exit Select

            Case Common.en_AIVScreeningSelection.FixedUser
                Me.Radio_FixedUser.IsChecked = True
                Exit Select

            Case Common.en_AIVScreeningSelection.EnergyInstituteGuidelines2e
                Me.Radio_EnergyInstituteGuidelines2e.IsChecked = True
                Exit Select

            Case Common.en_AIVScreeningSelection.PublishedCure
                Me.Radio_PublishedCure.IsChecked = True
                Exit Select

            Case Common.en_AIVScreeningSelection.CurveUser
                Me.Radio_CurveUser.IsChecked = True
                Exit Select

            Case Else
                Me.Radio_FixedAPI.IsChecked = True
                Exit Select
        End Select
        ' Besides setting enable states, this writes the checked selection back to the solver. An
        ' unrecognised stored value therefore becomes FixedAPI on the solver.
        InitOPtionStatus()
        ' EnergyInstitute AIV Curve
        BindGrid_Curve()
    End Sub
    Private Sub CheckBox_Calculate_ValueChanged(sender As Object, e As RoutedEventArgs)
        Me.Group_ScreeningMethod.IsEnabled = CheckBox_Calculate.Value
        Me.Group_Source.IsEnabled = CheckBox_Calculate.Value
    End Sub
    ''' <summary>
    ''' Each point becomes a row of two string columns holding the InternalValue of its D/t and dB.
    ''' Rows are added in list order, which is what the Delete handler relies on.
    ''' </summary>
    Private Sub BindGrid_Curve()
        Dim HeaderList As New List(Of String)

        HeaderList.Add("D/t")
        HeaderList.Add("dB")

        ' Convert the collection to DataTable.
        Dim inputTable As DataTable = New DataTable()

        For Each colName As String In HeaderList
            inputTable.Columns.Add(colName, GetType(String))
        Next

        For Each CurvePts As Flarenetframework.AIVCurvePt In TableItemsCollection

            Dim newRowDR As DataRow = inputTable.NewRow()

            newRowDR(0) = (CurvePts.DiaOverThickness.InternalValue)
            newRowDR(1) = (CurvePts.SoundPowerLevel.InternalValue)

            inputTable.Rows.Add(newRowDR)
        Next

        ' The grid is bound to the Rows collection itself rather than a view. That is why
        ' UltraGridCurve_RecordUpdated can enumerate the DataSource as DataRow objects.
        UltraGridCurve.DataSource = inputTable.Rows


        CustomizeGrid(UltraGridCurve)
        ' No record is active after a rebind, so Delete waits for the next RecordActivated.
        Btn_Delete.IsEnabled = False

    End Sub

    Private Sub InitializeSourcesOutletTemp()
        ' Each combo is filled from its enum type first, so that assigning the solver's current
        ' value can select a matching item.
        FlarenetEditBox.PopulateCombo(Me.vleSourceOutletTempEditBox, GetType(Solver.en_OutletTempVLE))
        Me.vleSourceOutletTempEditBox.Value = Me._solver.VleSourceOutletTemp
        FlarenetEditBox.PopulateCombo(Me.enthalpySourceOutletTempEditBox, GetType(Solver.en_OutletTempEnthalpy))
        Me.enthalpySourceOutletTempEditBox.Value = Me._solver.EnthalpySourceOutletTemp
    End Sub

    ''' <summary>
    ''' Builds a GUID, Calculate and Scenario table from the application's scenarios and skips null
    ''' entries. With no scenarios the grid gets no data source and _scenarios stays Nothing.
    ''' </summary>
    Private Sub PopulateScenariosGrid()
        ' Convert the collection to DataTable.
        Dim data As DataTable = New DataTable()

        data.Columns.Add("GUID", GetType(Guid))
        data.Columns.Add("Calculate", GetType(Boolean))
        data.Columns.Add("Scenario", GetType(String))

        Dim scenarios As IList(Of Scenario) = FlarenetApplication.Instance.GetScenarios()
        If scenarios IsNot Nothing AndAlso scenarios.Count <> 0 Then

            For Each scen In scenarios
                If scen IsNot Nothing Then

                    Dim newRowDR As DataRow = data.NewRow()

                    newRowDR(0) = scen.UID
                    newRowDR(1) = scen.CalculateMe
                    newRowDR(2) = scen.Name

                    data.Rows.Add(newRowDR)
                End If
            Next

            ' The DefaultView is bound, so OK_Click enumerates DataRowView items and reads each
            ' underlying Row.
            Me.scenariosGrid.DataSource = data.DefaultView
            Me._scenarios = scenarios

        End If
        Return
    End Sub

    ''' <summary>
    ''' Any cell edit, such as toggling Calculate, enables OK.
    ''' </summary>
    Private Sub scenariosGrod_CellChanged(sender As Object, e As CellChangedEventArgs) Handles scenariosGrid.CellChanged
        OkButton.IsEnabled = True
    End Sub



#End Region


#Region "Methods"

    ''' <summary>
    ''' Handles the call of OK button click
    ''' </summary>
    ''' <param name="sender">Sender object</param>
    ''' <param name="e">Event arguments</param>
    ''' 
    Private Sub OK_Click(sender As Object, e As RoutedEventArgs)
        ' Messages accumulate in strError. The edit-box validation runs first, and the save,
        ' temperature checks and write-back run only if it produced no text.
        Dim strError As String = String.Empty
        strError.AppendLine(ValidateData(Me._solver, GetAllEditBoxes()))

        If String.IsNullOrEmpty(strError) Then
            strError.AppendLine(SaveValues())
            'Copy the custom AIV Curve to binding solvers AIV Curve
            Me._solver.CustomAIVCurve.Points.Clear()
            ' The curve is copied to the solver before the temperature checks. It is therefore
            ' already stored even when a temperature error keeps the window open.
            For Each AIvPt As Flarenetframework.AIVCurvePt In TableItemsCollection

                Me._solver.CustomAIVCurve.Points.Add(AIvPt)
            Next
            Dim d As Double

            ' Each temperature text must parse as a Double in the current culture.
            ' NumberStyles.Any also accepts thousands separators, currency symbols and exponents.
            ' A failure appends a "Caption = value" line.
            If Not Double.TryParse(csMinTemp.Value, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then
                GetErrorMessages(csMinTemp, strError)
            End If
            If Not Double.TryParse(csMaxTemp.Value, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then
                GetErrorMessages(csMaxTemp, strError)
            End If
            If Not Double.TryParse(ssMinTemp.Value, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then
                GetErrorMessages(ssMinTemp, strError)
            End If
            If Not Double.TryParse(ssMaxTemp.Value, NumberStyles.Any, CultureInfo.CurrentCulture, d) Then
                GetErrorMessages(ssMaxTemp, strError)
            End If
            If String.IsNullOrEmpty(strError) Then
                ' The values are assigned only after all four boxes have parsed, so no limit is
                ' written when any of them fails.
                Me._solver.MinTemp(Common.en_Phase.F00_Vapor).Value = csMinTemp.Value
                Me._solver.MaxTemp(Common.en_Phase.F00_Vapor).Value = csMaxTemp.Value
                Me._solver.MinTemp(Common.en_Phase.F01_Liquid).Value = ssMinTemp.Value
                Me._solver.MaxTemp(Common.en_Phase.F01_Liquid).Value = ssMaxTemp.Value


                ' IsChecked is a nullable Boolean, and VB treats Nothing as False here. If neither
                ' radio is checked, the solver's setting stays unchanged.
                If Me.pipeRoughness.IsChecked Then

                    Me._solver.UsePipeRoughnessForFitting = Common.en_YesNo.Yes
                ElseIf Me.fixedRoughness.IsChecked Then

                    Me._solver.UsePipeRoughnessForFitting = Common.en_YesNo.No
                End If

                ' Each grid row is matched to its scenario by UID, and the inner loop stops at the
                ' first match. Rows with no matching scenario are ignored.
                If Me._scenarios IsNot Nothing AndAlso Me._scenarios.Count > 0 Then


                    For Each drv As DataRowView In Me.scenariosGrid.DataSource
                        Dim dr As DataRow = drv.Row
                        For Each scen As Scenario In Me._scenarios

                            If scen.UID = CType(dr("GUID"), Guid) Then
                                scen.CalculateMe = CType(dr("Calculate"), Boolean)
                                Exit For
                            End If
                        Next
                    Next
                End If

                ' Raised before Close, so subscribers see the solver with all values already
                ' written.
                RaiseEvent UpdateCalculationModeEvent()


                Me.Close()
                Return
            Else
                MessageBox.Show(strError, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds one error line per box. For example, caption "&amp;Min Temp" with value "abc" gives
    ''' "Min Temp = abc", with the access-key ampersand removed. The line is appended to existing
    ''' text after a CRLF.
    ''' </summary>
    Private Sub GetErrorMessages(editBox As FlarenetEditBox, ByRef strError As String)
        Dim caption As String = editBox.Caption
        If caption.Contains("&") Then
            caption = caption.Replace("&", "")
        End If
        caption = caption & " = " & editBox.Value
        strError = IIf(String.IsNullOrEmpty(strError), caption, strError + vbCrLf + caption)

    End Sub

    ''' <summary>
    ''' Repopulate the Enthalpy edit box according to the selected VLE option.
    ''' </summary>
    Private Sub RepopulateEnthalpyEditBox()
        ' Check if VLE option is Ideal gas
        Dim vleOption As Integer = CType(System.Enum.ToObject(GetType(Solver.en_OptionsVLE), vleEditBox.Value), Integer)
        ' With Ideal Gas VLE, the enthalpy list is narrowed to the single Ideal Gas entry and that
        ' entry is selected. Any other VLE option restores the full enum list.
        If vleOption = Solver.en_OptionsVLE.IdealGas Then
            ' Populate a new list on Enthalpy edit Box with only the "Ideal gas" Option.
            Dim itemList As IList(Of TextValuePair) = New List(Of TextValuePair)()
            itemList.Add(New TextValuePair(FnetResources.Resources.Enum_IdealGas, Solver.en_OptionsEnthalpy.IdealGas))
            Me.enthalpyEditBox.DataSource = itemList
            Me.enthalpyEditBox.DisplayMember = "Text"
            Me.enthalpyEditBox.ValueMember = "Value"
            Me.enthalpyEditBox.Value = Solver.en_OptionsEnthalpy.IdealGas
        Else
            ' populate list back with full option.
            FlarenetEditBox.PopulateCombo(enthalpyEditBox, GetType(Solver.en_OptionsEnthalpy))
        End If

    End Sub

    ''' <summary>
    ''' Checking the Nodes box forces the TailPipe box on. Together with the handler below, this
    ''' keeps "nodes rated" from holding without "tail pipes rated".
    ''' </summary>
    Private Sub FlarenetEditBox_ValueChanged(sender As Object, e As RoutedEventArgs)
        ' Enforcing logical restrictions between TailPipes & Nodes as Rated Flows case checkbox 
        ' validation is not possible in-place
        If RatedFlowNodesCheckBox.Value Then RatedFlowTailPipeCheckBox.Value = True
    End Sub

    ''' <summary>
    ''' Clearing the TailPipe box clears the Nodes box, the reverse half of the same rule.
    ''' </summary>
    Private Sub RatedFlowTailPipeCheckBox_ValueChanged(sender As Object, e As RoutedEventArgs)
        ' Enforcing logical restrictions between TailPipes & Nodes as Rated Flows case checkbox 
        ' validation is not possible in-place
        If Not RatedFlowTailPipeCheckBox.Value Then RatedFlowNodesCheckBox.Value = False
    End Sub

    ''' <summary>
    ''' Clicking either roughness radio enables UltraButtonOK. The two handlers behave the same way.
    ''' </summary>
    Private Sub OnPipeRoughnessClick(sender As Object, e As RoutedEventArgs)
        If Not Me.UltraButtonOK.IsEnabled Then
            Me.UltraButtonOK.IsEnabled = True
        End If
    End Sub

    Private Sub OnPipeFixedRoughnessClick(sender As Object, e As RoutedEventArgs)
        If Not Me.UltraButtonOK.IsEnabled Then
            Me.UltraButtonOK.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' The flashing-fluid and two-phase combos are both filled from DefaultFlashingMethods.
    ''' </summary>
    Private Sub InitializeDefaultSizingOptions()

        GetDataSourceFromEnumList(defNonFlashingEditBox, _solver.DefaultLiquidMethods)
        GetDataSourceFromEnumList(Me.defFlashingFluidEditBox, _solver.DefaultFlashingMethods)
        GetDataSourceFromEnumList(Me.defTwoPhaseEditBox, _solver.DefaultFlashingMethods)

        GetDataSourceFromEnumList(Me.defSteamEditBox, _solver.DefaultSteamMethods)
        GetDataSourceFromEnumList(Me.defVaporEditBox, _solver.DefaultVaporMethods)

    End Sub

    ''' <summary>
    ''' Each rating method is shown as its EnumToString text and keeps the enum itself as its value.
    ''' </summary>
    Private Sub GetDataSourceFromEnumList(combo As FlarenetEditBox, itemList As List(Of Common.en_PSVRatingMethod))
        Dim dataSource As New List(Of TextValuePair)()
        For Each item As Common.en_PSVRatingMethod In itemList

            dataSource.Add(New TextValuePair(Common.EnumToString(item), item))
        Next

        combo.DataSource = dataSource
        combo.DisplayMember = "Text"
        combo.ValueMember = "Value"
    End Sub

    ''' <summary>
    ''' Called when any screening radio becomes checked. It updates panel states and the solver's
    ''' selection, then clears the validation mark on AIVScreeningSelection.
    ''' </summary>
    Private Sub ScreeningMethod_ValueChanged(sender As Object, e As RoutedEventArgs)

        InitOPtionStatus()
        MarkPropertyAsValid("AIVScreeningSelection", True)
    End Sub

    ''' <summary>
    ''' The curve table and its buttons are enabled only for CurveUser. The three item panels are
    ''' disabled first, and then only the one belonging to the checked radio is re-enabled. FixedAPI
    ''' and CurveUser have no item panel here. The first checked radio in this order decides the
    ''' solver's selection.
    ''' </summary>
    Private Sub InitOPtionStatus()
        ' Initializes the methods options status.
        Me.Grid_Button.IsEnabled = Me.Radio_CurveUser.IsChecked.Value
        Me.Grid_Table.IsEnabled = Me.Radio_CurveUser.IsChecked.Value

        Radio_EnergyInstituteGuidelines2e_Item.IsEnabled = False
        Me.Radio_FixedUser_Item.IsEnabled = False
        Me.Radio_PublishedCure_Item.IsEnabled = False

        If Me.Radio_FixedAPI.IsChecked Then
            Me._solver.AIVScreeningSelection = Common.en_AIVScreeningSelection.FixedAPI
        ElseIf Radio_FixedUser.IsChecked Then
            Me._solver.AIVScreeningSelection = Common.en_AIVScreeningSelection.FixedUser
            Me.Radio_FixedUser_Item.IsEnabled = True
        ElseIf Radio_PublishedCure.IsChecked Then
            Me._solver.AIVScreeningSelection = Common.en_AIVScreeningSelection.PublishedCure
            Me.Radio_PublishedCure_Item.IsEnabled = True

        ElseIf Radio_EnergyInstituteGuidelines2e.IsChecked Then
            Me._solver.AIVScreeningSelection = Common.en_AIVScreeningSelection.EnergyInstituteGuidelines2e
            Me.Radio_EnergyInstituteGuidelines2e_Item.IsEnabled = True

        ElseIf Me.Radio_CurveUser.IsChecked Then
            Me._solver.AIVScreeningSelection = Common.en_AIVScreeningSelection.CurveUser
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds the whole working list from the grid's DataRows in row order, which keeps list
    ''' indexes equal to data item indexes for Delete. The stored strings are passed to the
    ''' AIVCurvePt constructor as D/t then dB.
    ''' </summary>
    Private Sub UltraGridCurve_RecordUpdated(ByVal sender As Object, ByVal e As RecordUpdatedEventArgs)
        OkButton.IsEnabled = True

        TableItemsCollection.Clear()

        For Each dr As DataRow In UltraGridCurve.DataSource
            TableItemsCollection.Add(New Flarenetframework.AIVCurvePt(dr(0), dr(1)))
        Next

    End Sub


    Private Sub UltraGridCurve_RecordActivated(ByVal sender As Object, ByVal e As RecordActivatedEventArgs)
        Btn_Delete.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Maps the sender radio to a mixed-phase option on the solver. Items 1 and 3 clear the
    ''' validation mark on the vapor-fraction limit. Item 2 instead validates its percentage box
    ''' explicitly.
    ''' </summary>
    Private Sub SourceItemGroupCheckedchanged(sender As Object, e As RoutedEventArgs)
        ' Handle Item1, Item2, Item3 items selection change in order to update AIVMixedPhaseOption solver property accordingly.

        Dim selectedItem As RadioButton = CType(sender, RadioButton)
        If selectedItem Is SourceItemGroup_Item1 Then
            Me._solver.AIVMixedPhaseOption = Common.en_AIVMixedPhaseOption.ReportOutletToSource
            MarkPropertyAsValid("AIVVaporFractionLimit", True)
        ElseIf selectedItem Is SourceItemGroup_Item2 Then
            Me._solver.AIVMixedPhaseOption = Common.en_AIVMixedPhaseOption.UseOverflowValues
            'Validate as Item2's Gas Flowrate percentage edit box is disabled therefore there will be no default validation on focus loss
            MyBase.ValidateData(CType(Me.DataContext, BaseObject), Me.Radio_UseOverFlow_Item2)
        Else
            Me._solver.AIVMixedPhaseOption = Common.en_AIVMixedPhaseOption.OnlyConsiderVapor
            MarkPropertyAsValid("AIVVaporFractionLimit", True)
        End If
        ' The Item 2 stack panel is enabled only while Item 2 is checked.
        SourceItemGroup_Item2_stackpanel.IsEnabled = SourceItemGroup_Item2.IsChecked.Value
        MarkPropertyAsValid("AIVMixedPhaseOption", True)
    End Sub

#End Region

    ''' <summary>
    ''' Raised by OK_Click once every value has been written, just before the window closes.
    ''' </summary>
    Public Event UpdateCalculationModeEvent As UpdateCalculationModeEventEventHandler

    Public Delegate Sub UpdateCalculationModeEventEventHandler()
End Class
