Namespace FlarenetFramework

    Partial Public Class FlarenetApplication

        ''' <summary>Takes the scenario (with its source data) out of the open case; the first scenario left becomes current if it was.</summary>
        Public Sub RemoveScenario(s As Scenario)
            Dim list = CurrentCase.ScenManager
            list.Scenarios.Remove(s)
            If list.CurrentScenario Is s Then list.CurrentScenario = list.Scenarios.FirstOrDefault()
        End Sub

    End Class

End Namespace
