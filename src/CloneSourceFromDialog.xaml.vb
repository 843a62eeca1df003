' Shows the sources other than the current one, sorted by name, and lets the user pick one to
' clone from. SetItemsSource must be called before the dialog is shown to fill the list. The OK
' command is enabled only while an item is selected. Its handler stores the pick in SelectedItem
' and sets DialogResult to True, while Escape sets it to False and closes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input

Partial Public Class CloneSourceFromDialog
    Inherits Window

    Public Shared OKCommand As New RoutedCommand
    Private _sources As IList(Of FlarenetFramework.SourceBase)


    Public Sub New()
        InitializeComponent()
        Me.CommandBindings.Add(New System.Windows.Input.CommandBinding(CloneSourceFromDialog.OKCommand, AddressOf UltraButtonOk_Click_Command, AddressOf CanExecutedOKCommand))

    End Sub

    Private _selectedItem As FlarenetFramework.UnitOperationBase
    Public Property SelectedItem As FlarenetFramework.SourceBase
        Get
            Return _selectedItem
        End Get
        Private Set(value As FlarenetFramework.SourceBase)
            _selectedItem = value
        End Set
    End Property

    Public Sub SetItemsSource(Of T As FlarenetFramework.SourceBase)(itemssource As IEnumerable(Of T), currentitem As T)

        Dim docs As New List(Of T)
        For Each doc As T In itemssource
            ' The reference comparison keeps the current item out of the list, so a source is
            ' never offered as its own clone source; duplicates are kept.
            If doc IsNot currentitem Then
                docs.Add(doc)
            End If
        Next

        ' Binding the default view instead of the raw list lets the listbox show the
        ' Name-ascending sort.
        Dim view = CollectionViewSource.GetDefaultView(docs)
        view.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
        listbox.ItemsSource = view

    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)

        If e.Key = Key.Escape Then
            Me.DialogResult = False
            Me.Close()
        End If
    End Sub

    Private Sub UltraButtonOk_Click_Command()
        If listbox.SelectedItem IsNot Nothing Then
            Me.SelectedItem = CType(listbox.SelectedItem, FlarenetFramework.SourceBase)
            MyBase.DialogResult = True
        End If
    End Sub

    ''' <summary>
    ''' As OKCommand's CanExecute handler, this keeps OK disabled until at least one item is
    ''' selected.
    ''' </summary>
    Private Sub CanExecutedOKCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)

        If listbox.SelectedItems.Count > 0 Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

End Class
