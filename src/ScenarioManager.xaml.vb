' Shows the application's scenarios in a grid and lets the user copy, delete, edit, reorder, swap
' and make current a scenario. The list dt pairs each scenario's name with the scenario and is the
' grid's data source. Grid record indexes are used directly as indexes into dt, so the two orders
' have to stay in step. Command bindings are registered in OnInitialized before the data loads,
' and each reorder rewrites the case's scenario manager from dt through SaveData. A
' PropertyChanged handler attached to each scenario keeps the displayed names current, and deletes
' and editor updates are reported outward through NodeUpdatedFromManager.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports FlarenetFramework
Imports Infragistics.Windows.DataPresenter
Imports FnetResources
Public Class ScenarioManager
    Inherits DialogBase

    ''' <summary>
    ''' Created in OnInitialized and replaced in AfterSorted. Its order must match the grid's record
    ''' order, because record Index values are used to index it.
    ''' </summary>
    Private dt As IList(Of TextValuePair)

    ''' <summary>
    ''' These shared commands are bound to handlers in OnInitialized, while delete and edit reuse
    ''' the commands declared on ManagerBase.
    ''' </summary>
    Public Shared AddItemCommand As New RoutedCommand
    Public Shared SetCurrentCommand As New RoutedCommand
    Public Shared MoveDownCommand As New RoutedCommand
    Public Shared MoveUpCommand As New RoutedCommand
    Public Shared SwapCommand As New RoutedCommand

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Raised once for each scenario removed by the delete command, and again whenever an opened
    ''' ScenarioEditor reports a node update.
    ''' </summary>
    Public Event NodeUpdatedFromManager(ByVal sender As Object)


    ''' <summary>
    ''' Appends to dt without clearing it, so it relies on running once, from OnInitialized, after
    ''' dt has been created. Every scenario gets the ScenarioChanged handler, which OnClosed and the
    ''' delete command later detach.
    ''' </summary>
    Private Sub GetScenarioData()
        UltraListViewScenarios.DataSource = Nothing
        For Each scenarioItem In FlarenetApplication.Instance.GetScenarios()
            AddHandler scenarioItem.PropertyChanged, AddressOf ScenarioChanged
            dt.Add(New TextValuePair(scenarioItem.Name, scenarioItem))
        Next
        UltraListViewScenarios.DataSource = dt
    End Sub
    ''' <summary>
    ''' Keeps the pair's display text equal to the scenario's new name. The pair is matched by
    ''' reference, and Single throws if no pair holds the scenario or more than one does.
    ''' </summary>
    Private Sub ScenarioChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "Name" Then
            Dim currentScenario = CType(sender, Scenario)
            Dim foundpair = dt.Single(Function(pair) pair.Value Is currentScenario)
            foundpair.Text = currentScenario.Name
        End If
    End Sub
    ''' <summary>
    ''' dt must exist before GetScenarioData runs, since that method adds to it.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)
        dt = New ObservableCollection(Of TextValuePair)
        Me.CommandBindings.Add(New CommandBinding(AddItemCommand, AddressOf ExecutedAddCommand, AddressOf CanExecuteAddCommand))
        Me.CommandBindings.Add(New CommandBinding(ManagerBase.DeleteItemCommand, AddressOf ExecutedDeleteCommand, AddressOf CanExecuteDeleteCommand))
        Me.CommandBindings.Add(New CommandBinding(ManagerBase.EditItemCommand, AddressOf ExecutedEditCommand, AddressOf CanExecuteEditCommand))
        Me.CommandBindings.Add(New CommandBinding(SetCurrentCommand, AddressOf ExecutedCurrentCommand, AddressOf CanExecuteCurrentCommand))
        Me.CommandBindings.Add(New CommandBinding(MoveUpCommand, AddressOf ExecutedMoveUpCommand, AddressOf CanExecuteMoveUpCommand))
        Me.CommandBindings.Add(New CommandBinding(MoveDownCommand, AddressOf ExecutedMoveDownCommand, AddressOf CanExecuteMoveDownCommand))
        Me.CommandBindings.Add(New CommandBinding(SwapCommand, AddressOf ExecutedSwapCommand, AddressOf CanExecuteSwapCommand))

        GetScenarioData()


    End Sub

    ''' <summary>
    ''' Rebuilds dt in the grid's displayed order by matching each row's first cell against
    ''' pair.Text, taking the first match. With two scenarios both named A, both rows map to the
    ''' first A pair, so tmp holds that pair twice and the second is left out. The result is then
    ''' rebound and written to the scenario manager.
    ''' </summary>
    Private Sub AfterSorted() Handles UltraListViewScenarios.Sorted
        Dim tmp As IList(Of TextValuePair) = New ObservableCollection(Of TextValuePair)
        For Each record In UltraListViewScenarios.Records
            Dim rowName = CType(DirectCast(record, DataRecord).Cells(0).Value, String)
            For Each pair In dt
                If (pair.Text.Equals(rowName)) Then
                    tmp.Add(pair)
                    Exit For
                End If
            Next
        Next
        dt = tmp
        UltraListViewScenarios.DataSource = dt
        SaveData()
    End Sub

    Private Sub SetSelectedItem() Handles UltraListViewScenarios.RecordFilterChanged
        ' ToList takes a copy, so deselecting records does not change the collection while it is
        ' being enumerated.
        For Each record In UltraListViewScenarios.SelectedItems.Records.ToList()
            record.IsSelected = False
        Next
        If UltraListViewScenarios.ActiveRecord Is Nothing Then
            ' Assumes the filtered grid still has at least one record.
            UltraListViewScenarios.Records(0).IsActive = True
        End If
        UltraListViewScenarios.ActiveRecord.IsSelected = True
    End Sub

    Public Sub CanExecuteAddCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Enabled when exactly one record is selected or any record is active, because the copy
        ' source is the active record.
        e.CanExecute = UltraListViewScenarios.SelectedItems.Records.Count = 1 OrElse UltraListViewScenarios.ActiveRecord IsNot Nothing
    End Sub
    ''' <summary>
    ''' Copies the active scenario into a new one from the scenario manager. The new scenario's
    ''' source data items are renamed to the new scenario and their results are cleared. The copy is
    ''' then registered, subscribed, appended to dt, scrolled into view and made the only selected
    ''' and active row.
    ''' </summary>
    Public Sub ExecutedAddCommand(sender As Object, e As ExecutedRoutedEventArgs)
        Dim scenariotoCopy As Scenario = CType(dt(UltraListViewScenarios.ActiveRecord.Index).Value, Flarenetframework.Scenario)
        Dim newScenario As Scenario = FlarenetApplication.Instance.CurrentCase.ScenManager.CreateScenario(Nothing, True)
        newScenario.CopyFrom(scenariotoCopy)
        For Each item In newScenario.SourceData
            item.ScenarioName = newScenario.Name
            item.ClearResults()
        Next

        FlarenetApplication.Instance.CurrentCase.ScenManager.AddScenario(newScenario)
        AddHandler newScenario.PropertyChanged, AddressOf ScenarioChanged
        dt.Add(New TextValuePair(newScenario.Name, newScenario))
        UltraListViewScenarios.BringDataItemIntoView(dt.Last(), False)
        UltraListViewScenarios.SelectedItems.Records.Clear()
        UltraListViewScenarios.SelectedItems.Records.Add(UltraListViewScenarios.GetRecordFromDataItem(dt.Last(), False))
        UltraListViewScenarios.ActiveDataItem = dt.Last()
    End Sub
    Public Sub CanExecuteDeleteCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        ' With one or no scenarios left the command is disabled, so the last scenario cannot be
        ' deleted.
        If dt.Count <= 1 Then
            e.CanExecute = False
        Else
            e.CanExecute = UltraListViewScenarios.SelectedItems.Records.Count > 0 OrElse UltraListViewScenarios.ActiveRecord IsNot Nothing
        End If
    End Sub
    Public Sub ExecutedDeleteCommand(sender As Object, e As ExecutedRoutedEventArgs)
        Dim result As MessageBoxResult = MessageBox.Show(ResourcesMessage.Message_Scenario_Delete_Confirmation, ResourcesMessage.Message_Delete_Confirmation_Caption, MessageBoxButton.YesNo)
        If result <> MessageBoxResult.No Then
            Dim ind As Short
            If UltraListViewScenarios.ActiveRecord.Index <> 0 Then
                ind = UltraListViewScenarios.ActiveRecord.Index - 1
            End If
            ' The pairs are collected before any removal, because removing from dt would shift the
            ' record indexes used to find them.
            Dim listPairsToRemove = New List(Of TextValuePair)
            For Each it In UltraListViewScenarios.SelectedItems.Records
                Dim pair = dt(it.Index)
                listPairsToRemove.Add(pair)
            Next
            ' With nothing selected, the active record alone is deleted.
            If listPairsToRemove.Count = 0 Then
                listPairsToRemove.Add(dt(UltraListViewScenarios.ActiveRecord.Index))
            End If
            ' When every row is selected, the first pair is kept and its row activated, so at
            ' least one scenario survives.
            If UltraListViewScenarios.SelectedItems.Records.Count = dt.Count Then
                listPairsToRemove.Remove(dt(0))
                UltraListViewScenarios.Records(0).IsActive = True
            End If
            For Each pair In listPairsToRemove
                Dim scenarioToRemove As Scenario = CType(pair.Value, Scenario)
                FlarenetApplication.Instance.RemoveScenario(scenarioToRemove)
                RemoveHandler scenarioToRemove.PropertyChanged, AddressOf ScenarioChanged
                dt.Remove(pair)
                RaiseEvent NodeUpdatedFromManager(Me)
            Next
            ' With one scenario left, it becomes the current scenario and the change is submitted.
            If dt.Count = 1 Then
                FlarenetApplication.Instance.CurrentCase.CurrentScenario = CType(dt(0).Value, Scenario)
                FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges(Me)
            End If
            UltraListViewScenarios.ActiveRecord.IsSelected = True
        End If

    End Sub
    Public Sub CanExecuteEditCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = UltraListViewScenarios.SelectedItems.Records.Count > 0 OrElse UltraListViewScenarios.ActiveRecord IsNot Nothing
    End Sub
    Public Sub ExecutedEditCommand(sender As Object, e As ExecutedRoutedEventArgs)
        Dim listScenariosEdit As List(Of BaseObject) = New List(Of BaseObject)
        ' Uses DataItemIndex, the position in the data source, to find each scenario in dt. When
        ' nothing is selected, only the active record's scenario is edited.
        If UltraListViewScenarios.SelectedItems.Records.Count = 0 Then
            listScenariosEdit.Add(CType(dt(CType(UltraListViewScenarios.ActiveRecord, DataRecord).DataItemIndex).Value, BaseObject))
        Else
            For Each object1 As Record In UltraListViewScenarios.SelectedItems.Records
                listScenariosEdit.Add(CType(dt(CType(object1, DataRecord).DataItemIndex).Value, BaseObject))
            Next
        End If
        ' The editor is modal and owned by this dialog, and its NodeUpdated events are relayed as
        ' NodeUpdatedFromManager.
        Dim se As New ScenarioEditor(listScenariosEdit)
        AddHandler se.NodeUpdated, AddressOf NodeUpdatedHandler
        se.Owner = Me
        se.WindowStartupLocation = WindowStartupLocation.CenterOwner
        se.ShowDialog()

    End Sub
    Public Sub CanExecuteCurrentCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Disabled unless exactly one record is selected or one is active, and then also disabled
        ' when the active record's scenario is already current.
        If UltraListViewScenarios.SelectedItems.Records.Count <> 1 AndAlso UltraListViewScenarios.ActiveRecord Is Nothing Then
            e.CanExecute = False
        Else
            Dim scenario1 As Scenario = CType(dt(UltraListViewScenarios.ActiveRecord.Index).Value, Scenario)
            e.CanExecute = Not FlarenetApplication.Instance.CurrentCase.CurrentScenario.Equals(scenario1)
        End If
    End Sub
    Public Sub ExecutedCurrentCommand(sender As Object, e As ExecutedRoutedEventArgs)
        Dim scenario1 As Scenario = CType(dt(UltraListViewScenarios.ActiveRecord.Index).Value, Scenario)
        FlarenetApplication.Instance.CurrentCase.CurrentScenario = scenario1
        FlarenetApplication.Instance.CurrentCase.SubmitCurrentScenarioChanges(Me)
    End Sub
    Private Sub UltraButtonOK_Click(sender As Object, e As EventArgs) Handles UltraButtonClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Clears the case's scenario manager and re-adds the scenarios in dt order, so the manager's
    ''' order follows the list.
    ''' </summary>
    Private Sub SaveData()
        FlarenetApplication.Instance.CurrentCase.ScenManager.Clear()
        For Each pair In dt
            Dim scen As Scenario = CType(pair.Value, Scenario)
            FlarenetApplication.Instance.CurrentCase.ScenManager.AddScenario(scen)
        Next
    End Sub
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)

        ' Detaching the handlers stops the scenarios' events from keeping references to this
        ' closed dialog.
        For Each pair In dt
            Dim scen As Scenario = CType(pair.Value, Scenario)
            RemoveHandler scen.PropertyChanged, AddressOf ScenarioChanged
        Next
        Me.CommandBindings.Clear()
        MyBase.OnClosed(e)
    End Sub

    Private Sub OldNodeUpdatedHandler(ByVal operation As BaseObject)
        RaiseEvent NodeUpdatedFromManager(Me)
    End Sub
    Private Sub NodeUpdatedHandler(ByVal sender As Object, ByVal operation As BaseObject)
        RaiseEvent NodeUpdatedFromManager(Me)
    End Sub
    ''' <summary>
    ''' Double-clicking runs the edit command through the same CanExecute check as the edit button.
    ''' </summary>
    Private Sub UltraListViewScenarios_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles UltraListViewScenarios.MouseDoubleClick
        If ManagerBase.EditItemCommand.CanExecute(Me, UltraButtonDelete) Then
            ManagerBase.EditItemCommand.Execute(Me, UltraButtonDelete)
        End If
    End Sub

    ''' <summary>
    ''' Swaps the active row with the one above it.
    ''' </summary>
    Private Sub ExecutedMoveUpCommand(sender As Object, e As ExecutedRoutedEventArgs)
        Dim indexactive As Integer = UltraListViewScenarios.ActiveRecord.Index
        changePosition(indexactive - 1, indexactive)
    End Sub
    ''' <summary>
    ''' Assigning by index replaces the two entries in place. Selection and activation are then
    ''' cleared on every record and moved to indexOne, and the new order is saved. For a move down
    ''' from index 2, indexOne is 3, so the moved pair lands at 3 and row 3 is selected.
    ''' </summary>
    Private Sub changePosition(indexOne As Integer, indexTwo As Integer)
        Dim indexactive As Integer = UltraListViewScenarios.ActiveRecord.Index

        Dim temp As TextValuePair = dt(indexOne)
        dt(indexOne) = dt(indexTwo)
        dt(indexTwo) = temp
        For Each item In UltraListViewScenarios.Records
            item.IsSelected = False
            item.IsActive = False
        Next
        UltraListViewScenarios.Records(indexOne).IsSelected = True
        UltraListViewScenarios.Records(indexOne).IsActive = True
        SaveData()
    End Sub
    Private Sub CanExecuteMoveUpCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        If dt.Count <= 1 Then
            e.CanExecute = False
        Else
            ' Needs exactly one selected record and an active record below the first row.
            e.CanExecute = UltraListViewScenarios.SelectedItems.Records.Count = 1 AndAlso UltraListViewScenarios.ActiveRecord.Index > 0
        End If
    End Sub

    ''' <summary>
    ''' Swaps the active row with the one below it.
    ''' </summary>
    Private Sub ExecutedMoveDownCommand(sender As Object, e As ExecutedRoutedEventArgs)
        Dim indexactive As Integer = UltraListViewScenarios.ActiveRecord.Index
        changePosition(indexactive + 1, indexactive)
    End Sub
    Private Sub CanExecuteMoveDownCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        If dt.Count <= 1 Then
            e.CanExecute = False
        Else
            ' Needs exactly one selection and an active index below the last. With 4 scenarios,
            ' the row at index 3 cannot move down.
            e.CanExecute = UltraListViewScenarios.SelectedItems.Records.Count = 1 AndAlso UltraListViewScenarios.ActiveRecord.Index < dt.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Exchanges the first two selected records, and selection ends on the position of the first
    ''' one.
    ''' </summary>
    Private Sub ExecutedSwapCommand(sender As Object, e As ExecutedRoutedEventArgs)
        Dim indexOne As Integer = UltraListViewScenarios.SelectedItems.Records(0).Index
        Dim indexTwo As Integer = UltraListViewScenarios.SelectedItems.Records(1).Index

        changePosition(indexOne, indexTwo)

    End Sub
    Private Sub CanExecuteSwapCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        If dt.Count <= 1 Then
            e.CanExecute = False
        Else
            ' Enabled only when exactly two records are selected.
            e.CanExecute = UltraListViewScenarios.SelectedItems.Records.Count = 2
        End If
    End Sub


End Class
