Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Boolean to opacity: enabled (True) is fully opaque, disabled is half transparent.
''' </summary>
Public Class ControlOpacityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is Boolean AndAlso Not CBool(value), 0.5, 1.0)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class

''' <summary>
''' A scale factor from a size: the value, capped at the number given as parameter.
''' </summary>
Public Class ScaleTransformConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim size = System.Convert.ToDouble(value, culture)
        If parameter IsNot Nothing Then size = Math.Min(size, System.Convert.ToDouble(parameter, culture))
        Return size
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class
