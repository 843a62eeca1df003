' Lets the user rename, delete and reorder the saved viewports in the application preferences,
' editing that shared list directly. Each button handler reads the list box selection and changes
' the preferences list at that position. Renaming goes through the SaveViewport dialog and applies
' only the name it hands back.
Imports System.Collections.Generic
Imports FlarenetFramework
Public Class ManageViewport


    Public Sub New()
        InitializeComponent()
        ViewportListBox.ItemsSource = FlarenetApplication.Instance.GetPreferences().ViewPortsList

        ViewportListBox.DisplayMemberPath = "Name"
    End Sub


    Private Sub RenameViewBtn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RenameViewBtn.Click
        If Not ViewportListBox.SelectedItem Is Nothing Then
            ' False opens the dialog in rename mode, with the rename title and button text.
            Dim ViewportDialog = New WpfDialogs.SaveViewport(False, ViewportListBox.SelectedIndex)
            ViewportDialog.ShowInTaskbar = False
            ViewportDialog.Owner = Me
            ViewportDialog.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            ViewportDialog.ShowDialog()

            ' ViewName is set only when OK is pressed with non-empty text, so closing the dialog
            ' any other way leaves the name unchanged.
            If Not String.IsNullOrEmpty(ViewportDialog.ViewName) Then
                FlarenetApplication.Instance.GetPreferences().ViewPortsList(ViewportListBox.SelectedIndex).Name = ViewportDialog.ViewName
            End If
        End If
    End Sub

    Private Sub DeleteViewBtn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeleteViewBtn.Click
        If Not ViewportListBox.SelectedItem Is Nothing Then
            FlarenetApplication.Instance.GetPreferences().ViewPortsList.Remove(ViewportListBox.SelectedItem)
        End If
    End Sub 'DeleteViewBtn_Click

    Private Sub MoveupViewBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MoveupViewBtn.Click
        ' Index 0 is excluded because moving the first item up would insert at -1.
        If Not ViewportListBox.SelectedItem Is Nothing AndAlso ViewportListBox.SelectedIndex > 0 Then
            Dim SelectedItem As ViewPort
            SelectedItem = ViewportListBox.SelectedItem
            ' The index is saved before Remove, since removing the selected item changes the
            ' selection; an item at index 2 is removed, then inserted at 1.
            Dim SelectedIndex As Integer
            SelectedIndex = ViewportListBox.SelectedIndex
            FlarenetApplication.Instance.GetPreferences().ViewPortsList.Remove(ViewportListBox.SelectedItem)
            FlarenetApplication.Instance.GetPreferences().ViewPortsList.Insert(SelectedIndex - 1, SelectedItem)
            ' Reselecting by reference keeps the moved item selected for repeated clicks.
            ViewportListBox.SelectedItem = SelectedItem
        End If
    End Sub

    Private Sub MovedownViewBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MovedownViewBtn.Click
        ' ViewportListBox_SelectionChanged disables this button when the last item is selected.
        If Not ViewportListBox.SelectedItem Is Nothing Then
            Dim SelectedItem As ViewPort
            SelectedItem = ViewportListBox.SelectedItem
            Dim SelectedIndex As Integer
            SelectedIndex = ViewportListBox.SelectedIndex
            FlarenetApplication.Instance.GetPreferences().ViewPortsList.Remove(ViewportListBox.SelectedItem)
            ' With four items, the item at index 1 is removed and then inserted at 2, one place
            ' lower.
            FlarenetApplication.Instance.GetPreferences().ViewPortsList.Insert(SelectedIndex + 1, SelectedItem)
            ViewportListBox.SelectedItem = SelectedItem
        End If
    End Sub


    Private Sub CloseBtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CloseBtn.Click
        Me.Close()
    End Sub

    Private Sub ViewportListBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' With an empty list both sides are -1, so the button is also disabled.
        If ViewportListBox.SelectedIndex = ViewportListBox.Items.Count - 1 Then
            MovedownViewBtn.IsEnabled = False
        Else
            MovedownViewBtn.IsEnabled = True
        End If
    End Sub
End Class
