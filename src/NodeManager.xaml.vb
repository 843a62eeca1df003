' Shows every unit operation except pipes in a list view, with buttons to add, delete and edit
' them. OnInitialized creates the backing collection, binds the delete and edit commands and loads
' the list. GetNodeData subscribes to each operation's PropertyChanged so that a rename refreshes
' its row; deletion and OnClosed remove those handlers. Editing opens no editor here: it raises
' UnitOperationEditorOpening with the chosen operations. List records map back to the collection
' through DataItemIndex, so the view and the collection must keep the same order.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports FlarenetFramework
Imports Infragistics.Windows.DataPresenter
Imports System.Collections.ObjectModel

Partial Public Class NodeManager
    Inherits DialogBase

    ''' <summary>
    ''' Raised by ExecutedEditCommand with the selected operations, or with the active one when
    ''' nothing is selected.
    ''' </summary>
    Event UnitOperationEditorOpening(operatons As List(Of UnitOperationBase))
    Private noteTypeContextMenu As System.Windows.Controls.ContextMenu

    ''' <summary>
    ''' Backing list for the view: each pair's Text is the display name and its Value is the unit
    ''' operation itself.
    ''' </summary>
    Private dt As IList(Of TextValuePair)

#Region "Private Methods"
    Private Sub GetNodeData()

        ' The view is detached while pairs are appended and is bound again once the loop ends.
        UltraListViewNodes.DataSource = Nothing

        Dim operations = FlarenetApplication.Instance.GetUnitOps()
        For Each operation In operations
            ' Pipes are skipped, so they are neither listed nor subscribed to.
            If TypeOf (operation) Is Pipe Then Continue For
            AddHandler operation.PropertyChanged, AddressOf UnitOperationChanged
            dt.Add(New TextValuePair(operation.GetTypeDisplayName, operation))
        Next

        UltraListViewNodes.DataSource = dt


    End Sub

    Private Sub UnitOperationChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only renames matter, because the row text comes from GetTypeDisplayName. Single throws
        ' unless the operation appears exactly once in dt. Rebinding the data source makes the
        ' view show the changed Text.
        If e.PropertyName = "Name" Then
            UltraListViewNodes.DataSource = Nothing
            Dim uo = DirectCast(sender, UnitOperationBase)
            dt.Single(Function(pair) pair.Value Is uo).Text = uo.GetTypeDisplayName()
            UltraListViewNodes.DataSource = dt
        End If
    End Sub

    Private Sub UltraButtonOK_Click(sender As System.Object, e As System.EventArgs) Handles UltraButtonClose.Click
        Me.Close()
    End Sub

    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        For Each pair In dt
            ' Unhooks every listed operation so the closed dialog stops receiving their change
            ' notifications.
            RemoveHandler DirectCast(pair.Value, BaseObject).PropertyChanged, AddressOf UnitOperationChanged
        Next
        MyBase.OnClosed(e)
    End Sub
#End Region

    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)

        ' An observable collection lets adds and removes made later appear in the bound view.
        dt = New ObservableCollection(Of TextValuePair)

        CommandBindings.Add(New CommandBinding(ManagerBase.DeleteItemCommand, AddressOf ExecutedDeleteCommand, AddressOf CanExecuteDeleteCommand))
        CommandBindings.Add(New CommandBinding(ManagerBase.EditItemCommand, AddressOf ExecutedEditCommand, AddressOf CanExecuteEditCommand))

        GetNodeData()

    End Sub

#Region "Commands"
    Public Sub CanExecuteDeleteCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim count = UltraListViewNodes.SelectedItems.Records.Count
        ' The command is enabled when there is a selection or an active record.
        e.CanExecute = (count > 0 OrElse UltraListViewNodes.ActiveRecord IsNot Nothing)
    End Sub

    Public Sub ExecutedDeleteCommand(sender As Object, e As ExecutedRoutedEventArgs)
        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic)
            Return
        End If
        If MessageBox.Show(FnetResources.ResourcesMessage.Message_Node_Delete_Confirmation, FnetResources.ResourcesMessage.Message_Delete_Confirmation_Caption, MessageBoxButton.YesNo) = MessageBoxResult.No Then Return

        ' Pairs are gathered first, because removing from dt while walking the selected records
        ' would change the set being enumerated.
        Dim pairs As New List(Of TextValuePair)

        For Each record In UltraListViewNodes.SelectedItems.Records
            Dim pair As TextValuePair = dt.Item(CType(record, DataRecord).DataItemIndex)
            pairs.Add(pair)
        Next
        ' With no selection, the command falls back to the active record, which
        ' CanExecuteDeleteCommand requires to exist.
        If pairs.Count = 0 Then pairs.Add(dt.Item(CType(UltraListViewNodes.ActiveRecord, DataRecord).DataItemIndex))

        For Each pair In pairs
            Dim uo As UnitOperationBase = CType(pair.Value, UnitOperationBase)
            ' The operation is removed from the flowsheet, and its handler is dropped so it no
            ' longer updates the list.
            FlarenetApplication.Instance.RemoveUnitOperationObject(Me, uo, False, False)
            RemoveHandler uo.PropertyChanged, AddressOf UnitOperationChanged
            dt.Remove(pair)
        Next
    End Sub

    Public Sub CanExecuteEditCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim Operations = New List(Of UnitOperationBase)
        For Each record In UltraListViewNodes.SelectedItems.Records
            Dim uo As UnitOperationBase = CType(dt.Item(CType(record, DataRecord).DataItemIndex).Value, UnitOperationBase)
            Operations.Add(uo)
            ' Each selected operation is compared with the first one; the first compares equal to
            ' itself. Any mix of types disables editing.
            If Not uo.GetType.Equals(Operations.Item(0).GetType) Then
                e.CanExecute = False
                Return
            End If
        Next
        If Operations.Count > 1 Then
            ' These four types can be edited only one at a time, so a multiple selection of any of
            ' them disables the command.
            If Operations.Item(0).GetType.Equals(GetType(ControlValve)) OrElse Operations.Item(0).GetType.Equals(GetType(ReliefValve)) OrElse Operations.Item(0).GetType.Equals(GetType(HorizontalSeparator)) OrElse Operations.Item(0).GetType.Equals(GetType(VerticalSeparator)) Then
                e.CanExecute = False
                Return
            End If
        End If

        ' An empty selection still allows editing when there is an active record, matching the
        ' fallback in ExecutedEditCommand.
        e.CanExecute = (Operations.Count > 0 OrElse UltraListViewNodes.ActiveRecord IsNot Nothing)
    End Sub

    Public Sub ExecutedEditCommand(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Operations = New List(Of UnitOperationBase)
        For Each record In UltraListViewNodes.SelectedItems.Records
            Dim uo As UnitOperationBase = CType(dt.Item(CType(record, DataRecord).DataItemIndex).Value(), UnitOperationBase)
            Operations.Add(uo)
        Next
        If Operations.Count = 0 Then Operations.Add(CType(dt.Item(CType(UltraListViewNodes.ActiveRecord, DataRecord).DataItemIndex).Value, UnitOperationBase))

        RaiseEvent UnitOperationEditorOpening(Operations)
    End Sub
#End Region

#Region "Menu and button Click"

    ' Buttons to add new Nodes to the flowsheet
    Private Sub NodeTypeItem_Click(sender As Object, e As RoutedEventArgs)
        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic)
            Return
        End If

        ' The clicked menu item's Tag holds the Type to create.
        Dim uo = FlarenetApplication.Instance.CreateNewUnitOperationObject(Me, DirectCast(DirectCast(e.Source, MenuItem).Tag, Type), True, True)
        ' The check matches only objects whose runtime type is exactly SourceBase. A new source is
        ' marked Ignored in every scenario except the current one.
        If uo.[GetType]().Equals(GetType(SourceBase)) Then
            For Each scen In FlarenetApplication.Instance.GetScenarios()
                If scen.UID <> FlarenetApplication.Instance.GetCurrentScenario().UID Then
                    scen.GetSourceData(uo.UID).Ignored = True
                End If
            Next
        End If

        AddHandler DirectCast(uo, BaseObject).PropertyChanged, AddressOf UnitOperationChanged
        dt.Add(New TextValuePair(DirectCast(uo, BaseObject).GetTypeDisplayName, uo))
        ' The new pair is last in dt. It is scrolled into view and made the only selected and
        ' active item, so edit and delete act on it.
        UltraListViewNodes.BringDataItemIntoView(dt.Last, False)
        UltraListViewNodes.SelectedItems.Records.Clear()
        UltraListViewNodes.SelectedItems.Records.Add(UltraListViewNodes.GetRecordFromDataItem(dt.Last, False))
        UltraListViewNodes.ActiveDataItem = dt.Last
    End Sub

    Private Sub UltraDropDownButtonAdd_Click(sender As Object, e As RoutedEventArgs) Handles UltraDropDownButtonAdd.Click
        ' The menu is taken from the button's resources once and cached. One routed Click handler
        ' covers every MenuItem in it.
        If noteTypeContextMenu Is Nothing Then
            noteTypeContextMenu = DirectCast(UltraDropDownButtonAdd.Resources("noteTypeContextMenu"), System.Windows.Controls.ContextMenu)
            noteTypeContextMenu.PlacementTarget = UltraDropDownButtonAdd
            noteTypeContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
            noteTypeContextMenu.AddHandler(MenuItem.ClickEvent, New RoutedEventHandler(AddressOf NodeTypeItem_Click))
        End If
        ' StaysOpen is set True while the menu opens and then False, so it closes once the user
        ' clicks elsewhere.
        noteTypeContextMenu.StaysOpen = True
        noteTypeContextMenu.IsOpen = True
        noteTypeContextMenu.StaysOpen = False
    End Sub

    Private Sub UltraListViewNodes_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles UltraListViewNodes.MouseDoubleClick
        ' A double-click goes through the edit command, so the same CanExecute rules decide
        ' whether the editor event is raised.
        If ManagerBase.EditItemCommand.CanExecute(Me, UltraButtonDelete) Then
            ManagerBase.EditItemCommand.Execute(Me, UltraButtonDelete)
        End If
    End Sub

#End Region

End Class
