' Turns a bound value into display text and parses edited text back into a Double. Convert treats
' the text as a number under the current culture and keeps the last parsed number in _dbvalue.
' ConvertBack returns that stored number when its input does not parse. This makes the converter's
' results depend on the order of earlier calls on the same instance.
Imports System.Globalization
Imports System.Windows.Data

Public Class XamEditBoxValueToTextConverter
    Implements IValueConverter

    Private _dbvalue As Double


    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
       
        Dim objValue As Object
        objValue = value
        ''''' current NumberDecimalSeparator
        Dim NumberDecimalSeparator As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString()) Then
            Return String.Empty
        End If
        ' In comma-decimal cultures this rewrites "1.5" as "1,5", so the culture-sensitive
        ' TryParse below accepts a dot-formatted value.
        If (value IsNot Nothing AndAlso NumberDecimalSeparator.Equals(",")) Then
            value = value.ToString().Replace(".", ",")
        End If
        Dim parsed As Double
        If Double.TryParse(value.ToString(), parsed) Then
            _dbvalue = parsed

            If (Double.IsNaN(_dbvalue)) Then
                Return String.Empty
            ElseIf (value.ToString().Split(CChar(NumberDecimalSeparator)).Length > 1) Then
                Dim formatstring As String
                formatstring = "0."
                For i As Integer = 1 To value.ToString().Split(CChar(NumberDecimalSeparator))(value.ToString().Split(CChar(NumberDecimalSeparator)).Length - 1).Length
                    formatstring = formatstring + "0"

                Next
                Return Format(_dbvalue, formatstring)
            End If
            Return _dbvalue.ToString()
        End If
        ' Unparseable input comes back unchanged as its original text.
        Return objValue.ToString()


    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Commas become dots, and parsing uses the invariant culture, so "3,25" gives 3.25; empty
        ' text gives NaN, which Convert shows as blank.
        Dim str As String = value.ToString().Replace(",", ".")
        If String.IsNullOrEmpty(str) Then
            Return Double.NaN
        End If
        Dim tmpvalue As Double
        If Double.TryParse(str, NumberStyles.Any, CultureInfo.InvariantCulture, tmpvalue) Then
            Return tmpvalue
        Else
            ' Failed parses return the last value that Convert parsed.
            Return _dbvalue
        End If

End Function
End Class
