Imports System.Text.RegularExpressions
Imports FnetResources

Namespace FlarenetFramework

    Partial Public MustInherit Class BaseObject
        ''' <summary>
        ''' Variable key → display name for the formatted variables of a model class: the resource
        ''' text "Property_" &amp; key where there is one, else the key spelled out in words.
        ''' </summary>
        Friend Shared Function DisplayNames(className As String) As IDictionary(Of String, String)
            Dim names As New Dictionary(Of String, String)
            Dim formats As Dictionary(Of String, String) = Nothing
            If FlarenetApplication.Instance.GetPreferences().FormatDictionary.TryGetValue(className, formats) Then
                For Each key In formats.Keys
                    Dim text = ResourceHelper.GetString("Property_" & key)
                    names(key) = If(text = "Property_" & key, Regex.Replace(key, "(?<=[a-z])(?=[A-Z])", " "), text)
                Next
            End If
            Return names
        End Function
    End Class

    ''' <summary>The results of one phase of a pipe's flow; its variables carry formats of their own.</summary>
    Public Class Phase
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return BaseObject.DisplayNames(NameOf(Phase))
        End Function
    End Class

    Partial Public Class Connector
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(Connector))
        End Function
    End Class

    Partial Public Class ControlValve
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(ControlValve))
        End Function
    End Class

    Partial Public Class DpCurve
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(DpCurve))
        End Function
    End Class

    Partial Public Class DpCurvePt
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(DpCurvePt))
        End Function
    End Class

    Partial Public Class Fitting
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(Fitting))
        End Function
    End Class

    Partial Public Class FlareTip
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(FlareTip))
        End Function
    End Class

    Partial Public Class FlowBleed
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(FlowBleed))
        End Function
    End Class

    Partial Public Class HorizontalSeparator
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(HorizontalSeparator))
        End Function
    End Class

    Partial Public Class OrificePlate
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(OrificePlate))
        End Function
    End Class

    Partial Public Class Pipe
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(Pipe))
        End Function
    End Class

    Partial Public Class ReliefValve
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(ReliefValve))
        End Function
    End Class

    Partial Public Class Result
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(Result))
        End Function
    End Class

    Partial Public Class SourceData
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(SourceData))
        End Function
    End Class

    Partial Public Class Tee
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(Tee))
        End Function
    End Class

    Partial Public Class VerticalSeparator
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(VerticalSeparator))
        End Function
    End Class

End Namespace
