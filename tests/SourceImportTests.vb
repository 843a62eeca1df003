Imports System.IO
Imports FlarenetFramework
Imports Simulator

''' <summary>The source importers: the .prn text report, import sets, and writing the linked rows into the sources.</summary>
<Collection("FlarenetApplication")>
Public Class SourceImportTests

    ''' <summary>
    ''' Builds a temp-folder path from a new GUID in "N" format, which is 32 hex digits with no
    ''' hyphens, so each call gives a distinct report or import-set file name. The file itself is
    ''' not created here.
    ''' </summary>
    Private Shared Function TempFile(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), "fnet_" & Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>
    ''' Adds a string column and tags it with the "UnitType" extended property only when a unit type
    ''' is given. TextPrinterTests shows that such tagged columns get a "(unit)" cell in the printed
    ''' column heading.
    ''' </summary>
    Private Shared Function Column(table As DataTable, name As String, unitType As String) As DataColumn
        Dim c = table.Columns.Add(name, GetType(String))
        If unitType IsNot Nothing Then c.ExtendedProperties("UnitType") = unitType
        Return c
    End Function

    ''' <summary>A report written by the program's fixed-width printer: source data and mole fractions of one scenario.</summary>
    Private Shared Function WriteReport(Optional printer As WpfDialogs.ITextPrinter = Nothing) As String
        ' Starting a new case here clears the application's unit operations. This is what lets
        ' ExtractData_CreatesTheLinkedSourceAndWritesItsData expect exactly one unit operation
        ' afterwards.
        FlarenetApplication.Instance.NewCase()
        ' The printer splits the table name at the underscore: "Scenario 1" becomes the scenario
        ' line and "Source Data" becomes the title, as TextPrinterTests checks with "Scenario
        ' 1_Pipes".
        Dim sources As New DataTable("Scenario 1_Source Data")
        Column(sources, "Name", Nothing)
        Column(sources, "Type", Nothing)
        Column(sources, "Mass Flow", "MassFlow")
        Column(sources, "Temperature", "Temperature")
        Column(sources, "Pressure", "Pressure")
        Column(sources, "Mol Wt", Nothing)
        sources.Rows.Add("PSV-100", "Relief Valve", "12000.5", "150", "1200", "18.02")
        ' CV-7 has an empty temperature, which the import keeps as "". Its mol weight of 37 is the
        ' value the MolWt extract test expects on the created control valve.
        sources.Rows.Add("CV-7", "Control Valve", "800", "", "900", "37")
        Dim fractions As New DataTable("Scenario 1_Mole Fractions")
        Column(fractions, "Name", Nothing)
        Column(fractions, "Methane", Nothing)
        Column(fractions, "Ethane", Nothing)
        ' Only PSV-100 gets a fractions row and there is no propane column. CV-7 is therefore left
        ' with its mol weight alone, which the extract tests rely on.
        fractions.Rows.Add("PSV-100", "0.75", "0.25")
        ' Fixed width 20 is the default. A caller can pass another printer to get the same two
        ' tables in a different layout.
        Return Print(If(printer, New WpfDialogs.FixedLengthTextPrinter(20)), sources, fractions)
    End Function

    ''' <summary>The tables written to a .prn file by the printer, as the program's text export does.</summary>
    Private Shared Function Print(printer As WpfDialogs.ITextPrinter, ParamArray tables As DataTable()) As String
        Dim fileName = TempFile(".prn")
        Using writer As New StreamWriter(fileName)
            For Each table In tables
                ' Header, column headings and content are written in that order for each table, so
                ' one .prn file holds both tables back to back.
                printer.WriteFileHeader(writer, table)
                printer.WriteTableColumn(writer, table)
                printer.WriteTableContent(writer, table)
            Next
        End Using
        Return fileName
    End Function

    <Fact>
    Public Sub ImportText_ReadsSourceRowsUnitsAndFractions()
        Dim importer As New FlarenetFramework.ImportText With {.ModelFileName = WriteReport()}
        ' ConstructTable(0) returns the links table before ReadData fills it. The tests then read
        ' it by position: 0 is the report name, 1 the linked source name, 2 the type index (1 for
        ' the relief valve, 0 for the control valve), and 3 to 6 are flow, temperature, pressure
        ' and mol weight.
        Dim table = importer.ConstructTable(0)
        Assert.True(importer.ReadData())
        Assert.Equal(2, table.Rows.Count)
        Assert.Equal("PSV-100", table.Rows(0)(0))
        Assert.Equal(1, table.Rows(0)(2))
        Assert.Equal(0, table.Rows(1)(2))
        ' Range(3, 4) picks columns 3 to 6. Values come back with two decimals, so "12000.5"
        ' becomes "12000.50" and "150" becomes "150.00".
        Assert.Equal({"12000.50", "150.00", "1200.00", "18.02"}, Enumerable.Range(3, 4).Select(Function(i) CStr(table.Rows(0)(i))).ToArray())
        Assert.Equal("", table.Rows(1)(4))
    End Sub

    <Fact>
    Public Sub ImportText_ReadsDelimitedReport()
        Dim importer As New FlarenetFramework.ImportText With {.ModelFileName = WriteReport(New WpfDialogs.DelimitedTextPrinter(","))}
        Dim table = importer.ConstructTable(0)
        Assert.True(importer.ReadData())
        Assert.Equal({"PSV-100", "CV-7"}, table.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal("900.00", table.Rows(1)(5))
    End Sub

    <Fact>
    Public Sub ImportText_ProgramsOwnSourceReport_ReadsFlowsPressuresAndTemperatures()
        For Each printer As WpfDialogs.ITextPrinter In {New WpfDialogs.FixedLengthTextPrinter(20), New WpfDialogs.DelimitedTextPrinter(",")}
            Dim c = FlarenetApplication.Instance.NewCase()
            ' The relief valve is made in the case just created, so it is the only row in the
            ' source table that RetrieveData prints below.
            Dim source = DirectCast(FlarenetApplication.Instance.CreateNewUnitOperationObject(Nothing, GetType(ReliefValve), True, False), SourceBase)
            source.Name = "PSV-1"
            ' Source data is held per scenario and keyed by the source's UID. The first scenario's
            ' entry is the one printed.
            Dim data = c.GetScenarios()(0).GetSourceData(source.UID)
            data.MassFlow.InternalValue = 5000
            data.InletPressure.InternalValue = 800
            data.OutletTemperature.InternalValue = 120
            Dim importer As New FlarenetFramework.ImportText With {.ModelFileName = Print(printer, New RetrieveData().GetSourceDataTable(Nothing))}
            Dim links = importer.ConstructTable(0)
            Assert.True(importer.ReadData())
            ' Each printer must round-trip the program's own report. Flow 5000, outlet temperature
            ' 120 and inlet pressure 800 land in link columns 3, 4 and 5, all formatted with two
            ' decimals.
            Assert.Equal({"PSV-1", "5000.00", "120.00", "800.00"}, {0, 3, 4, 5}.Select(Function(k) CStr(links.Rows(0)(k))).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub ImportSet_SavedAndLoaded_RestoresLinks()
        Dim fileName = WriteReport()
        Dim importer As New FlarenetFramework.ImportText With {.ModelFileName = fileName}
        importer.ConstructTable(0)
        importer.ReadData()
        ' The arguments give the new source name, the type index (1) and the link row (0,
        ' PSV-100). The lower-case lookup on the next line still finds the name, so the uniqueness
        ' check ignores case.
        importer.ChangeSourceAndType("Flare PSV", 1, 0)
        Assert.False(importer.IsUniqueSource("flare psv"))
        Dim setFile = TempFile(".xml")
        ' Writes the import set to the new XML file, which a second importer then reads back.
        importer.CreateXML(setFile, String.Empty)

        Dim other As New FlarenetFramework.ImportText With {.ModelFileName = fileName}
        Dim table = other.ConstructTable(0)
        other.ReadData()
        ' A fresh importer on the same report gets row 0's link back from the set. AnalyzeXML
        ' returns True when it accepts the file.
        Assert.True(other.AnalyzeXML(setFile))
        Assert.Equal("Flare PSV", table.Rows(0)(1))
        Assert.False(other.IsUniqueSource("Flare PSV"))
        ' A file with a different root element is not accepted as an import set, and AnalyzeXML
        ' returns False.
        File.WriteAllText(setFile, "<Other/>")
        Assert.False(other.AnalyzeXML(setFile))
    End Sub

    <Fact>
    Public Sub ExtractData_CreatesTheLinkedSourceAndWritesItsData()
        Dim importer As New FlarenetFramework.ImportText With {.ModelFileName = WriteReport()}
        importer.ConstructTable(0)
        importer.ReadData()
        Dim added As New List(Of String)
        ' The handler records each source the extract adds, as "type:name".
        AddHandler importer.AddUOToPFD, Sub(type, name) added.Add(type & ":" & name)
        ' Links row 1 (CV-7) to a new source "CV-NEW" of type 0, which the next assertions show to
        ' be a ControlValve.
        importer.ChangeSourceAndType("CV-NEW", 0, 1)
        ' Only scenarios in ScenarioSelected receive data. Here that is just the current scenario.
        importer.ScenarioSelected.Add(FlarenetApplication.Instance.GetCurrentScenario())
        ' This run is expected to return False while still creating the source and writing its
        ' data.
        Assert.False(importer.ExtractData())
        Assert.Equal({"0:CV-NEW"}, added.ToArray())
        Dim cv = Assert.IsType(Of ControlValve)(FlarenetApplication.Instance.GetUnitOps().Single())
        ' 800 and 900 are CV-7's mass flow and pressure from the report. They arrive unchanged as
        ' internal values.
        Assert.Equal({800.0, 900.0}, {cv.SrcData.MassFlow.InternalValue, cv.SrcData.InletPressure.InternalValue})
        ' The name dictionary is keyed in lower case.
        Assert.Equal(0, importer.GetAllSourceNames()("cv-new"))
    End Sub

    <Fact>
    Public Sub ExtractData_RowWithMolWtOnly_SetsTheSourceMolWt_RowWithFractionsKeepsThem()
        Dim importer As New FlarenetFramework.ImportText With {.ModelFileName = WriteReport()}
        ' This must come after WriteReport, because WriteReport starts a new case and would
        ' otherwise discard these three components.
        NewCaseWithParaffins()
        importer.ConstructTable(0)
        importer.ReadData()
        importer.ChangeSourceAndType("PSV-NEW", 1, 0)
        importer.ChangeSourceAndType("CV-NEW", 0, 1)
        importer.ScenarioSelected.Add(FlarenetApplication.Instance.GetCurrentScenario())
        Assert.False(importer.ExtractData())
        Dim sources = FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)().ToDictionary(Function(s) s.Name)
        ' CV-7 has no fractions row, so its reported mol weight of 37 is written to the source
        ' directly.
        Assert.Equal(37.0, sources("CV-NEW").SrcData.MolWt, 6)
        ' PSV-100's fractions 0.75 and 0.25 are kept rather than refitted to its mol weight of
        ' 18.02. Propane, which the report does not list, gets 0.
        Assert.Equal({0.75, 0.25, 0}, sources("PSV-NEW").SrcData.Composition.FractionArray)
    End Sub

End Class
