Imports System.Windows
Imports FlarenetFramework

''' <summary>Shows the open case's model-consistency messages (FlarenetCase.CheckModel), as after an import.</summary>
Public Class ModelCheck

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        ' Without an open case there is nothing to check, so an empty list is used instead of
        ' CheckModel.
        Dim messages = If(FlarenetApplication.Instance.IsCaseExists, FlarenetApplication.Instance.CurrentCase.CheckModel(), New List(Of String))
        ' An empty result still shows one line, so the list is never blank.
        If messages.Count = 0 Then messages.Add("No problems were found.")
        ListBoxMessages.ItemsSource = messages
    End Sub

    Private Sub UltraButtonClose_Click(sender As Object, e As RoutedEventArgs) Handles UltraButtonClose.Click
        Close()
    End Sub

End Class
