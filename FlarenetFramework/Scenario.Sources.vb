Namespace FlarenetFramework

    Partial Public Class Scenario

        ''' <summary>The data of every source in this scenario.</summary>
        Public ReadOnly Property SourceData As IEnumerable(Of SourceData)
            Get
                Return SourceDataMap.Values
            End Get
        End Property

        ''' <summary>
        ''' Takes other's pressure and a copy of each of its sources' data (a source this scenario
        ''' lacks gets a new copy); the name and the data's scenario names stay.
        ''' </summary>
        Public Sub CopyFrom(other As Scenario)
            Pressure.InternalValue = other.Pressure.InternalValue
            For Each pair In other.SourceDataMap
                Dim data As SourceData = Nothing
                If Not SourceDataMap.TryGetValue(pair.Key, data) Then
                    data = New SourceData() With {.ScenarioName = Name}
                    SourceDataMap.Add(pair.Key, data)
                End If
                data.CopyFrom(pair.Value)
            Next
        End Sub

    End Class

    Partial Public Class ScenarioList

        ''' <summary>Gives a new scenario data for each source of the case.</summary>
        Private Function WithSourceData(s As Scenario) As Scenario
            For Each source In m_Case.GetUnitOperations(Of SourceBase)()
                s.SourceDataMap(source.UID) = New SourceData() With {.ScenarioName = s.Name}
            Next
            Return s
        End Function

    End Class

    Partial Public Class FlarenetCase

        ''' <summary>The case's nodes of type T, in the order they were added.</summary>
        Public Function GetUnitOperations(Of T As UnitOperationBase)() As IEnumerable(Of T)
            Return UnitOps.OfType(Of T)().ToList()
        End Function

    End Class

End Namespace
