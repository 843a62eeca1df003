Imports System.Globalization
Imports System.Windows.Data

Namespace FnetUtilities

    ''' <summary>
    ''' Checks a radio button when the bound value equals the button's parameter; checking it
    ''' writes the parameter back, unchecking writes nothing.
    ''' </summary>
    Public Class ConditionalBooleanConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return value IsNot Nothing AndAlso value.Equals(parameter)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return If(CBool(value), parameter, Binding.DoNothing)
        End Function
    End Class
End Namespace
