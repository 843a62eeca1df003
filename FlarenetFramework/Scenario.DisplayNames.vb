Namespace FlarenetFramework

    Partial Public Class Scenario

        ''' <summary>Variable key → display name (the variable formats dialog).</summary>
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return New Dictionary(Of String, String) From {{"Name", "Name"}, {"Pressure", "Pressure"}}
        End Function

    End Class

End Namespace
