' Shows scenarios as checkable rows and returns the ones the user ticks. SetItemsSource must be
' called first: it wraps each scenario in an ItemObject, pre-checks and locks the current one, and
' binds a sorted view to the list box. Checkbox changes are copied back onto those wrappers. The
' OK command becomes available only when some unlocked row is checked, and on execution it fills
' SelectedItems and accepts the dialog, while Escape cancels it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports FlarenetFramework
Imports Infragistics.Windows.DataPresenter

''' <summary>
''' Interaction logic for CopyToFormDialog.xaml
''' </summary>
Public Class CopyToFormDialog
    Inherits Window

    Private _sources As IList(Of SourceBase)
    Public Shared OKCommand As New RoutedCommand()

    Public Sub New()
        InitializeComponent()
        ' Binding per instance makes OK's availability depend on this dialog's ListItem.
        Me.CommandBindings.Add(New CommandBinding(OKCommand, AddressOf UltraButtonOk_Click_Command, AddressOf CanExecutedOKCommand))
    End Sub

    Private _selectedItems As New List(Of Scenario)
    Public Property SelectedItems() As List(Of Scenario)
        Get
            Return _selectedItems
        End Get
        Private Set(ByVal value As List(Of Scenario))
            _selectedItems = value
        End Set
    End Property

    Private ListItem As New List(Of ItemObject)
    Public Sub SetItemsSource(Of T As Scenario)(itemssource As IEnumerable(Of T), currentitem As T)
        For Each item As Scenario In itemssource
            Dim Newitem As New ItemObject
            ' Matching is by Name, so every scenario sharing the current name is locked and later
            ' excluded.
            If (item.Name = currentitem.Name) Then
                Newitem.IsChecked = True
                Newitem.IsEnable = False
            Else
                Newitem.IsChecked = False
                Newitem.IsEnable = True
            End If
            Newitem.Name = item.Name
            Newitem.Item = item
            ' Entries are appended, so a second call adds to earlier ones instead of replacing
            ' them.
            ListItem.Add(Newitem)
        Next
        Dim view = CollectionViewSource.GetDefaultView(ListItem)
        ' Descending on a Boolean puts True first, so locked rows appear at the top.
        view.SortDescriptions.Add(New ComponentModel.SortDescription("IsChecked", ComponentModel.ListSortDirection.Descending))
        listbox.ItemsSource = view
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Input.KeyEventArgs)
        MyBase.OnKeyDown(e)
        If (e.Key = System.Windows.Input.Key.Escape) Then
            DialogResult = False
            Me.Close()
        End If
    End Sub

    Private Sub CheckBoxIsCopy_Checked(sender As Object, e As RoutedEventArgs)
        ' The checkbox's templated parent holds the ItemObject, whose IsChecked the OK logic
        ' reads.
        Dim cb = CType(e.OriginalSource, CheckBox)
        Dim cp = CType(cb.TemplatedParent, Controls.ContentPresenter)
        Dim initem = CType(cp.Content, ItemObject)
        ListItem(ListItem.IndexOf(initem)).IsChecked = cb.IsChecked.Value
    End Sub

    Private Sub UltraButtonOk_Click_Command()
        If Not (ListItem Is Nothing) Then
            For Each item In ListItem
                ' With A current and B and C ticked, SelectedItems receives B and C.
                If item.IsChecked AndAlso item.IsEnable Then
                    SelectedItems.Add(item.Item)
                End If
            Next
            DialogResult = True
        End If
    End Sub

    Private Sub CanExecutedOKCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        ' An empty list or one with only locked rows keeps OK disabled.
        e.CanExecute = False
        For Each item In ListItem
            If item.IsChecked AndAlso item.IsEnable Then
                e.CanExecute = True
                Return
            End If
        Next
    End Sub
End Class

Public Class ItemObject
    Public Property IsChecked() As Boolean
    Public Property IsEnable() As Boolean
    Public Property Item() As Scenario
    Public Property Name() As String
End Class
