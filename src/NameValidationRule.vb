Imports System.Globalization
Imports System.Windows.Controls

''' <summary>
''' A name must not be empty, start or end with a space, or be longer than 28 characters.
''' </summary>
Public Class NameValidationRule
    Inherits ValidationRule

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        Dim name = CStr(value)
        If String.IsNullOrEmpty(name) Then
            Return New ValidationResult(False, FnetResources.Resources.Editor_NameCannotBeEmpty)
        ElseIf name.StartsWith(" ") OrElse name.EndsWith(" ") Then
            Return New ValidationResult(False, FnetResources.Resources.Editor_NameCannotHaveHeadOrTailSpaces)
        ElseIf name.Length > 28 Then
            Return New ValidationResult(False, FnetResources.Resources.Editor_Name_InvalidLength)
        End If
        Return ValidationResult.ValidResult
    End Function

End Class
