Imports System.Globalization
Imports System.Windows.Data

Namespace FnetUtilities

    ''' <summary>
    ''' Binds a radio button to one value: checked while the value equals the parameter; checking
    ''' it gives the parameter back, unchecking changes nothing.
    ''' </summary>
    Public Class ConditionalBooleanConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return value IsNot Nothing AndAlso value.Equals(parameter)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return If(Object.Equals(value, True), parameter, Binding.DoNothing)
        End Function

    End Class

End Namespace
