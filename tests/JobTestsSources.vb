Imports System.IO
Imports FlarenetFramework
Imports Simulator

''' <summary>
''' Jobs of the valve editors and the relief-valve import, through the model calls their code
''' makes: cancel of the control valve editor and the host's import of relieving data.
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

    ' --- ControlValveEditor ---

    <Fact>
    Public Sub ControlValveEditor_Cancel_PutsBackTheValveAndItsDataWithoutMarkingDirty()
        ' Opening turns dirty marking off and keeps copies of the valve and its data; cancel copies them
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

    ' --- ReliefValveEditor ---

    ' --- ImportSimulatorReliefValve ---

    <Fact>
    Public Sub ReliefValveImport_ImportSourceData_WritesEachLinkedScenarioAndKeepsTheNewValves()
        ' After OK the host calls ImportSourceData, which runs ExtractData (True: all written).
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
