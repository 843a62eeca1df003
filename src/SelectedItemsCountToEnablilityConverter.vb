Imports System.Windows.Data
Imports System.Globalization

Public Class SelectedItemsCountToEnablilityConverter
    Implements IValueConverter
    ''' <summary>
    ''' A count of zero or less gives False, so one or more enables. A value that is not an Integer
    ''' throws.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If DirectCast(value, Integer) <= 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The converter is one-way only.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New System.NotImplementedException()
    End Function
End Class
