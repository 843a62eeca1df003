' Turns a collection of scenario mapping rows into a Boolean validity flag; the conversion works
' one way only.
Imports System
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class BoolMappingRuleCollectionConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        ' Anything other than a row collection, and a collection of exactly one row, gives False.
        ' An empty collection skips the loop and gives True.
        If TypeOf value Is ObservableCollection(Of ScenarioMappingRuleItem) Then
            Dim mappedRules As ObservableCollection(Of ScenarioMappingRuleItem) = CType(value, ObservableCollection(Of ScenarioMappingRuleItem))
            If mappedRules.Count = 1 Then
                Return False

            Else

                Dim inputValueValid As Boolean = True
                ' Masked rows are skipped. Any other row fails if its scenario is missing from its
                ' non-null list, or if its criterion is empty or whitespace. With rows A
                ' (criterion "x") and one blank row the result is True; with A's criterion "  " it
                ' is False.
                For Each scenarioRc As ScenarioMappingRuleItem In mappedRules
                    If scenarioRc IsNot Nothing AndAlso Not scenarioRc.MaskType _
                        AndAlso ((scenarioRc.FntScenarioList IsNot Nothing AndAlso Not scenarioRc.FntScenarioList.Contains(scenarioRc.FntScenario)) OrElse _
                        String.IsNullOrEmpty(scenarioRc.Criterion) OrElse _
                        String.IsNullOrWhiteSpace(scenarioRc.Criterion)) _
                        Then

                        inputValueValid = False
                        Exit For
                    End If
                Next
                Return inputValueValid
            End If
        Else
            Return False
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return New NotSupportedException
    End Function
End Class
