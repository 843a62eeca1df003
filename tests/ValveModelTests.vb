Imports FlarenetFramework

''' <summary>Relief and control valves: their data per scenario, the relief rules, inlet segments, the integrator.</summary>
<Collection("FlarenetApplication")>
Public Class ValveModelTests

    Private ReadOnly m_App As FlarenetApplication = FlarenetApplication.Instance
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts from its own fresh case. The
    ''' collection attribute keeps tests that share the singleton application from running in
    ''' parallel.
    ''' </summary>
    Private ReadOnly m_Case As FlarenetCase = FlarenetApplication.Instance.NewCase()

    Public Sub New()
        ' Methane is component 0 and propane component 1. The fraction indexes below follow this
        ' order.
        For Each pair In {("Methane", 16.0), ("Propane", 44.0)}
            Dim comp As New Component(False, pair.Item1)
            comp.MolWt.InternalValue = pair.Item2
            m_Case.CompManager.Add(comp)
        Next
    End Sub

    Private Function Create(Of T As UnitOperationBase)() As T
        Return DirectCast(m_App.CreateNewUnitOperationObject(Me, GetType(T), True, True), T)
    End Function

    Private Function AddScenario() As Scenario
        ' A created scenario takes part only once AddScenario has put it into the case.
        Dim s = m_Case.ScenManager.CreateScenario(Nothing, True)
        m_Case.ScenManager.AddScenario(s)
        Return s
    End Function

    ' --- Source data per scenario ---

    <Fact>
    Public Sub CopyTo_ChosenScenariosGetTheirOwnCopy()
        ' With the case's first scenario, this gives three scenarios, indexed 0 to 2.
        AddScenario()
        AddScenario()
        Dim rv = Create(Of ReliefValve)()
        Dim scens = m_Case.GetScenarios()
        Dim data = rv.SrcData
        ' SrcData is the first scenario's own data object, not a copy.
        Assert.Same(scens(0).GetSourceData(rv.UID), data)
        data.MassFlow.InternalValue = 5000
        data.Contingency = en_Contingency.Fire
        data.Composition.Fraction(1) = 1

        For Each scen In {scens(1)}
            ' Copies only into scenario 1. Scenario 2 keeps its default flow of 0, as checked
            ' below.
            scen.GetSourceData(rv.UID).CopyFrom(data)
        Next
        Dim copy = scens(1).GetSourceData(rv.UID)
        Assert.Equal(5000, copy.MassFlow.InternalValue)
        Assert.Equal(en_Contingency.Fire, copy.Contingency)
        Assert.Equal(1, copy.Composition.Fraction(1))
        ' CopyFrom takes values but keeps the target's own scenario name.
        Assert.Equal(scens(1).Name, copy.ScenarioName)
        Assert.Equal(0, scens(2).GetSourceData(rv.UID).MassFlow.InternalValue)

        ' Changing the original after the copy leaves the copy at 5000 and 1, so the composition
        ' is copied and not shared.
        data.MassFlow.InternalValue = 1
        data.Composition.Fraction(1) = 0
        Assert.Equal(5000, copy.MassFlow.InternalValue)
        Assert.Equal(1, copy.Composition.Fraction(1))
    End Sub

    <Fact>
    Public Sub Scenarios_NewOnesGiveEverySourceData_CopyFromTakesIt()
        Dim cv = Create(Of ControlValve)()
        cv.SrcData.InletPressure.InternalValue = 800
        Dim s = AddScenario()
        ' A scenario added after the valve exists gets its own data entry for it, not the first
        ' scenario's object.
        Assert.NotSame(cv.SrcData, s.GetSourceData(cv.UID))
        Assert.Equal(s.Name, s.GetSourceData(cv.UID).ScenarioName)
        Assert.Single(s.SourceData)

        s.CopyFrom(m_Case.GetScenarios()(0))
        Assert.Equal(800, s.GetSourceData(cv.UID).InletPressure.InternalValue)
        Assert.Equal({cv}, m_Case.GetUnitOperations(Of SourceBase)())
    End Sub

    <Fact>
    Public Sub ClearResults_BlanksResultsAndFlags()
        Dim data = Create(Of ControlValve)().SrcData
        data.PresCalc.InternalValue = 200
        data.HasProblemPres = True
        data.ClearResults()
        ' ClearResults sets calculated values to -32767 and resets the problem flags.
        Assert.Equal(-32767, data.PresCalc.InternalValue)
        Assert.False(data.HasProblemPres)
    End Sub

    ' --- Relief rules ---

    <Theory>
    <InlineData(10.0, 1, 0, 11.0)>
    <InlineData(1.0, 1, 0, 1.207)>
    <InlineData(10.0, 2, 0, 11.6)>
    <InlineData(1.0, 3, 0, 1.276)>
    <InlineData(10.0, 2, 1, 12.1)>
    Public Sub ReliefPressure_AddsTheAllowedOverpressure(mawp As Double, count As Integer, contingency As Integer, expected As Double)
        ' Traced from the rows: at MAWP 10, one valve gives 11 (+10%), two give 11.6 (+16%), and
        ' contingency 1 with two gives 12.1 (+21%). At MAWP 1 the added amounts are 0.207 and
        ' 0.276, more than 10% or 16% of 1, so small pressures do not scale by a plain percentage.
        Assert.Equal(expected, ReliefValve.ReliefPressure(mawp, count, contingency), 9)
    End Sub

    <Theory>
    <InlineData(en_ValveType.Conventional, 100.0)>
    <InlineData(en_ValveType.BalancedBellows, 300.0)>
    <InlineData(en_ValveType.PilotOperated, 500.0)>
    Public Sub UpdateMABP_IsTheShareOfTheMAWPTheValveTypeTolerates(type As en_ValveType, expected As Double)
        Dim rv = Create(Of ReliefValve)()
        rv.MAWP.InternalValue = 1000
        rv.ValveType.Value = type
        ' With MAWP 1000, conventional gives 100 (10%), balanced bellows 300 (30%) and
        ' pilot-operated 500 (50%).
        rv.UpdateMABP()
        Assert.Equal(expected, rv.MABP.InternalValue, 9)
    End Sub

    <Fact>
    Public Sub MassFlowAboveRatedFlow_IsTheRatedFlowViolation()
        Dim rv = Create(Of ReliefValve)()
        Dim violation = FnetResources.ResourcesMessage.Message_RatedFlow_Violation
        ' Validate checks a proposed value against the stored ones. No violation is reported while
        ' no rated flow has been set.
        Assert.Equal("", rv.Validate("SrcData.MassFlow", 120.0, 0))
        rv.SrcData.RatedFlow.InternalValue = 100
        Assert.Equal(violation, rv.Validate("SrcData.MassFlow", 120.0, 0))
        rv.SrcData.MassFlow.InternalValue = 90
        ' Validating the rated flow compares it with the stored mass flow of 90: 80 falls below it
        ' and is rejected, 95 passes.
        Assert.Equal(violation, rv.Validate("SrcData.RatedFlow", 80.0, 0))
        Assert.Equal("", rv.Validate("SrcData.RatedFlow", 95.0, 0))
    End Sub

    <Fact>
    Public Sub MolWtSaved_RefitsTheCompositionOnTheMolWtBasisOnly()
        Dim ethane As New Component(False, "Ethane")
        ethane.MolWt.InternalValue = 30
        m_Case.CompManager.Add(ethane)
        Dim data = Create(Of ControlValve)().SrcData
        data.Composition.Fraction(0) = 0.5
        data.Composition.Fraction(1) = 0.5
        ' On the default basis, setting MolWt leaves the fractions untouched.
        data.SetPropertyValue("MolWt", "30")
        Assert.Equal({0.5, 0.5, 0}, {data.Composition.Fraction(0), data.Composition.Fraction(1), data.Composition.Fraction(2)})

        data.Composition.Basis.Value = en_Basis.MolecularWeight
        data.SetPropertyValue("MolWt", "30")
        ' On the molecular-weight basis, a mol weight of 30 matches ethane (component 2) exactly,
        ' so all of the fraction goes to ethane.
        Assert.Equal(1, data.Composition.Fraction(2), 9)
    End Sub

    ' --- Inlet segments ---

    <Fact>
    Public Sub InletPipes_AddInsertDeleteAndOneSizeable()
        Dim cv = Create(Of ControlValve)()
        Dim a As New InletPipe("", True), b As New InletPipe("", True), c As New InletPipe("", True)
        ' An index of -1 appends. Index 1 then inserts c before b, giving a, c, b.
        cv.AddInletPipe(a, -1)
        cv.AddInletPipe(b, -1)
        cv.AddInletPipe(c, 1)
        Assert.Equal({a, c, b}, Enumerable.Range(0, cv.InletPipesCount()).Select(Function(i) cv.GetInletPipe(i)))
        Assert.Equal(2, cv.IndexOfInletPipe(b))

        ' Only one segment is sizeable at a time. Marking c makes a and b No.
        cv.SetSizeableInletPipe(1)
        Assert.Equal({en_YesNo.No, en_YesNo.Yes, en_YesNo.No}, {a.Sizeable, c.Sizeable, b.Sizeable})
        cv.DeleteInletPipe(c)
        Assert.Equal(2, cv.InletPipesCount())
        ' A deleted or unknown segment gives index -1.
        Assert.Equal(-1, cv.IndexOfInletPipe(c))
    End Sub

    <Fact>
    Public Sub InletPipes_CancelPutsBackTheKeptSegments()
        Dim rv = Create(Of ReliefValve)()
        rv.AddInletPipe(New InletPipe("", True), -1)
        rv.GetInletPipe(0).Length.InternalValue = 12
        ' Snapshots the segments. CopyClonedInletPipes below undoes both the length change and the
        ' added segment.
        rv.CloneInletPipes()
        rv.GetInletPipe(0).Length.InternalValue = 40
        rv.AddInletPipe(New InletPipe("", True), -1)
        rv.CopyClonedInletPipes()
        Assert.Equal(1, rv.InletPipesCount())
        Assert.Equal(12, rv.GetInletPipe(0).Length.InternalValue)
    End Sub

    <Fact>
    Public Sub CopyFrom_RestoresASnapshotOrTakesAnotherValvesInputs()
        Dim rv = Create(Of ReliefValve)()
        rv.MAWP.InternalValue = 500
        rv.AddInletPipe(New InletPipe("", True), -1)
        ' Clone copies the segments too, so later edits to rv's segment leave the snapshot
        ' unchanged.
        Dim snapshot = DirectCast(rv.Clone(), ReliefValve)
        rv.MAWP.InternalValue = 900
        rv.GetInletPipe(0).Length.InternalValue = 77
        Assert.NotEqual(77, snapshot.GetInletPipe(0).Length.InternalValue)
        rv.CopyFrom(snapshot)
        Assert.Equal(500, rv.MAWP.InternalValue)

        Dim other = Create(Of ReliefValve)()
        Dim name = other.Name
        rv.SrcData.MassFlow.InternalValue = 1234
        ' This form keeps the target's name and segments (count 0). It copies MAWP and source data
        ' into the target's own data object.
        other.CopyFrom(rv, False)
        Assert.Equal(name, other.Name)
        Assert.Equal(500, other.MAWP.InternalValue)
        Assert.Equal(1234, other.SrcData.MassFlow.InternalValue)
        Assert.NotSame(rv.SrcData, other.SrcData)
        Assert.Equal(0, other.InletPipesCount())
    End Sub

    ' --- Integrator ---

    <Fact>
    Public Sub Integrator_CancelRestoresTheSnapshot()
        ' This is the singleton solver's live integrator, so the snapshot must put its values back
        ' for later tests.
        Dim live = m_App.GetSolver().Dynamic.Integrator
        live.EndTime.InternalValue = 600
        Dim snapshot = DirectCast(live.Clone(), FlarenetFramework.Integrator)
        live.EndTime.InternalValue = 1200
        live.Step.InternalValue = 5
        live.CopyFrom(snapshot)
        Assert.Equal(600, live.EndTime.InternalValue)
        ' Step returns to 1, the value the snapshot held, even though only EndTime was set before
        ' cloning.
        Assert.Equal(1, live.Step.InternalValue)
        ' Validate("Steps") returns one message per value. The first is rejected when it is larger
        ' than the second ("2" against "1"), while a blank or "0.5" is accepted, and so is "1,000"
        ' as the second.
        Assert.Equal({"", ""}, live.Validate("Steps", New Object() {"0.5", "1"}, 0))
        Assert.NotEqual("", live.Validate("Steps", New Object() {"2", "1"}, 0)(0))
        Assert.Equal({"", ""}, live.Validate("Steps", New Object() {"", "1"}, 0))
        Assert.Equal({"", ""}, live.Validate("Steps", New Object() {"1", "1,000"}, 0))
    End Sub

End Class
