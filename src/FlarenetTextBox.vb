Imports System.Windows.Controls

''' <summary>A read-only text box showing one model value, bound to FlarenetProperty.</summary>
Public Class FlarenetTextBox
    Inherits TextBox

    ''' <summary>
    ''' Binds two-way by default, and OnFlarenetPropertyChanged copies each new value into Text.
    ''' </summary>
    Public Shared ReadOnly FlarenetPropertyProperty As DependencyProperty = DependencyProperty.Register("FlarenetProperty", GetType(Object), GetType(FlarenetTextBox),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnFlarenetPropertyChanged))

    Public Sub New()
        ' Set in the constructor, so the box only displays, and nothing here writes Text back into
        ' FlarenetProperty.
        IsReadOnly = True
    End Sub

    Public Property FlarenetProperty As Object
        Get
            Return GetValue(FlarenetPropertyProperty)
        End Get
        Set(value As Object)
            SetValue(FlarenetPropertyProperty, value)
        End Set
    End Property

    Private Shared Sub OnFlarenetPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Convert.ToString turns Nothing into an empty string, so clearing the property blanks the
        ' box.
        DirectCast(d, FlarenetTextBox).Text = Convert.ToString(e.NewValue)
    End Sub

End Class
