Imports FlarenetFramework

''' <summary>The case's scenario list rules used by ScenarioManager.</summary>
<Collection("FlarenetApplication")>
Public Class ScenarioTests

    ''' <summary>
    ''' The application is one shared instance, which is why this class sits in the shared xUnit
    ''' collection.
    ''' </summary>
    Private ReadOnly m_App As FlarenetApplication = FlarenetApplication.Instance

    ''' <summary>A new case with scenarios "Scenario 1" .. "Scenario n".</summary>
    Private Function NewCase(n As Integer) As FlarenetCase
        ' A new case starts with "Scenario 1", and each CreateScenario(Nothing, …) supplies the
        ' next default name: n = 3 gives Scenario 1 to 3, and n = 1 adds none.
        Dim c = m_App.NewCase()
        For i = 2 To n
            c.ScenManager.AddScenario(c.ScenManager.CreateScenario(Nothing, True))
        Next
        Return c
    End Function

    Private Function Names(c As FlarenetCase) As String()
        Return c.GetScenarios().Select(Function(s) s.Name).ToArray()
    End Function

    <Fact>
    Public Sub AddCopyOfActive_TakesItsDataWithResultsCleared()
        Dim c = NewCase(1)
        ' The valve gets source data in the first scenario, keyed by its UID.
        Dim valve = DirectCast(m_App.CreateNewUnitOperationObject(Me, GetType(ReliefValve), True, True), ReliefValve)
        Dim source = c.GetScenarios()(0).GetSourceData(valve.UID)
        source.MassFlow.InternalValue = 5000
        source.PresCalc.InternalValue = 150
        source.HasProblemPres = True
        ' The steps of ScenarioManager's Add.
        Dim copy = c.ScenManager.CreateScenario(Nothing, True)
        ' Inputs such as the 5000 mass flow are copied, while ClearResults resets PresCalc to
        ' -32767 and clears HasProblemPres; the original keeps 150, so the copy owns its own
        ' items.
        copy.CopyFrom(c.GetScenarios()(0))
        For Each item In copy.SourceData
            item.ScenarioName = copy.Name
            item.ClearResults()
        Next
        ' Adding the scenario does not change the current scenario.
        c.ScenManager.AddScenario(copy)
        Dim copied = copy.GetSourceData(valve.UID)
        Assert.Equal({"Scenario 1", "Scenario 2"}, Names(c))
        Assert.Equal(5000, copied.MassFlow.InternalValue, 9)
        Assert.Equal(-32767.0, copied.PresCalc.InternalValue)
        Assert.False(copied.HasProblemPres)
        Assert.Equal("Scenario 2", copied.ScenarioName)
        Assert.Equal(150, source.PresCalc.InternalValue, 9)
        Assert.Same(c.GetScenarios()(0), c.CurrentScenario)
    End Sub

    <Fact>
    Public Sub RemoveScenario_NeverTheLast()
        Dim c = NewCase(2)
        m_App.RemoveScenario(c.GetScenarios()(1))
        ' With only one scenario left, this call removes nothing, because the last scenario is
        ' never removed.
        m_App.RemoveScenario(c.GetScenarios()(0))
        Assert.Equal({"Scenario 1"}, Names(c))
        Assert.Same(c.GetScenarios()(0), c.CurrentScenario)
    End Sub

    <Fact>
    Public Sub RemoveScenario_Current_FirstRemainingBecomesCurrentAndIsAnnounced()
        Dim c = NewCase(3)
        Dim announced As Scenario = Nothing
        AddHandler c.CurrentScenarioChanged, Sub(sender, s) announced = s
        c.CurrentScenario = c.GetScenarios()(0)
        ' Removing the current scenario makes the first remaining one current, raises
        ' CurrentScenarioChanged with it, and marks the case dirty.
        m_App.RemoveScenario(c.GetScenarios()(0))
        Assert.Equal({"Scenario 2", "Scenario 3"}, Names(c))
        Assert.Same(c.GetScenarios()(0), c.CurrentScenario)
        Assert.Same(c.CurrentScenario, announced)
        Assert.True(c.IsDirty)
    End Sub

    <Fact>
    Public Sub SubmitCurrentScenarioChanges_AnnouncesTheNewCurrent()
        Dim c = NewCase(2)
        Dim sender As Object = Nothing
        Dim announced As Scenario = Nothing
        AddHandler c.CurrentScenarioChanged, Sub(o, s)
                                                 sender = o
                                                 announced = s
                                             End Sub
        c.CurrentScenario = c.GetScenarios()(1)
        ' This raises CurrentScenarioChanged with the given argument as sender and the current
        ' scenario as the event value.
        c.SubmitCurrentScenarioChanges(Me)
        Assert.Same(Me, sender)
        Assert.Equal("Scenario 2", announced.Name)
    End Sub

    <Fact>
    Public Sub ClearAndAddInNewOrder_RewritesTheOrderAndKeepsCurrent()
        Dim c = NewCase(3)
        c.CurrentScenario = c.GetScenarios()(1)
        c.GetScenarios()(0).Name = "Zulu"
        ' Sorted by name, as ScenarioManager rewrites it after a column sort.
        Dim sorted = c.GetScenarios().OrderBy(Function(s) s.Name).ToList()
        ' Clearing and re-adding the same objects rewrites the order; the current scenario is kept
        ' by reference, so it stays Scenario 2.
        c.ScenManager.Clear()
        sorted.ForEach(AddressOf c.ScenManager.AddScenario)
        Assert.Equal({"Scenario 2", "Scenario 3", "Zulu"}, Names(c))
        Assert.Equal("Scenario 2", c.CurrentScenario.Name)
        ' The duplicate-name check ignores case, so "scenario 3" is refused as a new name for
        ' Zulu.
        Assert.NotEqual("", c.GetScenarios()(2).Validate("Name", "scenario 3", 0))
    End Sub

End Class
