Imports System.Windows

Partial Public Class FlarenetEditBox

    ''' <summary>
    ''' The combo items bound from XAML (PipeEditor's nominal-size and schedule lists); each new
    ''' list becomes the DataSource.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(FlarenetEditBox),
        New PropertyMetadata(Nothing, Sub(d, e) CType(d, FlarenetEditBox).DataSource = e.NewValue))

    Public Property ItemsSource() As IEnumerable
        Get
            Return CType(GetValue(ItemsSourceProperty), IEnumerable)
        End Get
        Set(value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

End Class
