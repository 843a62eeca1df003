' Turns a bound value into the string "True" when its text is non-empty and "False" when it is
' empty; conversion back is not supported.
Imports System.Windows.Data

Public Class RowRenameEnableConverter
    Implements IValueConverter


    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Left as Nothing for null or DBNull input.
        Dim result As Object = Nothing

        If Not value Is Nothing And Not IsDBNull(value) Then
            ' CStr turns non-string values into text first, so the number 0 yields "True".
            If Not String.IsNullOrEmpty(CStr(value)) Then
                result = "True"
            Else
                result = "False"
            End If
        End If
        Return result
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
