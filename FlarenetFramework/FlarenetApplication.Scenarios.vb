Namespace FlarenetFramework

    Partial Public Class FlarenetApplication

        ''' <summary>
        ''' Removes the scenario from the open case, but never the case's last one. When it was the
        ''' current one, the first remaining scenario becomes current and is announced.
        ''' </summary>
        Public Sub RemoveScenario(s As Scenario)
            Dim list = CurrentCase.ScenManager
            If list.Scenarios.Count <= 1 OrElse Not list.Scenarios.Remove(s) Then Return
            CurrentCase.IsDirty = True
            If list.CurrentScenario Is s Then
                list.CurrentScenario = list.Scenarios(0)
                CurrentCase.SubmitCurrentScenarioChanges(Me)
            End If
        End Sub

    End Class

    Partial Public Class FlarenetCase

        ''' <summary>Raised by SubmitCurrentScenarioChanges with the current scenario; views and results refresh on it.</summary>
        Public Event CurrentScenarioChanged(sender As Object, scenario As Scenario)

        ''' <summary>Announces the current scenario after it was set.</summary>
        Public Sub SubmitCurrentScenarioChanges(sender As Object)
            RaiseEvent CurrentScenarioChanged(sender, CurrentScenario)
        End Sub

    End Class

End Namespace
