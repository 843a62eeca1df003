Imports System.IO
Imports FlarenetFramework
Imports Simulator

''' <summary>
''' Jobs of the valve editors and the relief-valve import, through the model calls their code
''' makes: cancel of the control valve editor (J17), its back pressure and outlet temperature
''' (J22), rated flow (J95), orifice and rating method (J96), inlet line sizing (J101) and the
''' host's import of relieving data (J60).
''' </summary>
<Collection("FlarenetApplication")>
Public Class JobTestsSources

    Private ReadOnly m_App As FlarenetApplication = FlarenetApplication.Instance
    Private ReadOnly m_Case As FlarenetCase = FlarenetApplication.Instance.NewCase()

    Public Sub New()
        For Each pair In {("Methane", 16.0), ("Propane", 44.0)}
            Dim comp As New Component(False, pair.Item1)
            comp.MolWt.InternalValue = pair.Item2
            m_Case.CompManager.Add(comp)
        Next
    End Sub

    Private Function Create(Of T As UnitOperationBase)() As T
        Return DirectCast(m_App.CreateNewUnitOperationObject(Me, GetType(T), True, True), T)
    End Function

    ''' <summary>A relief valve relieving propane at 1100 kPa and 150 C through a 1000 mm2 orifice.</summary>
    Private Function RelievingValve() As ReliefValve
        Dim rv = Create(Of ReliefValve)()
        rv.MAWP.InternalValue = 1000
        rv.OrificeAreaPerValve.InternalValue = 1000
        rv.SrcData.InletPressure.InternalValue = 1100
        rv.SrcData.InletTemperature.InternalValue = 150
        rv.SrcData.Composition.Fraction(1) = 1
        Return rv
    End Function

    ' --- ControlValveEditor ---

    <Fact>
    Public Sub ControlValveEditor_Cancel_PutsBackTheValveAndItsDataWithoutMarkingDirty()
        ' J17: opening turns dirty marking off and keeps copies of the valve and its data; cancel copies them
        ' back (the valve's own copy is ValveModelTests' path; here its scenario data and the dirty marking).
        Dim cv = Create(Of ControlValve)()
        cv.SrcData.InletPressure.InternalValue = 800
        m_Case.CurrentScenario.Dirty = False
        m_Case.ScenManager.DisableDirty()
        Dim node = DirectCast(cv.Clone(), ControlValve)
        Dim data = DirectCast(cv.SrcData.Clone(), SourceData)

        cv.SrcData.SetPropertyValue("InletPressure", "500")
        cv.SrcData.Composition.Fraction(1) = 1
        m_Case.CurrentScenario.Dirty = True
        Assert.False(m_Case.CurrentScenario.Dirty)

        cv.CopyFrom(node)
        cv.SrcData.CopyFrom(data)
        m_Case.ScenManager.EnableDirty()
        Assert.Equal(800.0, cv.SrcData.InletPressure.InternalValue)
        Assert.Equal(0.0, cv.SrcData.Composition.Fraction(1))
        m_Case.CurrentScenario.Dirty = True
        Assert.True(m_Case.CurrentScenario.Dirty)
    End Sub

    <Fact>
    Public Sub ControlValveEditor_SetButtons_FillBackPressureAndOutletTemperature()
        ' J22: Set (back pressure) runs UpdateValues on the saved inlet pressure; Set (outlet T)
        ' recalculates the source in SI units and takes the outlet temperature from it.
        Dim cv = Create(Of ControlValve)()
        cv.UpdateValues()
        Assert.Equal(-32767.0, cv.SrcData.AllowableBackpressure.InternalValue)
        m_Case.SetCurrentUnit(en_Units.British)
        cv.SrcData.SetPropertyValue("InletPressure", (1000 / 6.894757293).ToString())
        cv.SrcData.SetPropertyValue("InletTemperature", "302")
        cv.UpdateValues()
        Assert.Equal(1000 * (2 / 2.4) ^ 3.5, cv.SrcData.AllowableBackpressure.InternalValue, 6)

        m_Case.SetCurrentUnit(en_Units.SI)
        cv.SrcData.Calculate(True, True, False)
        m_Case.SetCurrentUnit(en_Units.British)
        Call New Sizing().UpdateSrcDownstreamTemp(cv, False, True)
        Assert.Equal(150.0, cv.SrcData.OutletTemperature.InternalValue, 6)
    End Sub

    ' --- ReliefValveEditor ---

    <Fact>
    Public Sub ReliefValveEditor_RatedFlow_IsWorkedOutForTheCurrentScenarioOnly()
        ' J95: the rated flow of all valves together, in the current scenario's data; none while an input is missing.
        Dim rv = RelievingValve()
        Dim other = m_Case.ScenManager.CreateScenario(Nothing, True)
        m_Case.ScenManager.AddScenario(other)
        rv.UpdateRatedFlow()
        Dim one = rv.SrcData.RatedFlow.InternalValue
        Assert.True(one > 0)
        rv.ValveCount.Value = 2
        rv.UpdateRatedFlow()
        Assert.Equal(2 * one, rv.SrcData.RatedFlow.InternalValue, 6)
        Assert.Equal(-32767.0, other.GetSourceData(rv.UID).RatedFlow.InternalValue)
        rv.SrcData.InletTemperature.InternalValue = -32767
        rv.UpdateRatedFlow()
        Assert.Equal(-32767.0, rv.SrcData.RatedFlow.InternalValue)
    End Sub

    <Fact>
    Public Sub ReliefValveEditor_OrificeAndMethod_FollowTheDesignationAndThePhase()
        ' J96: a lettered orifice gives its area; the relieving phase limits the rating methods,
        ' and System Designer puts the phase in its own form.
        Dim rv = RelievingValve()
        Dim scen = m_App.GetCurrentScenario()
        Assert.Equal(1.287 * 645.16, rv.OrificeAreaFromCode("J").Value, 6)
        Assert.Equal(-32767.0, rv.OrificeAreaFromCode("NotDefined").Value)

        rv.SrcData.VapourFraction.InternalValue = 0.5
        Sizing.UpdateRelievingPhase(rv, scen)
        Sizing.ValidateSizingMethodSelection(rv, scen)
        Assert.Equal(en_PSVPhase.TwoPhase, rv.SrcData.RatingPhase)
        Assert.Equal(en_PSVRatingMethod.Omega, rv.SrcData.SizingMethod.Value)
        rv.SrcData.SizingMethod.Value = en_PSVRatingMethod.SystemDesigner
        Sizing.RefreshRatingMethod(rv, scen)
        Assert.Equal(en_PSVPhase.SystemDesignerLiquidVapour, rv.SrcData.RatingPhase)
        Assert.Equal({en_PSVRatingMethod.Omega, en_PSVRatingMethod.SystemDesigner, en_PSVRatingMethod.API520Liquid}, Sizing.GetValidSizingMethods(rv, scen).ToArray())

        rv.UpdateRatedFlow()
        Dim withoutDisk = rv.SrcData.RatedFlow.InternalValue
        rv.RuptureDisk.Value = True
        rv.UpdateRatedFlow()
        Assert.Equal(0.9 * withoutDisk, rv.SrcData.RatedFlow.InternalValue, 6)
    End Sub

    <Fact>
    Public Sub ReliefValveEditor_Sizing_GivesTheSizeableSegmentAListedSize()
        ' J101: only the sizeable segment is resized, to a size of its material and schedule; a valve without MAWP is left.
        Dim rv = RelievingValve()
        rv.SrcData.MassFlow.InternalValue = 20000
        Dim fixedPipe As New InletPipe("", True), sizeable As New InletPipe("", True)
        rv.AddInletPipe(fixedPipe, -1)
        rv.AddInletPipe(sizeable, -1)
        rv.SetSizeableInletPipe(1)
        Dim unsized = RelievingValve()
        unsized.SrcData.MassFlow.InternalValue = 20000
        unsized.MAWP.InternalValue = -32767
        unsized.AddInletPipe(New InletPipe("", True) With {.Sizeable = en_YesNo.Yes}, -1)

        Call New NetworkSolver.InletPipeDesign().InletLineSizer(New List(Of ReliefValve) From {rv, unsized})
        Dim size = m_Case.PipeSizes.AllPipeSizes.Single(Function(p) p.Material = sizeable.Material AndAlso p.Nominal = sizeable.NominalDiameter AndAlso p.Schedule = sizeable.Schedule)
        Assert.Equal("40", sizeable.Schedule)
        Assert.NotEqual("12 inch", sizeable.NominalDiameter)
        Assert.Equal(size.InternalDiameter.InternalValue, sizeable.InternalDiameter.InternalValue)
        Assert.Equal("12 inch", fixedPipe.NominalDiameter)
        Assert.Equal("12 inch", unsized.GetInletPipe(0).NominalDiameter)
    End Sub

    ' --- ImportSimulatorReliefValve ---

    <Fact>
    Public Sub ReliefValveImport_ImportSourceData_WritesEachLinkedScenarioAndKeepsTheNewValves()
        ' J60: after OK the host calls ImportSourceData, which runs ExtractData (True: all written).
        Dim fire = m_Case.ScenManager.CreateScenario("Fire", False)
        m_Case.ScenManager.AddScenario(fire)
        Dim fileName = Path.Combine(Path.GetTempPath(), "fnet_" & Guid.NewGuid().ToString("N") & ".hsc")
        Dim psv As New SimulatorReliefValve("PSV-1")
        psv.Scenarios.Add(New SimulatorReliefScenario("Fire case", "Fire", True, New SimulatorStream("R1", 20000, 180, 1100, 40)))
        SimulatorApplication.AddCase(fileName).ReliefValves.Add(psv)
        Dim importer As IImportPSV = New ImportHysysPSV(Nothing)
        importer.ModelFileName = fileName
        Assert.Equal(PSVImportStatus.OK, DirectCast(importer, ImportHysysPSV).LoadSafetyCase())
        importer.AddPSVIfRequired("RV-100")
        importer.SetPSVMap("PSV-1", "Fire case", "RV-100", "Fire")

        Assert.True(importer.ExtractData())
        Dim rv = importer.GetMyFlarenetPsv("RV-100")
        Dim data = fire.GetSourceData(rv.UID)
        Assert.Equal({20000.0, 1100.0, 180.0}, {data.MassFlow.InternalValue, data.InletPressure.InternalValue, data.InletTemperature.InternalValue})
        Assert.Equal(0.0, m_Case.GetScenarios()(0).GetSourceData(rv.UID).MassFlow.InternalValue)
        importer.ClearMyAddedFntPSVs()
        Assert.Contains(rv, m_App.GetUnitOps())
    End Sub

End Class
