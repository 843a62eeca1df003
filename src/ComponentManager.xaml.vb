Imports System.Windows.Controls
Imports FlarenetFramework

''' <summary>
''' The case's components: add a hypothetical one or edit one in the component editor, combine
''' the selected ones in the combination dialog.
''' </summary>
Partial Public Class ComponentManager
    Inherits DialogBase

    ''' <summary>
    ''' The Add and Edit commands come from ManagerBase and are bound here to this dialog's
    ''' handlers. Edit's CanExecute gates both its button and the double-click below. The list is
    ''' filled once the bindings exist.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        CommandBindings.Add(New CommandBinding(ManagerBase.AddItemCommand, AddressOf ExecutedAddCommand))
        CommandBindings.Add(New CommandBinding(ManagerBase.EditItemCommand, AddressOf ExecutedEditCommand, AddressOf CanExecuteEditCommand))
        RefreshList()
    End Sub

    ''' <summary>Shows the case's components again (after an add, an edit or a combination).</summary>
    Private Sub RefreshList()
        ' Clearing the source first makes the list re-read it, because assigning the same
        ' collection again would bring no property change. This also clears the selection, and
        ' SelectionChanged then resets the Combine button.
        UltraListViewComponents.ItemsSource = Nothing
        UltraListViewComponents.ItemsSource = FlarenetApplication.Instance.GetComponents()
    End Sub

    Private Sub ExecutedAddCommand(sender As Object, e As ExecutedRoutedEventArgs)
        ' True opens the editor for a new component. ShowDialog blocks, so the refresh runs after
        ' the editor closes, whatever its result.
        Dim editor As New ComponentEditor(True) With {.Owner = Me}
        editor.ShowDialog()
        RefreshList()
    End Sub

    Private Sub CanExecuteEditCommand(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Exactly one selected item is required, because ExecutedEditCommand reads SelectedItem
        ' alone.
        e.CanExecute = UltraListViewComponents.SelectedItems.Count = 1
    End Sub

    Private Sub ExecutedEditCommand(sender As Object, e As ExecutedRoutedEventArgs)
        Dim editor As New ComponentEditor(DirectCast(UltraListViewComponents.SelectedItem, Component)) With {.Owner = Me}
        editor.ShowDialog()
        RefreshList()
    End Sub

    Private Sub UltraButtonCombine_Click(sender As Object, e As RoutedEventArgs) Handles UltraButtonCombine.Click
        ' The selection is copied into a list when the button is clicked. The button is enabled
        ' only for two or more selected items.
        Dim combination As New ComponentCombination(UltraListViewComponents.SelectedItems.Cast(Of Component).ToList()) With {.Owner = Me}
        combination.ShowDialog()
        RefreshList()
    End Sub

    ''' <summary>Combining needs two selected components at least.</summary>
    Private Sub UltraListViewComponents_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles UltraListViewComponents.SelectionChanged
        UltraButtonCombine.IsEnabled = UltraListViewComponents.SelectedItems.Count > 1
    End Sub

    Private Sub UltraListViewComponents_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles UltraListViewComponents.MouseDoubleClick
        ' A double-click runs the Edit command with UltraButtonEdit as target, so the
        ' single-selection rule applies. With none or several items selected, nothing happens.
        If ManagerBase.EditItemCommand.CanExecute(Nothing, UltraButtonEdit) Then ManagerBase.EditItemCommand.Execute(Nothing, UltraButtonEdit)
    End Sub

End Class
