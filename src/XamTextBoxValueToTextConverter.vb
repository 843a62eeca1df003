' Formats numbers for Infragistics value editors using the format configured for the editor's Tag
' property name, and parses edited text back into a Double.
Imports System.Windows.Data
Imports Infragistics.Windows.Editors
Imports FlarenetFramework

Public Class XamTextBoxValueToTextConverter
    Implements IValueConverter


    ''' <summary>
    ''' Last value parsed by Convert, shared by every binding that uses this converter instance;
    ''' ConvertBack returns it when parsing fails.
    ''' </summary>
    Private _dbvalue As Double
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString) Then
            Return String.Empty
        End If
        Dim parsed As Double
        ' Parses with the current culture; text that does not parse is returned unchanged.
        If Double.TryParse(value.ToString(), parsed) Then
            _dbvalue = parsed
            If Double.IsNaN(_dbvalue) Then
                Return String.Empty
            Else
                ' The binding parameter must be the editor itself, since its Tag names the Pipe
                ' property whose format is used.
                Dim editor As ValueEditor = CType(parameter, ValueEditor)

                If editor.Tag Is Nothing Then
                    Return value.ToString()
                End If

                Dim propname As String = editor.Tag.ToString()
                Dim sFormat As String = XmlUtility.GetFormat("Pipe", propname)

                Return _dbvalue.ToString(sFormat, Globalization.CultureInfo.CurrentCulture.NumberFormat)

            End If
        Else
            Return value.ToString

        End If
    End Function

    ''' <summary>
    ''' Commas become dots before an invariant-culture parse, so "1,5" yields 1.5. Empty text gives
    ''' NaN, which Convert shows as empty, and unparseable text falls back to the last converted
    ''' value.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim val As String = value.ToString().Replace(",", ".")
        If String.IsNullOrEmpty(val) Then
            Return Double.NaN
        End If
        Dim doubleValue As Double

        If Double.TryParse(val, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, doubleValue) Then
            Return doubleValue
        End If

        Return _dbvalue
    End Function


End Class
