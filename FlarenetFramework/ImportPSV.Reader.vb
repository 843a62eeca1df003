' STAND-IN: the relief-valve importers' reader of the simulator case's safety data (the relief
' valves and their relieving scenarios), through the simulator's COM automation object.
Namespace FlarenetFramework

    Partial Public MustInherit Class ImportPSVBase

        Private m_Case As Object

        Public Overrides ReadOnly Property HasSourceObject As Boolean
            Get
                Return m_Case IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Opens ModelFileName in the simulator and builds one map per relief valve, with one
        ''' scenario map per relieving scenario (its data and the composition set ComponentDataIndex).
        ''' </summary>
        Public Function LoadSafetyCase() As PSVImportStatus
            Clear()
            Try
                m_Case = OpenCase(ModelFileName)
            Catch ex As Exceptions.ApplicationException
                Return PSVImportStatus.FAILED
            End Try
            If m_Case.ReliefValves.Count = 0 Then Return PSVImportStatus.MDB_NOT_FOUND
            For Each valve In m_Case.ReliefValves
                OnProgress("Loading " & valve.Name)
                Dim map As New SimulatorFntPSVMap(valve.Name)
                For Each simScenario In valve.Scenarios
                    Dim relief = simScenario.Relief
                    Dim scenarioMap As New SimulatorFntPSVScenarioMap(simScenario.Name, simScenario.ScenarioType, simScenario.IsSizingCase) With {
                        .MassFlow = relief.MassFlow, .RelievingPressure = relief.Pressure, .RelievingTemperature = relief.Temperature, .MolWt = relief.MolecularWeight}
                    Dim fractions = StreamComposition(relief, ComponentDataIndex)
                    If fractions IsNot Nothing Then
                        For Each pair In fractions
                            scenarioMap.Components(pair.Key) = pair.Value
                        Next
                    End If
                    map.ScenarioMaps.Add(scenarioMap)
                Next
                PSVMaps.Add(map)
            Next
            Return PSVImportStatus.OK
        End Function

        ''' <summary>Lets go of the simulator case opened by LoadSafetyCase.</summary>
        Public Sub ClearTemporaryFiles() Implements IImportPSV.ClearTemporaryFiles
            m_Case = Nothing
        End Sub

    End Class

End Namespace
