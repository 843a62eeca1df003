' A dialog that lists every Pipe unit operation in the application, shows for each whether it is a
' tailpipe, and lets the user add pipes, delete them or ask for them to be edited. The grid's data
' source is a collection of TextValuePair entries, each pairing a Yes/No text with its Pipe, and
' every handler finds a pair by the grid record's DataItemIndex. OnInitialized binds the delete
' and edit commands and then loads the pipes. Each listed pipe gets a PropertyChanged handler,
' which is removed when the pipe is deleted or the dialog closes. A change to a pipe's name or
' tailpipe flag refreshes its text and rebinds the grid.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Collections.Generic
Imports Infragistics.Windows.DataPresenter
Imports System.Collections.ObjectModel
Imports FlarenetFramework
Imports FnetResources

Partial Public Class PipeManager
    Inherits DialogBase

#Region " Construction "

    Public Sub New()
        MyBase.New()
        ' The collection must exist before InitializeComponent, because WPF raises OnInitialized
        ' during it and OnInitialized fills this collection.
        dt = New ObservableCollection(Of TextValuePair)

        InitializeComponent()
    End Sub

#End Region ' Construction

#Region " Membership Properties "

    ''' <summary>
    ''' This is the grid's data source, so a record's DataItemIndex is also its position in this
    ''' collection.
    ''' </summary>
    Private dt As ObservableCollection(Of TextValuePair)

#End Region ' Membership Properties

#Region " Commands "

    Private Delegate Sub rebindsourceEventHandler()
    Private Event rebindsource As rebindsourceEventHandler

    Public Event UnitOperationEditorOpening(ByVal operatons As List(Of UnitOperationBase))

    Private Sub GetPipeData()
        ' The grid is detached while pairs are added and reattached once the collection is filled.
        UltraListViewPipes.DataSource = Nothing
        For Each unitOp As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps
            Dim op As Pipe = TryCast(unitOp, Pipe)
            If op IsNot Nothing Then
                AddHandler op.PropertyChanged, AddressOf PipeChanged
                dt.Add(New TextValuePair(CStr(IIf(op.Tailpipe, FnetResources.Resources.Yes, FnetResources.Resources.No)), op))
            End If
        Next
        UltraListViewPipes.DataSource = dt
        ' The rebind handler is attached only here, so no rebinding happens before the pipes have
        ' been loaded.
        AddHandler rebindsource, AddressOf OnRebindSource
    End Sub

    ''' <summary>
    ''' Only name and tailpipe changes are handled. The grid is switched to an empty collection so
    ''' it lets go of the list, and the pair's text is updated, for example to Resources.Yes once
    ''' Tailpipe becomes True. A rebind is then requested. Single throws unless the sender appears
    ''' exactly once in the list.
    ''' </summary>
    Private Sub PipeChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If (e.PropertyName = "Name" OrElse e.PropertyName = "Tailpipe") Then
            Dim tmpDt As ObservableCollection(Of TextValuePair) = New ObservableCollection(Of TextValuePair)
            UltraListViewPipes.DataSource = tmpDt
            Dim pipe As Pipe = CType(sender, Pipe)

            dt.Single(Function(pair) pair.Value Is pipe).Text = CStr(IIf(pipe.Tailpipe, FnetResources.Resources.Yes, FnetResources.Resources.No))
            RaiseEvent rebindsource()
        End If
    End Sub

    Private Sub OnRebindSource()
        ' ApplicationIdle priority puts off the reattach until the dispatcher has finished its
        ' pending work, so the grid redraws with the new text.
        Dispatcher.BeginInvoke(New Action(AddressOf RebindSourceInternal), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub

    Private Sub RebindSourceInternal()
        UltraListViewPipes.DataSource = dt
    End Sub

    ''' <summary>
    ''' Unhooking here stops each pipe's PropertyChanged event from still pointing at this dialog
    ''' after it closes.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        For Each pair As TextValuePair In dt
            RemoveHandler CType(pair.Value, Pipe).PropertyChanged, AddressOf PipeChanged
        Next
        MyBase.OnClosed(e)
    End Sub

    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)
        Me.CommandBindings.Add(New System.Windows.Input.CommandBinding(ManagerBase.DeleteItemCommand, AddressOf ExecutedDeleteCommand, AddressOf CanExecuteDeleteCommand))
        Me.CommandBindings.Add(New System.Windows.Input.CommandBinding(ManagerBase.EditItemCommand, AddressOf ExecutedEditCommand, AddressOf CanExecuteEditCommand))

        GetPipeData()

    End Sub

    ''' <summary>
    ''' Delete is enabled when any records are selected, or when none are but there is an active
    ''' record.
    ''' </summary>
    Public Sub CanExecuteDeleteCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selCount As Integer = UltraListViewPipes.SelectedItems.Records.Count
        e.CanExecute = (selCount > 0) OrElse (UltraListViewPipes.ActiveRecord IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Deletion is refused in dynamic mode and must be confirmed. The pairs are collected before
    ''' anything is removed, because removing from the list while reading records would shift the
    ''' DataItemIndex values still to be read.
    ''' </summary>
    Public Sub ExecutedDeleteCommand(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            MsgBox(ResourcesMessage.Message_Flowsheet_Dynamic)
            Return
        End If
        If MessageBox.Show(ResourcesMessage.Message_Pipe_Delete_Confirmation, ResourcesMessage.Message_Delete_Confirmation_Caption, MessageBoxButton.YesNo) = MessageBoxResult.No Then
            Return
        End If

        Dim listToDelete As List(Of TextValuePair) = New List(Of TextValuePair)

        For Each record As Record In UltraListViewPipes.SelectedItems.Records
            Dim pair As TextValuePair = dt(DirectCast(record, Infragistics.Windows.DataPresenter.DataRecord).DataItemIndex)
            listToDelete.Add(pair)
        Next

        ' If for some reason delete occurred with no selection...
        If listToDelete.Count = 0 Then
            ' With no selection, the active record is used; CanExecuteDeleteCommand only enables
            ' the command when one of the two is present.
            listToDelete.Add(dt(DirectCast(UltraListViewPipes.ActiveRecord, Infragistics.Windows.DataPresenter.DataRecord).DataItemIndex))
        End If
        For Each pair As TextValuePair In listToDelete
            Dim pipe As Pipe = CType(pair.Value, Pipe)
            ' The handler is detached before the pipe is removed from the application and from the
            ' list, so the pipe no longer reports changes to this dialog.
            RemoveHandler pipe.PropertyChanged, AddressOf PipeChanged
            FlarenetApplication.Instance.RemoveUnitOperationObject(Me, pipe, False, False)
            dt.Remove(pair)
        Next
    End Sub

    Public Sub CanExecuteEditCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selCount As Integer = UltraListViewPipes.SelectedItems.Records.Count
        e.CanExecute = (selCount > 0) OrElse (UltraListViewPipes.ActiveRecord IsNot Nothing)
    End Sub

    ''' <summary>
    ''' The selected pipes, or the active one if nothing is selected, are gathered and handed to
    ''' UnitOperationEditorOpening listeners; this dialog does not open an editor itself.
    ''' </summary>
    Public Sub ExecutedEditCommand(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)

        Dim ops As List(Of UnitOperationBase) = New List(Of UnitOperationBase)

        For Each record As Record In UltraListViewPipes.SelectedItems.Records

            Dim pair As TextValuePair = dt(DirectCast(record, Infragistics.Windows.DataPresenter.DataRecord).DataItemIndex)
            ops.Add(CType(pair.Value, Pipe))

        Next

        ' If for some reason edit occurred with no selection...
        If ops.Count = 0 Then
            Dim pair As TextValuePair = dt(DirectCast(UltraListViewPipes.ActiveRecord, Infragistics.Windows.DataPresenter.DataRecord).DataItemIndex)
            ops.Add(CType(pair.Value, Pipe))
        End If

        RaiseEvent UnitOperationEditorOpening(ops)

    End Sub

    Private Sub UltraButtonAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonAdd.Click
        ' Adding is refused in dynamic mode, the same as deleting.
        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            MsgBox(ResourcesMessage.Message_Flowsheet_Dynamic)
            Return
        End If

        ' The new pipe is created through the application and then tracked like the pipes loaded
        ' at start.
        Dim pipe As Pipe = CType(FlarenetApplication.Instance.CreateNewUnitOperationObject(Me, GetType(Pipe), True, True), Pipe)
        AddHandler pipe.PropertyChanged, AddressOf PipeChanged
        dt.Add(New TextValuePair(CStr(IIf(pipe.Tailpipe, FnetResources.Resources.Yes, FnetResources.Resources.No)), pipe))
        ' The new last item is scrolled into view and becomes both the only selected record and
        ' the active record, so Edit and Delete act on it.
        UltraListViewPipes.BringDataItemIntoView(dt.Last, False)
        UltraListViewPipes.SelectedItems.Records.Clear()
        UltraListViewPipes.SelectedItems.Records.Add(UltraListViewPipes.GetRecordFromDataItem(dt.Last, False))
        UltraListViewPipes.ActiveDataItem = dt.Last
    End Sub

    Private Sub UltraButtonOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonClose.Click
        Me.Close()
    End Sub

    Private Sub UltraListViewPipes_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles UltraListViewPipes.MouseDoubleClick
        ' A double-click goes through the edit command and its CanExecute check, so it acts the
        ' same as choosing Edit.
        If (ManagerBase.EditItemCommand.CanExecute(Me, Me.UltraButtonDelete)) Then
            ManagerBase.EditItemCommand.Execute(Me, Me.UltraButtonDelete)
        End If
    End Sub

#End Region ' Commands

End Class
