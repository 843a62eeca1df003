Imports System.IO
Imports FlarenetFramework
Imports Simulator

''' <summary>The relief-valve importers: reading valves from the simulator stub, maps, import sets, and the factory's choice by file.</summary>
<Collection("FlarenetApplication")>
Public Class ReliefValveImportTests

    ''' <summary>A case "fire"/"blocked" for valve PSV-1 (fire sizes it) and "fire" for PSV-2, in a new flare case with scenario "Fire".</summary>
    Private Shared Function LoadedImporter(Optional added As List(Of String) = Nothing) As ImportHysysPSV
        ' Each call makes a new flare case, adds the scenario "Fire" to it, and registers a
        ' simulator stub case under a fresh file name.
        Dim c = FlarenetApplication.Instance.NewCase()
        c.ScenManager.AddScenario(c.ScenManager.CreateScenario("Fire", False))
        ' No file is written to disk; the name is simply shared between AddCase and the importer's
        ' ModelFileName.
        Dim fileName = Path.Combine(Path.GetTempPath(), "fnet_" & Guid.NewGuid().ToString("N") & ".hsc")
        Dim simCase = SimulatorApplication.AddCase(fileName)
        Dim psv1 As New SimulatorReliefValve("PSV-1")
        ' The True flag marks PSV-1's Fire case as its sizing case, which SizingCase() returns
        ' later.
        psv1.Scenarios.Add(New SimulatorReliefScenario("Fire case", "Fire", True, New SimulatorStream("R1", 20000, 180, 1100, 40)))
        psv1.Scenarios.Add(New SimulatorReliefScenario("Blocked outlet", "Blocked", False, New SimulatorStream("R2", 15000, 120, 1000, 38)))
        Dim psv2 As New SimulatorReliefValve("PSV-2")
        psv2.Scenarios.Add(New SimulatorReliefScenario("Fire case", "Fire", False, New SimulatorStream("R3", 5000, 150, 900, 30)))
        simCase.ReliefValves.AddRange({psv1, psv2})
        ' The callback receives the scenario names the importer hands back; the import-set test
        ' collects them.
        Dim importer As New ImportHysysPSV(Sub(name) If added IsNot Nothing Then added.Add(name))
        ' ModelFileName is set through the interface and must be set before LoadSafetyCase is
        ' called.
        DirectCast(importer, IImportPSV).ModelFileName = fileName
        Assert.Equal(PSVImportStatus.OK, importer.LoadSafetyCase())
        Return importer
    End Function

    <Fact>
    Public Sub LoadSafetyCase_BuildsMapsAndTable()
        Dim importer = LoadedImporter()
        ' The table is built first and then filled by ReadData and UpdateBinding for Fire: one row
        ' per valve, with PSV-1's stream figures 20000, 1100 and 180 as two-decimal text.
        Dim table = importer.ConstructTable(0)
        Assert.True(importer.ReadData())
        importer.SetPSVMap("PSV-1", "Fire case", "RV-100", "Fire")
        importer.UpdateBinding("Fire")
        Assert.Equal(2, table.Rows.Count)
        Assert.Equal({"PSV-1", "RV-100", "ReliefValve", "Fire case", "20000.00", "1100.00", "180.00"}, table.Rows(0).ItemArray.Cast(Of String)().ToArray())
        ' PSV-2 has no link to Fire, so its scenario cell is empty.
        Assert.Equal("", table.Rows(1)(3))
        ' The lookup by valve name ignores case.
        Dim map = importer.GetPSVMap("psv-1")
        Assert.True(map.HasFntPSVMapping())
        Assert.Equal("Fire case", map.SizingCase().SimulatorScenarioName)
        ' A missing model file makes LoadSafetyCase return FAILED rather than throw an exception.
        Dim missing As New ImportAspenPlusPSV(Nothing)
        DirectCast(missing, IImportPSV).ModelFileName = "nowhere.bkp"
        Assert.Equal(PSVImportStatus.FAILED, missing.LoadSafetyCase())
    End Sub

    <Fact>
    Public Sub ScenarioMaps_ManualAndAutomaticLinks()
        Dim importer = LoadedImporter()
        Dim map = importer.GetPSVMap("PSV-1")
        importer.SetAutoScenarioMaps("PSV-1", "Fire case", "Fire")
        importer.SetAutoScenarioMaps("PSV-1", "Blocked outlet", "Fire")
        ' Two simulator scenarios auto-linked to the same Fire scenario conflict; a manual link on
        ' one of them clears the conflict.
        Assert.True(map.HasAutoScenarioConflict("Fire"))
        importer.SetPSVMap("PSV-1", "Blocked outlet", "RV-100", "Fire")
        Assert.False(map.HasAutoScenarioConflict("Fire"))
        ' After the manual link, Fire case no longer maps to Fire, and Blocked outlet's link
        ' counts as manual rather than automatic.
        Assert.False(map.GetPSVScenarioMap("Fire case").HasFntScenarioMapping("Fire"))
        Assert.True(map.GetPSVScenarioMap("Blocked outlet").HasFntScenarioMapping("Fire"))
        Assert.False(map.GetPSVScenarioMap("Blocked outlet").HasAutoScenarioMapping("Fire"))
        importer.SetAutoScenarioMaps("PSV-1", "Fire case", "Scenario 1")
        ' Clearing the auto names leaves Fire case with no link to Scenario 1.
        map.GetPSVScenarioMap("Fire case").ClearAutoScenarioNames()
        Assert.False(map.GetPSVScenarioMap("Fire case").HasFntScenarioMapping("Scenario 1"))
    End Sub

    <Fact>
    Public Sub ImportSet_SavedAndLoaded_RestoresLinksRulesAndScenarios()
        Dim importer = LoadedImporter()
        importer.ScenarioMappingRuleList.Add(New ScenarioMappingRule("Fire", "Type is", "fire"))
        importer.SetPSVMap("PSV-1", "Blocked outlet", "RV-100", "Blocked")
        importer.SetAutoScenarioMaps("PSV-2", "Fire case", "Fire")
        Dim fileName = Path.GetTempFileName()
        ' The saved import set holds the links, the rules and the scenario names.
        Assert.Equal(XMLStatus.OK, importer.SaveXML(fileName))

        Dim added As New List(Of String)
        Dim other = LoadedImporter(added)
        Assert.Equal(XMLStatus.OK, other.LoadXML(fileName))
        ' Loading into a fresh importer hands the callback "Blocked" and then "Fire", the flare
        ' scenarios the set refers to.
        Assert.Equal({"Blocked", "Fire"}, added.ToArray())
        Assert.Equal("RV-100", other.GetPSVMap("PSV-1").FntPsvName)
        Assert.True(other.GetPSVMap("PSV-1").GetPSVScenarioMap("Blocked outlet").HasFntScenarioMapping("Blocked"))
        Assert.True(other.GetPSVMap("PSV-2").GetPSVScenarioMap("Fire case").HasAutoScenarioMapping("Fire"))
        Assert.Equal("fire", other.ScenarioMappingRuleList.Single().Criterion)
        File.WriteAllText(fileName, "not xml")
        ' Text that is not XML makes LoadXML return FAILED rather than throw an exception.
        Assert.Equal(XMLStatus.FAILED, other.LoadXML(fileName))
    End Sub

    <Fact>
    Public Sub AddPSVIfRequired_CreatesValveOnceAndClearRemovesIt()
        Dim importer = LoadedImporter()
        Dim rv As ReliefValve = Nothing
        ' The valve comes back through the ByRef argument; a second call with the name in a
        ' different case returns the same object, so the valve is created only once.
        importer.AddPSVIfRequired("RV-9", rv)
        Assert.Equal("RV-9", rv.Name)
        Dim again As ReliefValve = Nothing
        importer.AddPSVIfRequired("rv-9", again)
        Assert.Same(rv, again)
        Assert.Same(rv, importer.GetMyFlarenetPsv("RV-9"))
        Assert.Equal(1, importer.GetAllSourceNames()("RV-9"))
        ' ClearMyAddedFntPSVs removes the valves this importer added, leaving the case with no
        ' unit operations.
        DirectCast(importer, IImportPSV).ClearMyAddedFntPSVs()
        Assert.Empty(FlarenetApplication.Instance.GetUnitOps())
    End Sub

    <Fact>
    Public Sub ImportPSVFactory_ChoosesImporterByFile()
        ' The importer type is chosen by file extension, ignoring case; an unknown extension gives
        ' None.
        Assert.Equal(WpfDialogs.ImportPSVFactory.SimulatorType.Hysys, WpfDialogs.ImportPSVFactory.TypeBySimCase("Case1.HSCZ"))
        Assert.Equal(WpfDialogs.ImportPSVFactory.SimulatorType.Aplus, WpfDialogs.ImportPSVFactory.TypeBySimCase("plant.apw"))
        Assert.Equal(WpfDialogs.ImportPSVFactory.SimulatorType.None, WpfDialogs.ImportPSVFactory.TypeBySimCase("notes.txt"))
        Dim importer As IImportPSV = LoadedImporter()
        importer.AddPSVIfRequired("RV-1")
        ' The ByRef importer is replaced by an Aspen Plus one, and RV-1, added by the old
        ' importer, is removed; "notes.txt" leaves the importer as Nothing.
        WpfDialogs.ImportPSVFactory.GetIImportPSV("plant.bkp", importer, Nothing)
        Assert.IsType(Of ImportAspenPlusPSV)(importer)
        Assert.Empty(FlarenetApplication.Instance.GetUnitOps())
        WpfDialogs.ImportPSVFactory.GetIImportPSV("notes.txt", importer, Nothing)
        Assert.Null(importer)
    End Sub

End Class
