' STUB: stand-in for the combo editor and its item provider of the WPF editors library.
Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Infragistics.Windows.Editors

    ''' <summary>
    ''' Picks its value from a list: the items of its ItemsProvider, else its ItemsSource. A ComboBoxDataItem
    ''' gives its Value and shows its DisplayText; any other item is its own value. An editable combo also
    ''' takes typed text that matches no item as its value.
    ''' </summary>
    Public Class XamComboEditor
        Inherits ValueEditor

        Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(XamComboEditor),
            New PropertyMetadata(Nothing, AddressOf OnItemsChanged))
        Public Shared ReadOnly ItemsProviderProperty As DependencyProperty = DependencyProperty.Register("ItemsProvider", GetType(ComboBoxItemsProvider), GetType(XamComboEditor),
            New PropertyMetadata(Nothing, AddressOf OnItemsChanged))
        Public Shared ReadOnly IsEditableProperty As DependencyProperty = DependencyProperty.Register("IsEditable", GetType(Boolean), GetType(XamComboEditor))
        Public Shared ReadOnly SelectedItemChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedItemChanged", RoutingStrategy.Bubble,
            GetType(RoutedPropertyChangedEventHandler(Of Object)), GetType(XamComboEditor))

        Friend ReadOnly Box As New ComboBox
        ''' <summary>Set while the editor itself moves the selection to match its value.</summary>
        Private m_Selecting As Boolean

        Public Sub New()
            Present(Box)
            Link(Box, ComboBox.IsEditableProperty, IsEditableProperty)
            Link2(Box, ComboBox.TextProperty, TextProperty)
            AddHandler Box.SelectionChanged, AddressOf OnSelectionChanged
            BindItems()
        End Sub

        Public Custom Event SelectedItemChanged As RoutedPropertyChangedEventHandler(Of Object)
            AddHandler(value As RoutedPropertyChangedEventHandler(Of Object))
                [AddHandler](SelectedItemChangedEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Object))
                [RemoveHandler](SelectedItemChangedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Public Property ItemsSource As IEnumerable
            Get
                Return CType(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public Property ItemsProvider As ComboBoxItemsProvider
            Get
                Return CType(GetValue(ItemsProviderProperty), ComboBoxItemsProvider)
            End Get
            Set(value As ComboBoxItemsProvider)
                SetValue(ItemsProviderProperty, value)
            End Set
        End Property

        Public Property IsEditable As Boolean
            Get
                Return CBool(GetValue(IsEditableProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsEditableProperty, value)
            End Set
        End Property

        Public Property SelectedItem As Object
            Get
                Return Box.SelectedItem
            End Get
            Set(value As Object)
                Box.SelectedItem = value
            End Set
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return Box.SelectedIndex
            End Get
            Set(value As Integer)
                Box.SelectedIndex = value
            End Set
        End Property

        Public Property IsDropDownOpen As Boolean
            Get
                Return Box.IsDropDownOpen
            End Get
            Set(value As Boolean)
                Box.IsDropDownOpen = value
            End Set
        End Property

        Private Shared Sub OnItemsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, XamComboEditor).BindItems()
        End Sub

        ''' <summary>Lists the provider's ItemsSource, else its Items, else this editor's ItemsSource.</summary>
        Private Sub BindItems()
            Dim p = ItemsProvider
            Box.SetBinding(ItemsControl.ItemsSourceProperty, If(p Is Nothing, New Binding("ItemsSource") With {.Source = Me},
                                                                New Binding("ItemsSource") With {.Source = p, .TargetNullValue = p.Items}))
            SelectValue()
        End Sub

        ''' <summary>Selects the item holding the current value (none when no item does).</summary>
        Private Sub SelectValue()
            Dim item = FindItem(Value)
            If item Is Nothing AndAlso IsEditable Then Return
            m_Selecting = True
            Box.SelectedItem = item
            m_Selecting = False
        End Sub

        Private Function FindItem(v As Object) As Object
            If v Is Nothing Then Return Nothing
            For Each item In Box.Items
                Dim iv = ItemValue(item)
                If Equals(iv, v) OrElse (iv IsNot Nothing AndAlso iv.ToString() = v.ToString()) Then Return item
            Next
            Return Nothing
        End Function

        Private Function ItemValue(item As Object) As Object
            Dim d = TryCast(item, ComboBoxDataItem)
            If d IsNot Nothing Then Return d.Value
            Return If(item Is Box.SelectedItem AndAlso Not String.IsNullOrEmpty(Box.SelectedValuePath), Box.SelectedValue, item)
        End Function

        Private Sub OnSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            e.Handled = True
            If Not m_Selecting Then
                BeginEdit()
                If Box.SelectedItem IsNot Nothing Then
                    SetValueFromFace(ItemValue(Box.SelectedItem))
                ElseIf IsEditable Then
                    SetValueFromFace(Text)
                End If
            End If
            [RaiseEvent](New RoutedPropertyChangedEventArgs(Of Object)(If(e.RemovedItems.Count > 0, e.RemovedItems(0), Nothing), Box.SelectedItem, SelectedItemChangedEvent))
        End Sub

        Protected Overrides Function ValueToText(value As Object) As String
            Dim item = FindItem(value)
            If item Is Nothing Then Return MyBase.ValueToText(value)
            Return item.ToString()
        End Function

        ''' <summary>Typed text gives the selected item's value, else (editable) the text itself.</summary>
        Protected Overrides Function TryParse(text As String, ByRef value As Object) As Boolean
            value = If(Box.SelectedItem IsNot Nothing, ItemValue(Box.SelectedItem), If(IsEditable, CObj(text), Me.Value))
            Return True
        End Function

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property Is ValueProperty AndAlso Not IsSettingFromFace Then
                SelectValue()
            ElseIf e.Property Is IsReadOnlyProperty Then
                Box.IsHitTestVisible = Not IsReadOnly
                Box.Focusable = Not IsReadOnly
            End If
        End Sub
    End Class

    ''' <summary>An item of a combo editor: the value it stands for and the text it shows.</summary>
    Public Class ComboBoxDataItem
        Public Sub New(value As Object, displayText As String)
            Me.Value = value
            Me.DisplayText = displayText
        End Sub

        Public ReadOnly Property Value As Object
        Public ReadOnly Property DisplayText As String

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    ''' <summary>Items shared by combo editors: its ItemsSource when set, else its own Items.</summary>
    Public Class ComboBoxItemsProvider
        Inherits DependencyObject

        Private Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(ComboBoxItemsProvider))

        Public Property ItemsSource As IEnumerable
            Get
                Return CType(GetValue(ItemsSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(ItemsSourceProperty, value)
            End Set
        End Property

        Public ReadOnly Property Items As New ObservableCollection(Of ComboBoxDataItem)
    End Class

End Namespace
