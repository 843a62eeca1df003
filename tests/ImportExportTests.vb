Imports System.IO
Imports FlarenetFramework

''' <summary>Export of model data to XML and Excel, and import back; definition files.</summary>
<Collection("FlarenetApplication")>
Public Class ImportExportTests

    Private Shared Function TempFile(extension As String) As String
        ' The "N" format gives 32 hex digits without hyphens, so each call yields a new name in
        ' the temp folder.
        Return Path.Combine(Path.GetTempPath(), "fnet_" & Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>A case with two scenarios, the second with a pressure of 250 kPa.</summary>
    Private Shared Function SmallCase() As FlarenetCase
        Dim c = FlarenetApplication.Instance.NewCase()
        ' The scenario is created first and added to the manager afterwards; the pressure set in
        ' between is what RoundTrip expects back as 250.
        Dim s = c.ScenManager.CreateScenario("Fire", False)
        s.Pressure.InternalValue = 250
        c.ScenManager.AddScenario(s)
        Dim bleed = DirectCast(FlarenetApplication.Instance.CreateNewUnitOperationObject(Nothing, GetType(FlowBleed), True, False), FlowBleed)
        bleed.Name = "FB1"
        bleed.OfftakeOffset.InternalValue = 5
        Dim source = DirectCast(FlarenetApplication.Instance.CreateNewUnitOperationObject(Nothing, GetType(SourceBase), True, False), SourceBase)
        source.Name = "SRC1"
        ' Only "Fire" ignores the source, so the first scenario keeps it active; RoundTrip expects
        ' {False, True} after import.
        s.GetSourceData(source.UID).Ignored = True
        Return c
    End Function

    Private Shared Sub RoundTrip(exporter As Export, importer As Import, fileName As String)
        SmallCase()
        ' ExportOrImport is set before GetDefXML builds the definition; the definition test shows
        ' that "No" here gives an unflagged root.
        exporter.ExportOrImport = "Yes"
        exporter.GetDefXML(True)
        exporter.Save(True, fileName)
        ' A new case empties the model, so the Single() lookups below can only find objects the
        ' import created.
        Dim c = FlarenetApplication.Instance.NewCase()
        importer.FileName = fileName
        importer.ExportOrImport = "Yes"
        importer.GetDefXML(True)
        importer.LoadDataToFramework(True)
        Assert.False(importer.SkippedInCompleteData())
        ' "Scenario 1" is the new case's own scenario, and the names must come back in their
        ' original order.
        Assert.Equal({"Scenario 1", "Fire"}, c.GetScenarios().Select(Function(s) s.Name).ToArray())
        Assert.Equal(250.0, c.GetScenarios()(1).Pressure.InternalValue)
        Dim bleed = FlarenetApplication.Instance.GetUnitOps().OfType(Of FlowBleed)().Single()
        Assert.Equal("FB1", bleed.Name)
        Assert.Equal(5.0, bleed.OfftakeOffset.InternalValue)
        Dim source = FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)().Single()
        Assert.Equal({False, True}, c.GetScenarios().Select(Function(sc) sc.GetSourceData(source.UID).Ignored).ToArray())
    End Sub

    <Fact>
    Public Sub ExportXml_ImportXml_RestoresScenarios()
        Dim fileName = TempFile(".xml")
        RoundTrip(New ExportXML(), New ImportXML(), fileName)
        ' The XML export writes one Scenario element per scenario under Scenarios.
        Dim data = XDocument.Load(fileName)
        Assert.Equal(2, data.Root.Element("Scenarios").Elements("Scenario").Count())
    End Sub

    <Fact>
    Public Sub ExportExcel_ImportExcel_RestoresScenarios()
        RoundTrip(New ExportExcel(), New ImportExcel(), TempFile(".xlsx"))
    End Sub

    <Fact>
    Public Sub ImportXml_CustomTagAndMissingName_SkipsAndLogs()
        SmallCase()
        Dim fileName = TempFile(".xml")
        Dim logName = TempFile(".log")
        ' The file uses custom tags Runs/Run and Title in place of the usual names, and its second
        ' Run has no title at all.
        File.WriteAllText(fileName, "<Flarenet><Runs><Run><Title>Blocked</Title></Run><Run><Pressure>5</Pressure></Run></Runs></Flarenet>")
        Dim importer As New ImportXML With {.FileName = fileName, .LogImport = True, .LogFileName = logName}
        importer.GetDefXML(True)
        Dim kind = importer.DefDocument.Root.Element("Scenario")
        ' Editing the in-memory definition after GetDefXML redirects the Scenario mapping to the
        ' custom tags before any data is read.
        kind.SetAttributeValue("itemGroupTag", "Runs")
        kind.SetAttributeValue("ItemTag", "Run")
        kind.Element("Name").SetAttributeValue("customizedname", "Title")
        Assert.Equal({"Runs"}, importer.GetItemNames().ToArray())
        Assert.Equal("Title", importer.GetNodeThroughPath("Runs/Run").ChildNodes(0).Name)
        importer.LoadDataToFramework(True)
        ' The untitled Run is skipped and reported, while the first is still imported under its
        ' Title, "Blocked".
        Assert.True(importer.SkippedInCompleteData())
        Assert.Contains(FlarenetApplication.Instance.GetScenarios(), Function(s) s.Name = "Blocked")
        Assert.Contains("skipped", File.ReadAllText(logName))
    End Sub

    <Fact>
    Public Sub Definition_SavedAndLoaded_KeepsFlagsAndTags()
        SmallCase()
        Dim exporter As New ExportXML With {.ExportOrImport = "No", .Version = "1.0"}
        exporter.GetDefXML(True)
        Dim kind = exporter.DefDocument.Root.Element("Scenario")
        Assert.False(exporter.IsExportOrImport(exporter.DefDocument.Root))
        ' Flagging just this one child is enough for the reloaded root to count as exported, so
        ' IsExportOrImport looks below the node it is given.
        kind.Element("Pressure").SetAttributeValue("ExportImport", "Yes")
        kind.SetAttributeValue("GroupTag", "Cases")
        Dim fileName = TempFile(".fne")
        exporter.DefDocument.Save(fileName)

        Dim loaded As New ExportXML()
        ' Given a file name, GetDefXML loads a saved definition instead of building one.
        loaded.GetDefXML(fileName)
        Dim node = loaded.DefDocument.Root.Element("Scenario").GetXMLNode()
        Assert.True(loaded.IsExportOrImport(loaded.DefDocument.Root))
        Assert.Equal("Cases", loaded.GetAttribute(node, "GroupTag"))
        ' A missing attribute reads as an empty string, not Nothing.
        Assert.Equal("", loaded.GetAttribute(node, "Missing"))
        Assert.Equal("Yes", loaded.GetAttribute(node.SelectSingleNode("Pressure"), "ExportImport"))
        ' GetXElement returns the same XElement instance GetXMLNode came from, so either view
        ' edits the same definition.
        Assert.Same(loaded.DefDocument.Root.Element("Scenario").Element("Pressure"), node.SelectSingleNode("Pressure").GetXElement())
    End Sub

    <Fact>
    Public Sub HandleContainedChildNode_CopiesParentTarget()
        Dim parent = <Pipe GroupTag="Pipes" Arrangement="Column" FirstRow="3" RowsPerItem="2" ItemTag="Pipe"/>
        Dim child = <Segment GroupTag="Segments" ItemTag="Segment" Batch="Yes"/>
        Dim exporter As New ExportXML()
        ' The child takes the parent's GroupTag and FirstRow, replacing its own "Segments", keeps
        ' its ItemTag, and is marked as contained.
        exporter.HandleContainedChildNode(parent, child)
        Assert.Equal("Pipes", child.@GroupTag)
        Assert.Equal("3", child.@FirstRow)
        Assert.Equal("Segment", child.@ItemTag)
        Assert.True(exporter.IsContained(child.GetXMLNode()))
    End Sub

End Class
