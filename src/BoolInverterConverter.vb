Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Negates a Boolean in both directions; any other input gives Nothing.
''' </summary>
Public Class BoolInverterConverter
    Implements IValueConverter

    ''' <summary>
    ''' The targetType, parameter and culture arguments are ignored, so the result is always a
    ''' Boolean whatever the target expects: True gives False, and False gives True.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A boxed Nullable(Of Boolean) that holds a value passes this test, while an empty one
        ' arrives as Nothing and falls through to the Else branch.
        If TypeOf value Is Boolean Then
            Return Not CType(value, Boolean)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' This mirrors Convert, so a round trip restores the source value: True becomes False at the
    ''' target and True again on the way back.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If TypeOf value Is Boolean Then
            Return Not CType(value, Boolean)
        Else
            Return Nothing
        End If
    End Function
End Class
