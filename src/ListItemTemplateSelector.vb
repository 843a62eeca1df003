' Picks the list-item template by matching string items against six fixed category names. Those
' names get HeaderTemplate, and every other item, including anything that is not a string, gets
' NormalTemplate.
Imports System.Windows
Imports System.Windows.Controls

Public Class ListItemTemplateSelector
    Inherits DataTemplateSelector

    Public Property HeaderTemplate() As System.Windows.DataTemplate
    Public Property EnhancedTemplate() As System.Windows.DataTemplate
    Public Property NormalTemplate() As System.Windows.DataTemplate


    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As System.Windows.DataTemplate
        ' TryCast yields Nothing for non-string items, and Nothing matches none of the names, so
        ' such items take NormalTemplate.
        Dim itemText As String = TryCast(item, String)
        If itemText = "General" Or itemText = "Control Value Related" Or itemText = "Heaters and Coolers" Then
            Return HeaderTemplate
        ElseIf itemText = "Flare" Or itemText = "Reaction/Mixing" Or itemText = "Distillation Column/Tower" Then
            Return HeaderTemplate
        Else
            Return NormalTemplate
        End If
    End Function
End Class
