' Lists the supplied components so the user can choose one to combine the others into, then asks
' the current case's component manager to combine them on the chosen basis. The list fills on
' Loaded. OK is disabled unless there are at least two components. The caller's list is changed,
' because the chosen component is removed from it.
Imports System
Imports System.Windows
Imports System.Collections.Generic
Imports System.Windows.Controls

Partial Public Class ComponentCombination
    Inherits WpfDialogs.DialogBase
    Private m_Comps As IList(Of FlarenetFramework.Component)
    Public Sub New(ByVal comps As IList(Of FlarenetFramework.Component))
        m_Comps = comps
        InitializeComponent()
    End Sub

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded
        Dim item As ListBoxItem = Nothing
        For Each comp As FlarenetFramework.Component In m_Comps
            item = New ListBoxItem
            item.Content = comp.Name.Trim
            item.Tag = comp
            UltraListViewAvailable.Items.Add(item)
        Next

        ' Preselecting the first item means SelectedItem is set whenever OK can be clicked.
        If m_Comps.Count > 1 Then
            UltraListViewAvailable.SelectedIndex = 0
        Else
            UltraButtonOK.IsEnabled = False
        End If

    End Sub

    Private Sub UltraButtonOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonOK.Click
        Dim combinda As FlarenetFramework.Component = DirectCast(UltraListViewAvailable.SelectedItem.tag, FlarenetFramework.Component)
        ' After removal, m_Comps holds only the other components, which become the second argument
        ' to CombineComponents.
        m_Comps.Remove(combinda)
        Dim basis As Integer
        ' The basis is the Tag of whichever option is checked, and it stays 0 if none is.
        If OptionSetMass.IsChecked.GetValueOrDefault Then
            basis = CInt(OptionSetMass.Tag)
        ElseIf OptionSetMolar.IsChecked.GetValueOrDefault Then
            basis = CInt(OptionSetMolar.Tag)
        ElseIf OptionSetSource.IsChecked.GetValueOrDefault Then
            basis = CInt(OptionSetSource.Tag)
        End If
        FlarenetFramework.FlarenetApplication.Instance.CurrentCase.CompManager.CombineComponents(combinda, m_Comps, basis)
        Me.Close()
    End Sub
End Class
