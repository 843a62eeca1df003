' Manages the relief valve's inlet pipe grid: each row is a PipeSegment built from one inlet pipe
' of the unit operation, and the grid is rebuilt from the framework after a delete or a sizing
' run. Edits stay in the segments until WriteValueToFramework copies them back, so that copy is
' done before anything that rebuilds the grid. The shared combo styles are built in
' IntializeComboBoxStylesForInlineSizing and only assigned to fields in pipeGrid_InitializeRecord,
' so they must be built first. Cell edits are checked in pipeGrid_EditModeEnding, which disables
' OK, and EnableOKButton turns it back on only when the whole form validates.
#Region "References"

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports FlarenetFramework
Imports Infragistics.Windows.Controls
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Editors

#End Region

Partial Public Class ReliefValveEditor
	Inherits FormEditorBase

#Region "Private Members"


#End Region

#Region "Private Methods"

	''' <summary>
	''' BuildPipingGrid recreates every segment from the framework, so each segment's edited values
	''' are written back first; otherwise edits made in the grid would be lost on delete.
	''' </summary>
	Private Sub ExecutedDeleteCommand(sender As Object, e As ExecutedRoutedEventArgs)
		Dim PipeSegment As PipeSegment = pipeGrid.ActiveDataItem
		If PipeSegment IsNot Nothing Then
			If PipeSegments IsNot Nothing Then
				For Each seg In PipeSegments
					seg.WriteValueToFramework()
				Next
			End If
			mReliefValve.DeleteInletPipe(PipeSegment.InletPipe)
			BuildPipingGrid()
			EnableOKButton()
		End If
	End Sub

	''' <summary>
	''' RecordCount returns -1 when there is no collection, so the "&gt; 1" test keeps the last
	''' inlet pipe from being deleted and disables delete before the grid is built.
	''' </summary>
	Private Sub CanExecuteDeleteCommand(sender As Object, e As CanExecuteRoutedEventArgs)
		e.CanExecute = RecordCount() > 1 AndAlso IsAnyRecordSelected()
	End Sub

	''' <summary>
	''' Opens the fittings dialog for the active segment's inlet pipe and copies the resulting loss
	''' coefficients back. The dialog result is not checked, so K1 and K2 are copied after any
	''' close.
	''' </summary>
	Private Sub ExecutedFittingCommand(sender As Object, e As ExecutedRoutedEventArgs)
		Dim PipeSegment As PipeSegment = pipeGrid.ActiveDataItem
		If PipeSegment IsNot Nothing Then
			Dim Dlg As New Fittings(PipeSegment.InletPipe)
			Dlg.Owner = Me
			Dlg.ShowDialog()
			' K1 and K2 are stored as text, formatted with the pipe fitting format strings in the
			' current culture.
			PipeSegment.K1 = Dlg.K1.ToString(XmlUtility.GetFormat("Pipe", "FittingsLossOffset"), CultureInfo.CurrentCulture)
			PipeSegment.K2 = Dlg.K2.ToString(XmlUtility.GetFormat("Pipe", "FittingsLossMultiply"), CultureInfo.CurrentCulture)
			EnableOKButton()
		End If
	End Sub

	Private Sub CanExecuteFittingCommand(sender As Object, e As CanExecuteRoutedEventArgs)
		e.CanExecute = IsAnyRecordSelected()
	End Sub

	Private Function RecordCount() As Integer
		Dim Count As Integer = -1
		If PipeSegments IsNot Nothing Then Count = PipeSegments.Count
		Return Count
	End Function

	Private Function IsAnyRecordSelected() As Boolean
		Return (pipeGrid.ActiveDataItem IsNot Nothing)
	End Function

	''' <summary>
	''' Builds the three combo styles that pipeGrid_InitializeRecord assigns to whole fields. Each
	''' style provides its item list through an ItemsProvider setter.
	''' </summary>
	Private Sub IntializeComboBoxStylesForInlineSizing()
		'Material
		m_matStyle = New Style
		m_matStyle.TargetType = GetType(XamComboEditor)
		m_matStyle.BasedOn = Me.Resources("comboStyle")
		Dim setter1 As New Setter
		setter1.Property = XamComboEditor.ItemsProviderProperty
		Dim ItemsProvider1 = New ComboBoxItemsProvider
		Dim itemList As New List(Of ComboBoxDataItem)
		itemList.Add(New ComboBoxDataItem(Common.en_Material.en_Carbon_Steel, FnetResources.Resources.Enum_CarbonSteel))
		itemList.Add(New ComboBoxDataItem(Common.en_Material.en_Stainless_Steel, FnetResources.Resources.Enum_StainlessSteel))
		ItemsProvider1.ItemsSource = itemList
		setter1.Value = ItemsProvider1
		m_matStyle.Setters.Add(setter1)

		'PipeClass
		m_pcStyle = New Style
		m_pcStyle.TargetType = GetType(XamComboEditor)
		m_pcStyle.BasedOn = Me.Resources("comboStyle")
		Dim setter2 As New Setter
		setter2.Property = XamComboEditor.ItemsProviderProperty
		Dim ItemsProvider2 = New ComboBoxItemsProvider
		Dim itemList2 As New List(Of ComboBoxDataItem)
		itemList2.Add(New ComboBoxDataItem(Common.en_YesNo.en_Yes, FnetResources.Resources.Enum_Yes))
		itemList2.Add(New ComboBoxDataItem(Common.en_YesNo.en_No, FnetResources.Resources.Enum_No))
		ItemsProvider2.ItemsSource = itemList2
		setter2.Value = ItemsProvider2
		m_pcStyle.Setters.Add(setter2)

		'Sizable
		m_sizableStyle = CType(Me.pipeGrid.Resources("sizableStyle"), Style)
		Dim setter3 As New Setter
		setter3.Property = XamComboEditor.ItemsProviderProperty
		Dim ItemsProvider3 = New ComboBoxItemsProvider
		Dim itemList3 As New List(Of ComboBoxDataItem)
		itemList3.Add(New ComboBoxDataItem(Common.en_YesNo.en_Yes, FnetResources.Resources.Enum_Yes))
		itemList3.Add(New ComboBoxDataItem(Common.en_YesNo.en_No, FnetResources.Resources.Enum_No))
		ItemsProvider3.ItemsSource = itemList3
		setter3.Value = ItemsProvider3
		m_sizableStyle.Setters.Add(setter3)
	End Sub

	''' <summary>
	''' Commits a combo choice as soon as it changes. For the Sizeable column, picking Yes keeps at
	''' most one sizeable segment, for example with three segments, choosing Yes on the second calls
	''' SetSizeableInletPipe(1) and sets segments 0 and 2 to No.
	''' </summary>
	Private Sub OnSelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
		Dim editor As XamComboEditor = CType(e.OriginalSource, XamComboEditor)
		If editor.IsInEditMode AndAlso editor.HasValueChanged Then
			' Ending edit mode first pushes the new value into the data item before the sizeable
			' logic and validation read it.
			editor.EndEditMode(True, True)
			EnableOKButton()

			If editor.Tag = "Sizeable" Then
				If editor.Value = Common.en_YesNo.en_Yes Then
					Dim selectedItem = DirectCast(editor.DataContext, DataRecord).DataItem
					If selectedItem IsNot Nothing Then
						Dim unitOp = DirectCast(m_UnitOperationObject, SourceBase)
						Dim SizeableSegmentIndex = unitOp.IndexOfInletPipe(DirectCast(selectedItem, PipeSegment).InletPipe)
						unitOp.SetSizeableInletPipe(SizeableSegmentIndex)

						For Each otherSeg In Me.PipeSegments
							' Segments are matched by their inlet pipe's index in the unit
							' operation, not by grid position.
							If unitOp.IndexOfInletPipe(otherSeg.InletPipe) <> SizeableSegmentIndex Then
								otherSeg.Sizeable = Common.en_YesNo.en_No
							End If
						Next
					End If
				End If

				SetEnablilityOfSizeButton()
			End If

		End If

	End Sub

	''' <summary>
	''' Clears and refills the same collection when it exists, so the grid's binding keeps its
	''' source. One segment is created per inlet pipe in index order.
	''' </summary>
	Private Sub BuildPipingGrid()
		If Me.PipeSegments Is Nothing Then
			Me.PipeSegments = New ObservableCollection(Of PipeSegment)()
		Else
			Me.PipeSegments.Clear()
		End If
		Dim sourceUnit = DirectCast(Me.m_UnitOperationObject, SourceBase)

		For i = 0 To sourceUnit.InletPipesCount - 1

			Dim inetPipe = sourceUnit.GetInletPipe(i)
			Dim PipeSegment As New PipeSegment(inetPipe, _PipeSizeInfos, _AllPipeSizes, _NorminalDiameterDict, True)
			PipeSegments.Add(PipeSegment)
		Next
		NotifyPropertychanged("PipeSegments")

		If (Not PipeSegments Is Nothing) AndAlso (PipeSegments.Count <> 0) Then
			pipeGrid.ActiveDataItem = PipeSegments.First
		End If

		' A lone inlet pipe is always made sizeable, so the sizing button is usable with a single
		' segment.
		If (Not PipeSegments Is Nothing) AndAlso (PipeSegments.Count = 1) AndAlso (PipeSegments.First.Sizeable = Common.en_YesNo.en_No) Then
			PipeSegments.First.Sizeable = Common.en_YesNo.en_Yes
		End If

		SetEnablilityOfSizeButton()

	End Sub

	''' <summary>
	''' Runs for each record. Field labels and field editors are set by fixed column index, so
	''' reordering the segment's properties would relabel the wrong columns. ND and schedule combos
	''' get a new style per record because each segment has its own item sources.
	''' </summary>
	Private Sub pipeGrid_InitializeRecord(sender As Object, e As Infragistics.Windows.DataPresenter.Events.InitializeRecordEventArgs)
		pipeGrid.FieldLayouts(0).Fields(2).Label = HeaderOfLength
		pipeGrid.FieldLayouts(0).Fields(3).Label = HeaderOfELChange
		pipeGrid.FieldLayouts(0).Fields(11).Label = RoughnessLabel
		pipeGrid.FieldLayouts(0).Fields(14).Label = IDLabel

		pipeGrid.FieldLayouts(0).Fields(10).EditorType = GetType(XamComboEditor)
		pipeGrid.FieldLayouts(0).Fields(10).EditorStyle = m_matStyle


		pipeGrid.FieldLayouts(0).Fields(15).EditorType = GetType(XamComboEditor)
		pipeGrid.FieldLayouts(0).Fields(15).EditorStyle = Me.m_pcStyle

		pipeGrid.FieldLayouts(0).Fields(7).EditorType = GetType(XamComboEditor)
		pipeGrid.FieldLayouts(0).Fields(7).EditorStyle = m_sizableStyle

		Dim dr As DataRecord = e.Record
		Dim segment As PipeSegment = dr.DataItem

		Dim NDStyle As New Style()
		NDStyle.TargetType = GetType(XamComboEditor)
		NDStyle.BasedOn = Me.Resources("comboStyle")

		Dim NDSetter As New Setter()
		NDSetter.Property = XamComboEditor.ItemsSourceProperty
		NDSetter.Value = segment.NDSource
		NDStyle.Setters.Add(NDSetter)

		dr.Cells(12).EditorType = GetType(XamComboEditor)
		dr.Cells(12).EditorStyle = NDStyle

		Dim scheduleStyle As New Style()
		scheduleStyle.TargetType = GetType(XamComboEditor)
		scheduleStyle.BasedOn = Me.Resources("comboStyle")

		Dim scheduleSetter As New Setter()
		scheduleSetter.Property = XamComboEditor.ItemsSourceProperty
		scheduleSetter.Value = segment.ScheduleSource

		scheduleStyle.Setters.Add(scheduleSetter)

		dr.Cells(13).EditorType = GetType(XamComboEditor)
		dr.Cells(13).EditorStyle = scheduleStyle

		'If schedule or ND is disabled, direct edit of ID will not be allowed
		Dim IDStyle = New Style
		IDStyle.BasedOn = Me.Resources("realFieldStyle")
		IDStyle.TargetType = GetType(XamTextEditor)
		Dim setter1 As New Setter(ValueEditor.IsReadOnlyProperty, True)
		IDStyle.Setters.Add(setter1)

		Dim Trigger = New MultiDataTrigger

		Dim binding1 As New Binding
		With binding1
			.Path = New PropertyPath("Schedule")
			.Source = segment
			.Mode = BindingMode.OneWay
		End With
		Dim binding2 As New Binding
		With binding2
			.Path = New PropertyPath("ND")
			.Source = segment
			.Mode = BindingMode.OneWay
		End With

		' Both conditions must hold for the trigger to clear read-only. For example, Schedule "-"
		' with ND "4" leaves ID read-only.
		Dim cond1 As New Condition(binding1, "-")
		Dim cond2 As New Condition(binding2, "-")

		Dim setter2 As New Setter(ValueEditor.IsReadOnlyProperty, False)
		Trigger.Conditions.Add(cond1)
		Trigger.Conditions.Add(cond2)

		Trigger.Setters.Add(setter2)
		IDStyle.Triggers.Add(Trigger)
		dr.Cells(14).EditorStyle = IDStyle

	End Sub

	''' <summary>
	''' Writes grid edits back, runs the inlet line sizer on a list holding only this relief valve,
	''' then rebuilds the grid and summary from the sized framework values.
	''' </summary>
	Private Sub btnSizing_Click(sender As Object, e As RoutedEventArgs)
		For Each seg In PipeSegments
			seg.WriteValueToFramework()
		Next
		Dim ReliefValveList As New List(Of ReliefValve)
		ReliefValveList.Add(mReliefValve)
		Dim inlinePd As New NetworkSolver.InletPipeDesign
		inlinePd.InletLineSizer(ReliefValveList)
		BuildPipingGrid()
		InitialSummaryGrid()
		EnableOKButton()
	End Sub

	''' <summary>
	''' A "UsePipeClass" value of Yes is rejected when no nominal diameters exist for the segment's
	''' material. Every other column goes through the segment's own ValidateData, where an empty
	''' result means valid.
	''' </summary>
	Private Sub pipeGrid_EditModeEnding(sender As Object, e As EditModeEndingEventArgs)
		Dim strColName As String = e.Cell.Field.Name
		Dim seg As PipeSegment = e.Cell.Record.DataItem
		If Not seg Is Nothing Then
			Dim info As String = String.Empty
			If strColName = "UsePipeClass" Then
				If e.Editor.Value = Common.en_YesNo.en_Yes Then
					Dim material As Common.en_Material = seg.Material
					If _NorminalDiameterDict(GetDiameterSourcesID(True, material)).Count <= 0 Then
						MessageBox.Show(FnetResources.ResourcesMessage.Message_Incomplete_PipeClass)
						info = FnetResources.ResourcesMessage.Message_Incomplete_PipeClass
					End If
				End If
			Else
				info = seg.ValidateData(strColName, CStr(e.Editor.Value))
			End If
			' The edit is rejected and OK disabled unless validation returned no message, so a bad
			' value leaves OK off until a later valid edit.
			e.AcceptChanges = False
			UltraButtonOK.IsEnabled = False
			If String.IsNullOrEmpty(info) Then
				e.AcceptChanges = True
				EnableOKButton()
			End If
		End If
	End Sub

	''' <summary>
	''' The sizing button is enabled only when the collection is non-empty and at least one segment
	''' passes the Sizeable filter.
	''' </summary>
	Private Sub SetEnablilityOfSizeButton()
		If PipeSegments Is Nothing OrElse PipeSegments.Count = 0 Then
			btnSizing.IsEnabled = False
		Else
			If PipeSegments.Where(Function(p) p.Sizeable).FirstOrDefault() Is Nothing Then
				btnSizing.IsEnabled = False
			Else
				btnSizing.IsEnabled = True
			End If
		End If
	End Sub

	''' <summary>
	''' Shows the full value as a tooltip only when the rendered text would not fit in the cell with
	''' a 5-pixel margin. For example, text 96 px wide in a 100 px cell gets a tooltip.
	''' </summary>
	Private Sub cvp_OnMouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
		Dim presenter As CellValuePresenter = Nothing
		If sender.GetType IsNot GetType(CellValuePresenter) Then
			e.Handled = True
			Exit Sub
		End If

		presenter = CType(sender, CellValuePresenter)
		If presenter Is Nothing OrElse presenter.Value Is Nothing Then
			e.Handled = True
			Exit Sub
		End If

		Dim formattedText As New System.Windows.Media.FormattedText(presenter.Value.ToString, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New System.Windows.Media.Typeface(presenter.FontFamily.ToString), presenter.FontSize, presenter.Foreground)
		If formattedText.Width < presenter.ActualWidth - 5 Then
			presenter.ToolTip = Nothing
		Else
			presenter.ToolTip = presenter.Value.ToString
		End If
		e.Handled = True
	End Sub

	''' <summary>
	''' Only ever enables OK; disabling is left to pipeGrid_EditModeEnding, so a failed form-wide
	''' check keeps the current state.
	''' </summary>
	Private Sub EnableOKButton()
		Dim info As String = ValidateData(m_UnitOperationObject, GetAllEditBoxes())
		If String.IsNullOrEmpty(info) Then UltraButtonOK.IsEnabled = True
	End Sub


#End Region

End Class
