Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' WPF calls SelectStyle for each item container the list generates, passing in the data item and
''' its container.
''' </summary>
Public Class ListBoxItemStyleSelector
    Inherits StyleSelector

    Public Property HeaderStyle() As System.Windows.Style
    Public Property EnhancedStyle() As System.Windows.Style
    Public Property NormalStyle() As System.Windows.Style


    ''' <summary>
    ''' Always returns HeaderStyle, whatever the item.
    ''' </summary>
    Public Overrides Function SelectStyle(item As Object, container As DependencyObject) As System.Windows.Style
        ' If HeaderStyle was never set, this returns Nothing, and the container keeps its default
        ' style.
        Return HeaderStyle
    End Function
End Class
