' An ItemsControl that shows each item as a RadioButton and exposes the checked item as
' SelectedItem. Each generated button's IsChecked is two-way bound to SelectedItem through a
' ConditionalBooleanConverter, with the item itself as the converter parameter. A group name
' unique to each instance keeps two RadioBoxes independent of each other. Every change of
' SelectedItem raises the bubbling ItemSelected event.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Shapes
Imports FnetUtilities

Public Class RadioBox
    Inherits ItemsControl

    ''' <summary>
    ''' Prefix of the group name given to generated containers; each RadioBox instance adds its own
    ''' suffix, so WPF treats only the buttons of one instance as a single exclusive group.
    ''' </summary>
    Private Const RadioGroupName As String = "RadioBoxItemGroupName"
    ''' <summary>
    ''' The "N" format gives 32 hex digits without hyphens, generated once per instance.
    ''' </summary>
    Private ReadOnly instanceGroupName As String = RadioGroupName & System.Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' One converter serves every container; the item passed as ConverterParameter tells them
    ''' apart.
    ''' </summary>
    Private aConditionalBooleanConverter As New ConditionalBooleanConverter

    Public Shared ReadOnly SelectedItemProperty As DependencyProperty = _
        DependencyProperty.Register("SelectedItem", _
        GetType(Object), GetType(RadioBox), _
        New FrameworkPropertyMetadata(Nothing, AddressOf SelectedItemPropertyChanged))

    Public Property SelectedItem() As Object
        Get
            Return Me.GetValue(SelectedItemProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(SelectedItemProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Fires for any value change, whether it is set in code or by a button through its binding.
    ''' </summary>
    Private Shared Sub SelectedItemPropertyChanged(ByVal d As System.Windows.DependencyObject, e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim selectionRadioBox = TryCast(d, RadioBox)
        If selectionRadioBox IsNot Nothing Then
            selectionRadioBox.RaiseEvent(New RoutedEventArgs(RadioBox.ItemSelectedEvent))
        End If
    End Sub

    Public Shared ReadOnly ItemSelectedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("ItemSelected", _
        RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(RadioBox))

    Public Custom Event ItemSelected As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(ItemSelectedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(ItemSelectedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' RadioButton items are used as they are and do not receive the generated group name, though
    ''' they are still bound in PrepareContainerForItemOverride.
    ''' </summary>
    Protected Overrides Function IsItemItsOwnContainerOverride(ByVal item As Object) As Boolean

        Return TypeOf item Is RadioButton
    End Function

    Protected Overrides Function GetContainerForItemOverride() As DependencyObject

        Return New RadioButton() With { _
          .GroupName = instanceGroupName}
    End Function

    Protected Overrides Sub PrepareContainerForItemOverride(ByVal element As System.Windows.DependencyObject, ByVal item As Object)
        MyBase.PrepareContainerForItemOverride(element, item)

        ' The binding's source is this control, so checking a button writes back to SelectedItem.
        Dim itemBinding = New Binding() With { _
            .Source = Me, _
            .Path = New PropertyPath("SelectedItem"), _
            .Mode = BindingMode.TwoWay, _
            .Converter = aConditionalBooleanConverter, _
            .ConverterParameter = item _
        }

        CType(element, RadioButton).SetBinding(ToggleButton.IsCheckedProperty, itemBinding)
    End Sub
End Class
