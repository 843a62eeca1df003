' Drives the relief valve editor window. It colours flagged result cells red in the two summary
' grids, moves composition fractions between the composition grid's table and the valve's source
' data, and runs the Clone, Copy To, Normalise and OK buttons. It also recomputes relief
' conditions and rated flow when inputs change. SaveData is the main commit path: validate, write
' the composition (comparing it with the cloneSrc snapshot to decide whether the current scenario
' is dirty), save values, push an MAWP-based inlet pressure to other scenarios, then notify
' listeners. The handlers share m_UnitOperationObject (also reached as mReliefValve),
' m_totalFractions, cloneSrc and the composition grid's DataView, so LoadComposition must run
' after any change to the valve's source data for the grid to show it.
Imports System.Collections.Generic
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports FnetResources.Resources
Imports FlarenetFramework.Common
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows
Imports FlarenetFramework
Imports System.Windows.Media
Imports System.Windows.Input

Partial Public Class ReliefValveEditor
    Inherits FormEditorBase

#Region "Members"
    '--> Total of Constituents 
#End Region

    ''' <summary>
    ''' Builds a new seven-name list on every call. The names run in the same order as the record
    ''' indices that UltraGridEndSummary_InitializeCellValuePresenter tests (two pressures,
    ''' temperature, velocity, Mach, RhoV2, then SPL).
    ''' </summary>
    Private Function EndDownPropertyDisplayNameList() As List(Of String)
        Dim lstPropertyDisplayName As List(Of String)
        lstPropertyDisplayName = New List(Of String) From {"PresCalc",
                                                            "PresTotalCalc",
                                                            "TempCalc",
                                                            "VelCalc",
                                                            "MachNo",
                                                            "RhoV2Calc",
                                                            "SPLCalc"}
        Return lstPropertyDisplayName
    End Function

    ''' <summary>
    ''' Only the cell in field 1 of records 6 and 7 can turn red, and only when HasProblemDp is set.
    ''' Every other cell keeps the grid's default foreground. For example, record 6, field 1 with
    ''' HasProblemDp True is painted red, while record 5 is never checked.
    ''' </summary>
    Private Sub UltraGridOverallSummary_InitializeCellValuePresenter(sender As Object, e As Infragistics.Windows.DataPresenter.Events.InitializeCellValuePresenterEventArgs) Handles UltraGridOverallSummary.InitializeCellValuePresenter
        Dim UnitOp As SourceBase
        Dim bHasProblem As Boolean = False
        Dim currentScenario As Scenario
        ' display hasProblem cell as 'red' text
        If TypeOf e.CellValuePresenter.Value Is Global.System.DBNull Then 'This is to prevent error while changing the presentation
            Exit Sub
        End If
        ' The flag is read from the editor's unit operation, not from the grid row, so both
        ' delta-P rows reflect the same flag.
        UnitOp = m_UnitOperationObject
        currentScenario = FlareNetApplication.Instance.CurrentCase.CurrentScenario

        'PressureGroup
        If e.CellValuePresenter.Field.Index = 1 Then
            'deltaP
            If e.CellValuePresenter.Record.Index = 6 OrElse e.CellValuePresenter.Record.Index = 7 Then
                bHasProblem = UnitOp.SrcData.HasProblemDp
            End If
        End If

        If bHasProblem Then
            e.CellValuePresenter.Foreground = Brushes.Red
        End If
    End Sub

    ''' <summary>
    ''' Maps end-section rows in field 2 to problem flags. Records 0 and 1 use the pressure flag, 2
    ''' temperature, 3 velocity, 4 Mach or choke, and 5 RhoV2. Record 6 and higher, and any other
    ''' field, are never coloured. DBNull values leave the handler before the unit operation is
    ''' read.
    ''' </summary>
    Private Sub UltraGridEndSummary_InitializeCellValuePresenter(sender As Object, e As Infragistics.Windows.DataPresenter.Events.InitializeCellValuePresenterEventArgs) Handles UltraGridEndSummary.InitializeCellValuePresenter
        Dim UnitOp As SourceBase
        Dim bHasProblem As Boolean = False
        Dim currentScenario As Scenario
        ' display hasProblem cell as 'red' text
        If TypeOf e.CellValuePresenter.Value Is Global.System.DBNull Then 'This is to prevent error while changing the presentation
            Exit Sub
        End If
        UnitOp = m_UnitOperationObject
        currentScenario = FlareNetApplication.Instance.CurrentCase.CurrentScenario

        'EndSection
        If e.CellValuePresenter.Field.Index = 2 Then
            'Pressure
            If e.CellValuePresenter.Record.Index = 0 OrElse e.CellValuePresenter.Record.Index = 1 Then
                bHasProblem = UnitOp.SrcData.HasProblemPres
                'Temperature
            ElseIf e.CellValuePresenter.Record.Index = 2 Then
                bHasProblem = UnitOp.SrcData.HasProblemTemp
                'Velocity
            ElseIf e.CellValuePresenter.Record.Index = 3 Then
                bHasProblem = UnitOp.SrcData.HasProblemVel
                'Mach Number and Chocked Flow
            ElseIf e.CellValuePresenter.Record.Index = 4 Then
                ' IIf returns Object, which is converted back to Boolean here. The cell turns red
                ' when either the Mach flag or the choke flag is set.
                bHasProblem = IIf(UnitOp.SrcData.HasProblemMach Or UnitOp.SrcData.HasProblemChoke, True, False)
                'RhoV2
            ElseIf e.CellValuePresenter.Record.Index = 5 Then
                bHasProblem = UnitOp.SrcData.HasProblemRhoV2
            End If
        End If

        If bHasProblem Then
            e.CellValuePresenter.Foreground = Brushes.Red
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the composition grid from the valve's fractions. Row i receives component i's name
    ''' and fraction, so the table must already hold at least as many rows as there are components,
    ''' or Rows(i) throws. The totals dictionary is cleared first so a reload replaces entries
    ''' rather than adding a second set.
    ''' </summary>
    Private Sub LoadComposition()
        Dim dt As DataTable
        Dim cl As List(Of Component)
        Dim dr As DataRow
        Dim rslValve As ReliefValve
        dt = CType(UltraGridComposition.DataSource, DataView).Table
        cl = FlareNetApplication.Instance.GetComponents
        rslValve = CType(m_UnitOperationObject, ReliefValve)
        '--> Clear total fraction
        m_totalFractions.Clear()

        For i = 0 To cl.Count - 1
            dr = dt.Rows(i)
            dr(0) = cl.Item(i).Name
            ' Written as text in formatFraction using the current culture. UpdateComposition later
            ' reads this same column back by row index.
            dr(1) = rslValve.SrcData.Composition.Fraction(i).ToString(formatFraction, Globalization.CultureInfo.CurrentCulture)
            '--> Add total fraction
            m_totalFractions.Add(cl.Item(i).Name, rslValve.SrcData.Composition.Fraction(i))
        Next
        '--> update total fractions in value editor
        txtTotal.Value = GetTotalFraction.ToString(formatFraction, Globalization.CultureInfo.CurrentCulture.NumberFormat)
    End Sub

    ''' <summary>
    ''' Copies grid column 1 into the valve's fractions by row index, normalises, and refreshes
    ''' molecular weight. It then reports True when any normalised fraction differs from the
    ''' cloneSrc snapshot. Because the comparison runs after Normalise, the result reflects the
    ''' normalised array, not the raw grid entries. It ends by refreshing relief conditions and,
    ''' when the rated flow is calculated, the rated flow.
    ''' </summary>
    Private Function UpdateComposition() As Boolean
        Dim cl As List(Of Component)
        Dim valve As ReliefValve
        Dim dt As DataTable
        cl = FlareNetApplication.Instance.GetComponents
        valve = CType(m_UnitOperationObject, ReliefValve)
        dt = CType(UltraGridComposition.DataSource, DataView).Table
        Dim index As Integer

        ' Iterates table rows, not components. Row i is assumed to be component i, matching the
        ' order LoadComposition wrote.
        For i = 0 To dt.Rows.Count - 1
            ' A blank cell becomes 0.0 instead of being converted, so an empty entry removes that
            ' component before normalising.
            If String.IsNullOrEmpty(dt.Rows(i).Item(1).ToString) Then
                'safe unload code avoid crash
                valve.SrcData.Composition.Fraction(i) = 0.0
            Else
                valve.SrcData.Composition.Fraction(i) = dt.Rows(i).Item(1)
            End If
        Next
        valve.SrcData.Composition.Normalise()
        RefreshMolecularWeight()
        Dim bnewComp As Boolean = False
        ' Holds the valve's own basis so it can be restored after the comparison loop.
        Dim _basis As Common.en_Basis = valve.SrcData.Composition.Basis.Value
        ' Switch the valve to the snapshot's basis so both fraction arrays are compared in the
        ' same basis; the valve's own basis is put back after the loop below.
        If _basis <> cloneSrc.Composition.Basis.Value Then
            valve.SrcData.Composition.Basis.Value = cloneSrc.Composition.Basis.Value
        End If

        ' Indexes cloneSrc's array with the valve's length, so the snapshot must have at least as
        ' many elements. The loop stops at the first mismatch.
        For index = 0 To valve.SrcData.Composition.FractionArray.GetLength(0) - 1
            If valve.SrcData.Composition.FractionArray(index) <> cloneSrc.Composition.FractionArray(index) Then
                bnewComp = True
                Exit For
            End If
        Next

        ' Restored whether or not the basis was switched above.
        valve.SrcData.Composition.Basis.Value = _basis

        RefreshReliefCondition()
        ' The editor is reset after the flow is rated, so the rated flow is recalculated after a composition change.
        If Not FlarenetEditBoxRatedFlowAuto.Value Then
            RefreshRatedFlow()
        End If

        Return bnewComp
    End Function

    ''' <summary>
    ''' Lists every relief valve in the current case, with this valve passed in as the current item.
    ''' Choosing a different valve copies it over this one, reloads all edit boxes and the
    ''' composition grid, and commits immediately through SaveData. Choosing this valve itself
    ''' changes nothing.
    ''' </summary>
    Private Sub UltraButtonCloneFrom_Click() Handles UltraButtonCloneFrom.Click
        Dim psvArray As IEnumerable(Of FlarenetFramework.ReliefValve)

        psvArray = FlareNetApplication.Instance.CurrentCase.GetUnitOperations(Of ReliefValve)()
        Dim dlg As New CloneSourceFromDialog
        dlg.ShowInTaskbar = False
        dlg.Owner = Me
        dlg.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        dlg.SetItemsSource(psvArray, CType(m_UnitOperationObject, ReliefValve))

        ' ShowDialog returns a nullable Boolean, so a dismissed dialog (Nothing) is treated the
        ' same as False.
        If dlg.ShowDialog() = True Then
            Dim selectItem As SourceBase
            selectItem = dlg.SelectedItem
            If selectItem IsNot m_UnitOperationObject Then
                ' The reload calls below must follow the copy so the boxes and grid show the
                ' copied data before SaveData reads them back.
                m_UnitOperationObject.CopyFrom(selectItem, False)
                MyBase.LoadValues(False)
                LoadComposition()
                SaveData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' SaveData runs first so the current edits are in mReliefValve.SrcData before that data is
    ''' copied.
    ''' </summary>
    Private Sub UltraButtonCopyTo_Click() Handles UltraButtonCopyTo.Click
        SaveData()
        Dim scenArray As IList(Of Scenario) = FlareNetApplication.Instance.CurrentCase.GetScenarios()
        Dim dlg As New CopyToFormDialog
        dlg.ShowInTaskbar = False
        dlg.Owner = Me
        dlg.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        Dim currentScenario As Scenario = FlareNetApplication.Instance.CurrentCase.CurrentScenario
        dlg.SetItemsSource(scenArray, currentScenario)
        If dlg.ShowDialog() = True Then
            For Each scen As Scenario In dlg.SelectedItems
                ' Each selected scenario's source data for this valve (found by UID) receives a
                ' copy of the current scenario's data.
                scen.GetSourceData(mReliefValve.UID).CopyFrom(mReliefValve.SrcData)
            Next
        End If
    End Sub

    Private Sub UltraButtonOK_Click(sender As Object, e As EventArgs) Handles UltraButtonOK.Click
        ' OK saves through SaveData and, once the save went through, closes and marks the case dirty.
        If Not SaveData() Then
            Exit Sub
        End If
        ' Set to False before Close is called.
        m_closeFromCancel = False

        'standard practice
        Me.DialogResult = True
        Me.Close()
        ' Marked dirty only after a successful save and after the window is closed.
        FlareNetApplication.Instance.CurrentCase.IsDirty = True
    End Sub

    ''' <summary>
    ''' Returns False when validation produces any message, before anything is written. In
    ''' multi-edit mode, each node in m_Nodes is saved through SaveWhenMultipleEdit and all nodes
    ''' are reported together. In single edit, the order matters: leave edit mode and commit
    ''' connections, then write the composition, then SaveValues, then propagate MAWP to other
    ''' scenarios, notify, and write pipe segments. The current scenario is flagged dirty only when
    ''' UpdateComposition reports a change from the snapshot.
    ''' </summary>
    Private Function SaveData() As Boolean
        Dim msg As String = String.Empty
        ' A message from any node blocks the dirty enabling and the node notification for every
        ' node.
        If IsMultipleEdit Then
            For Each ro As BaseObject In m_Nodes
                msg.AppendLine(SaveWhenMultipleEdit(ro, GetAllEditBoxes))
            Next
            If Not String.IsNullOrEmpty(msg) Then
                Return False
            End If
            FlareNetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
            OnNodeUpdated(New List(Of UnitOperationBase)(m_Nodes.Cast(Of UnitOperationBase)()))
        Else
            msg.AppendLine(ValidateData(m_UnitOperationObject, GetAllEditBoxes()))
            If Not String.IsNullOrEmpty(msg) Then
                Return False
            End If
            FlareNetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
            m_UnitOperationObject.IsInEditMode = False
            m_UnitOperationObject.SaveConnectionsFromEditingToSaved()
            ' The composition goes in before SaveValues, so values saved afterwards see the
            ' normalised fractions.
            If UpdateComposition() Then
                FlareNetApplication.Instance.CurrentCase.ScenManager.CurrentScenario.Dirty = True
            End If
            msg.AppendLine(SaveValues())
            RefreshOtherScenarioInputPresWhenMAWPChanged()
            OnNodeUpdated(m_UnitOperationObject)
            If PipeSegments IsNot Nothing Then
                Dim myPipeSegment As PipeSegment
                For Each myPipeSegment In PipeSegments
                    myPipeSegment.WriteValueToFramework()
                Next
            End If
        End If
        'For alays refresh the calculating relieving temperature again in case it is changed 
        'in block divert if 'auto combine vessel' check box is unchecked 
        RefreshCalcInletTemp()
        RefreshCalcInletTemp()
        Return True
    End Function

    ''' <summary>
    ''' For every scenario except the current one, recomputes the inlet pressure from this valve's
    ''' MAWP (converted to bar), its valve count, and the scenario's contingency. This happens only
    ''' when that scenario has source data for the valve, the relieving pressure is not
    ''' user-specified, and Contingency parses as an integer. A non-numeric contingency leaves the
    ''' scenario untouched.
    ''' </summary>
    Private Sub RefreshOtherScenarioInputPresWhenMAWPChanged()
        Dim srcData As SourceData
        For Each scen As Scenario In FlareNetApplication.Instance.CurrentCase.ScenManager.Scenarios
            If scen.UID = FlareNetApplication.Instance.CurrentCase.CurrentScenario.UID Then
                Continue For
            End If
            srcData = scen.GetSourceData(mReliefValve.UID)
            Dim inputCont As Integer
            If Not srcData Is Nothing AndAlso Not srcData.UserSpecifiedRelievingPressure AndAlso Integer.TryParse(srcData.Contingency, inputCont) Then
                ' Sizing works in bar here. The result is converted back to internal units before
                ' it is stored.
                Dim MAWP As Double = UnitConversion.GetValueInSpecifiedUnit(en_Units.Pressure, mReliefValve.MAWP.InternalValue, en_UnitEnum.bar)
                ' update pressure of the connect pipe/stream
                Dim inputPres As Double = Sizing.UpdatePsvReliefPressure(MAWP, mReliefValve.ValveCount.Value, inputCont)
                srcData.InletPressure.InternalValue = UnitConversion.SetValueInSpecifiedUnit(en_Units.Pressure, inputPres, en_UnitEnum.bar)
                ' The suppression setting is cleared only around the Dirty assignment and then
                ' restored, so the caller's suppression state is unchanged.
                Dim dirtyflag As Boolean = FlareNetApplication.Instance.CurrentCase.ScenManager.SuppressDirtyFlag
                FlareNetApplication.Instance.CurrentCase.ScenManager.SuppressDirtyFlag = False
                scen.Dirty = True
                FlareNetApplication.Instance.CurrentCase.ScenManager.SuppressDirtyFlag = dirtyflag
            End If
        Next
    End Sub

    ''' <summary>
    ''' Both outlet boxes go through one shared connection helper, with the box that fired passed
    ''' first and the outlet pair passed as the boxes to update.
    ''' </summary>
    Private Sub FlarenetEditBoxUpstreamNode_ComboBoxSelectionChanged(sender As Object, e As EventArgs) Handles FlarenetEditBoxOutlet.ValueChanged, FlarenetEditBoxOutletAt.ValueChanged
        ' outlet Change
        FlarenetEditBoxConnectionComboBoxSelectionChanged(CType(sender, FlarenetEditBox), FlarenetEditBoxOutlet, FlarenetEditBoxOutletAt, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Replaces only the composition. Picking this same valve restores its composition from the
    ''' cloneSrc snapshot, which discards unsaved composition edits. Picking another valve copies
    ''' that valve's current composition. The grid, basis, molecular weight and fluid type boxes are
    ''' reloaded from the copied composition. Nothing is committed until SaveData runs.
    ''' </summary>
    Private Sub UltraButtonClone_Click(sender As Object, e As RoutedEventArgs) Handles UltraButtonClone.Click
        Dim psvArray As IEnumerable(Of FlarenetFramework.ReliefValve)
        psvArray = FlareNetApplication.Instance.CurrentCase.GetUnitOperations(Of ReliefValve)()
        Dim dlg As New CloneSourceFromDialog
        dlg.Title = "Clone Composition Source From"
        dlg.ShowInTaskbar = False
        dlg.Owner = Me
        dlg.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
        dlg.SetItemsSource(psvArray, mReliefValve)
        If dlg.ShowDialog() = True Then
            Dim selectItem As SourceBase
            selectItem = dlg.SelectedItem
            Dim selectedComp As FlarenetFramework.Composition
            If selectItem Is mReliefValve Then
                selectedComp = cloneSrc.Composition
            Else
                selectedComp = selectItem.SrcData.Composition
            End If

            mReliefValve.SrcData.Composition.CopyFrom(selectedComp)
            LoadComposition()
            FlarenetEditBoxBasis.LoadPropertyValue(False)
            FlarenetEditBoxMolWt.LoadPropertyValue(False)
            FlarenetEditBoxFluidType.LoadPropertyValue(False)
        End If
    End Sub

    ''' <summary>
    ''' Pushes the grid through UpdateComposition, which normalises it, then reloads the grid so the
    ''' normalised values and the total are displayed. The change flag is ignored.
    ''' </summary>
    Private Sub UltraButtonNormalise_Click(sender As Object, e As EventArgs) Handles UltraButtonNormalise.Click
        UpdateComposition()
        LoadComposition()
    End Sub

    ''' <summary>
    ''' Parses the box text into en_Basis without regard to case. Enum.Parse throws if the text
    ''' names no member.
    ''' </summary>
    Private Sub ChangeBasis(sender As Object, e As EventArgs) Handles FlarenetEditBoxBasis.ValueChanged
        Dim sourceValve As ReliefValve

        sourceValve = m_UnitOperationObject

        ' The basis is set before InitialComposition runs, so the composition is rebuilt in the
        ' new basis.
        sourceValve.SrcData.Composition.Basis.Value = [Enum].Parse(GetType(en_Basis), FlarenetEditBoxBasis.Value, True)
        InitialComposition()
        ' This is because when basis changes at UI level, the composition
        ' fraction referenced to new basis has not been calculated yet. As starting sizing the composition basis are synchronized first ,
        ' any relative calculations are based on incorret composition fraction actually. After basis is synchronized according composition basis, 
        ' relative calculations will be made again from UI level. Then the composition is updated correctly. 
        If sourceValve.SrcData.Composition.Basis.Value = en_Basis.Mass Then
            'mass
            EnableControls(False)
        Else
            EnableControls(True)
        End If

    End Sub

    ''' <summary>
    ''' The text "NOTDEFINED", in any case and with surrounding spaces, makes the area a
    ''' user-specified entry. Any other code makes it a read-only value taken from
    ''' OrificeAreaFromCode. In that case the rated flow dependencies are re-run directly with this
    ''' handler's sender and arguments.
    ''' </summary>
    Private Sub ChangeOrificeType(sender As Object, e As EventArgs) Handles FlarenetEditBoxOrificeAreaPerValveType.ValueChanged
        Dim type As String
        type = FlarenetEditBoxOrificeAreaPerValveType.Value.ToString()
        If type.Trim.ToUpper.Equals("NOTDEFINED") Then
            ' this is defined previously , if it is not defined .
            FlarenetEditBoxOrificeAreaPerValve.IsReadOnly = False
            FlarenetEditBoxOrificeAreaPerValve.ValueStatus = EditBoxValueStatus.SpecifiedValue

        Else
            ' change Area
            FlarenetEditBoxOrificeAreaPerValve.IsReadOnly = True
            FlarenetEditBoxOrificeAreaPerValve.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
            ' sets UI area if known, recalcs area if not
            ' if not known, this will end up being "in progress"
            Dim area As Double
            ' The area is looked up from the code string as read from the type box.
            area = CType(m_UnitOperationObject, ReliefValve).OrificeAreaFromCode(type).Value
            FlarenetEditBoxOrificeAreaPerValve.Value = ProcessValue(area, FlarenetEditBoxOrificeAreaPerValve.PropertyName)

            RatedFlowDependencyChange(sender, e)
        End If
    End Sub

    Private Sub FlarenetEditBoxContingency_StylusUp(sender As Object, e As StylusEventArgs) Handles FlarenetEditBoxContingency.StylusUp

    End Sub

    ''' <summary>
    ''' Shared by every input that affects the rated flow. It is skipped in multi-edit mode. It also
    ''' stops when the value did not change or when any edit box fails validation. Otherwise it
    ''' refreshes relief conditions and, when the rated flow is calculated, decides per box whether
    ''' to refresh it. Both e and its Source must be a RoutedEventArgs and a FlarenetEditBox, or the
    ''' casts throw.
    ''' </summary>
    Private Sub RatedFlowDependencyChange(sender As Object, e As EventArgs) Handles FlarenetEditBoxMAWP.LostFocus, FlarenetEditBoxContingency.ValueChanged, FlarenetEditBoxRelievingPressure.ValueChanged,
        FlarenetEditBoxInletTempSpec.ValueChanged, FlarenetEditBoxMABP.ValueChanged, FlarenetEditBoxInletTempSpecType.ValueChanged, FlarenetEditBoxValveCount.ValueChanged, FlarenetEditBoxOrificeAreaPerValve.ValueChanged,
        FlarenetEditBoxValveType.ValueChanged, FlarenetEditBoxVLEMethod.ValueChanged, FlarenetEditBoxCalculationCode.ValueChanged, FlarenetEditBoxBackPressure.ValueChanged, FlarenetEditBoxVaporkd.ValueChanged,
        FlarenetEditBoxMultiPhaseKd.ValueChanged, FlarenetEditBoxLiquidKd.ValueChanged, FlarenetEditBoxKb.ValueChanged
        If IsMultipleEdit Then Return
        Dim sndBox As FlarenetEditBox
        sndBox = CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox)

        ' Both values must be numeric for this shortcut. Non-numeric text, such as an empty old
        ' value, falls through to the checks below.
        If IsNumeric(sndBox.Value) AndAlso IsNumeric(sndBox.TempOldValue) Then
            If CompareValue(sndBox.Value, sndBox.TempOldValue) = 0 Then
                Exit Sub
            End If
        End If
        Dim editBox As FlarenetEditBox = CType(sender, FlarenetEditBox)
        If editBox IsNot Nothing Then
            ' MAWP arrives through LostFocus, so leaving the box without editing it ends here. The
            ' parsed text is compared with the MAWP value stored on the box's bound valve.
            If editBox.Name = "FlarenetEditBoxMAWP" Then
                Dim contextValve As ReliefValve = CType(editBox.DataContext, ReliefValve)
                Dim d As Double
                If contextValve IsNot Nothing AndAlso Double.TryParse(editBox.Value, d) AndAlso CompareValue(d, contextValve.MAWP.Value) = 0 Then
                    Exit Sub
                End If
            End If
        End If

        Dim msg As String
        msg = ValidateData(m_UnitOperationObject, GetAllEditBoxes)

        If Not String.IsNullOrEmpty(msg) Then
            Exit Sub
        End If
        RefreshReliefCondition()
        If Not FlarenetEditBoxRatedFlowAuto.Value Then
            ' For relieving pressure, a manual pressure with MABP on auto always refreshes.
            ' Otherwise the refresh happens only when a non-empty old value differs from the new
            ' text.
            If CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).Name = "FlarenetEditBoxRelievingPressure" Then
                If Not FlarenetEditBoxRelievingPressureAuto.Value And FlarenetEditBoxMABPAuto.Value Then
                    RefreshRatedFlow()
                ElseIf Not String.IsNullOrEmpty(CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).TempOldValue) Then

                    If (CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).TempOldValue <> CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).Value.ToString) Then
                        RefreshRatedFlow()
                    End If
                End If
            ElseIf CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).Name = "FlarenetEditBoxMABP" Then
                ' For MABP, a manual MABP always refreshes. An auto MABP refreshes only when a
                ' non-empty old value differs from the new text.
                If Not FlarenetEditBoxMABPAuto.Value Then
                    RefreshRatedFlow()
                ElseIf Not String.IsNullOrEmpty(CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).TempOldValue) Then

                    If (CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).TempOldValue <> CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).Value.ToString) Then
                        RefreshRatedFlow()
                    End If
                End If
            ElseIf CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).Name = "FlarenetEditBoxCalculationCode" Then
                ' The calculation code refreshes on any textual difference, including an empty old
                ' value.
                If (CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).TempOldValue <> CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).Value.ToString) Then
                    RefreshRatedFlow()
                End If
            Else
                ' For all other boxes, a non-empty old value must differ from the new one. An
                ' empty old value refreshes only when the new text is non-empty; for example, old
                ' "" and new "1" refreshes, and old "" and new "" does not.
                If Not String.IsNullOrEmpty(CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).TempOldValue) Then
                    If (CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).TempOldValue <> CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).Value.ToString) Then
                        RefreshRatedFlow()
                    End If
                ElseIf Not String.IsNullOrEmpty(CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox).Value.ToString) Then
                    RefreshRatedFlow()
                End If
            End If
        End If

        ' Re-validates the rated flow box after any refresh. The message is not used here.
        ValidateData(m_UnitOperationObject, FlarenetEditBoxRatedFlow)
    End Sub

    ''' <summary>
    ''' By this code, a True auto value makes the rated flow a user-entered, editable value. A False
    ''' value recomputes it and locks it as a calculated value. The box is validated in both cases.
    ''' </summary>
    Private Sub RatedFlowAuto(sender As Object, e As EventArgs) Handles FlarenetEditBoxRatedFlowAuto.ValueChanged
        If Not FlarenetEditBoxRatedFlowAuto.Value Then

            RefreshRatedFlow()
            FlarenetEditBoxRatedFlow.IsReadOnly = True
            FlarenetEditBoxRatedFlow.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            FlarenetEditBoxRatedFlow.IsReadOnly = False
            FlarenetEditBoxRatedFlow.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
        ValidateData(m_UnitOperationObject, FlarenetEditBoxRatedFlow)
    End Sub

    ''' <summary>
    ''' Runs only in single edit and only when every edit box validates. For the three
    ''' SystemDesigner rating phases, switching the method can swap the liquid Kd between exactly
    ''' 0.62 and 0.65, with a level 2 warning sent to the solver. Values are then saved and the
    ''' calculated rated flow is refreshed.
    ''' </summary>
    Private Sub RatingMethodChange(sender As Object, e As EventArgs) Handles FlarenetEditBoxSizingMethod.ValueChanged
        If IsMultipleEdit Then Return
        Dim msg As String = Nothing
        Dim msgToConsole As String = ValidateData(m_UnitOperationObject, GetAllEditBoxes)
        If String.IsNullOrEmpty(msgToConsole) Then
            Dim tempValve As FlarenetFramework.ReliefValve = m_UnitOperationObject

            Dim currSce As Scenario = FlareNetApplication.Instance.GetCurrentScenario
            Dim srcData As SourceData = currSce.GetSourceData(m_UnitOperationObject.UID)
            ' The Kd swap applies only to the SystemDesigner liquid, liquid-vapour and vapour
            ' phases. Other phases go straight to saving.
            If srcData.RatingPhase = FlarenetFramework.Common.en_PSVPhase.SystemDesignerLiquid OrElse srcData.RatingPhase = FlarenetFramework.Common.en_PSVPhase.SystemDesignerLiquidVapour OrElse srcData.RatingPhase = FlarenetFramework.Common.en_PSVPhase.SystemDesignerVapour Then
                Dim senderBox As FlarenetEditBox = CType(CType(e, System.Windows.RoutedEventArgs).Source, FlarenetEditBox)
                Dim oldRatingMethod As String = senderBox.TempOldValue
                ' Moving from another method to System Designer or None switches an exact Kd of 0.65 to 0.62.
                If Not oldRatingMethod = FlarenetFramework.Common.en_PSVRatingMethod.SystemDesigner.ToString AndAlso Not oldRatingMethod = FlarenetFramework.Common.en_PSVRatingMethod.None.ToString Then
                    If senderBox.Value.ToString() = FlarenetFramework.Common.en_PSVRatingMethod.SystemDesigner.ToString() OrElse senderBox.Value.ToString() = FlarenetFramework.Common.en_PSVRatingMethod.None.ToString() Then
                        ' This is an exact Double comparison, so only a stored value equal to the
                        ' literal 0.65 is switched. For example, 0.651 is left alone.
                        If srcData.LiquidCd = 0.65 Then
                            srcData.LiquidCd = 0.62
                            FlarenetEditBoxLiquidKd.LoadPropertyValue(False)
                            msg = String.Format(FnetResources.Resources.Warn_Liquid_Kd_Change, Me.m_UnitOperationObject.Name, currSce.Name, FnetResources.Resources.Enum_APILiquidCertified, 0.65, FnetResources.Resources.Enum_APILiquidNonCertified, 0.62)
                            FlarenetFramework.FlarenetApplication.Instance.CurrentCase.CurrentSolver.AddMessage(2, "Source", msg)
                        End If
                    End If
                End If
                ' The empty Then branch means the ElseIf below is reached only when the old method
                ' was SystemDesigner or None. For example, old SystemDesigner, new any other
                ' method, and a Kd of 0.62 becomes 0.65.
                If Not oldRatingMethod = FlarenetFramework.Common.en_PSVRatingMethod.SystemDesigner.ToString AndAlso Not oldRatingMethod = FlarenetFramework.Common.en_PSVRatingMethod.None.ToString Then

                ElseIf Not senderBox.Value.ToString() = FlarenetFramework.Common.en_PSVRatingMethod.SystemDesigner.ToString() AndAlso Not senderBox.Value.ToString() = FlarenetFramework.Common.en_PSVRatingMethod.None.ToString() Then
                    If srcData.LiquidCd = 0.62 Then
                        srcData.LiquidCd = 0.65
                        FlarenetEditBoxLiquidKd.LoadPropertyValue(False)
                        msg = String.Format(FnetResources.Resources.Warn_Liquid_Kd_Change, Me.m_UnitOperationObject.Name, currSce.Name, FnetResources.Resources.Enum_APILiquidNonCertified, 0.62, FnetResources.Resources.Enum_APILiquidCertified, 0.65)
                        FlarenetFramework.FlarenetApplication.Instance.CurrentCase.CurrentSolver.AddMessage(2, "Source", msg)
                    End If
                End If
            End If
            ' The rated flow is refreshed and re-validated only if SaveValues returns no message.
            msgToConsole = SaveValues()
            If String.IsNullOrEmpty(msgToConsole) Then
                If Not Me.FlarenetEditBoxRatedFlowAuto.Value Then
                    RefreshRatedFlow()
                End If
                ValidateData(m_UnitOperationObject, FlarenetEditBoxRatedFlow)
            End If
        End If
    End Sub

End Class
