' Maps an integer binding value to Visible when it equals 4 and to Collapsed for any other
' integer; the conversion works in one direction only.
Imports System.Globalization

Imports System.Windows.Data

Public Class IndexToVisibilityConverter
    Implements IValueConverter
    Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' DirectCast needs a boxed Integer, so a null or any other type throws instead of
        ' collapsing.
        If DirectCast(value, Integer) = 4 Then
            Return Windows.Visibility.Visible
        Else
            Return Windows.Visibility.Collapsed
        End If
    End Function

    Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Binding back from the target is not supported, so any two-way binding that writes back
        ' raises here.
        Throw New NotImplementedException
    End Function
End Class
