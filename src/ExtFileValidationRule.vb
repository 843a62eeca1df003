Imports System.Globalization
Imports System.Windows.Controls

''' <summary>A typed file path is valid when it is empty or names an existing file.</summary>
Public Class ExtFileValidationRule
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        Dim path = Convert.ToString(value, cultureInfo)
        If String.IsNullOrWhiteSpace(path) OrElse IO.File.Exists(path) Then Return ValidationResult.ValidResult
        Return New ValidationResult(False, "The file does not exist.")
    End Function

End Class
