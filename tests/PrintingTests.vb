Imports System.Globalization
Imports System.IO
Imports FlarenetFramework
Imports WpfDialogs

''' <summary>The printable tables RetrieveData builds from a small case, and their text export.</summary>
<Collection("FlarenetApplication")>
Public Class PrintingTests

    ''' <summary>
    ''' The application is one shared instance, so the class joins the "FlarenetApplication" xUnit
    ''' collection, whose tests xUnit runs one at a time rather than in parallel.
    ''' </summary>
    Private ReadOnly m_App As FlarenetApplication = FlarenetApplication.Instance
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets a new case; the
    ''' single-row checks below rely on it starting empty.
    ''' </summary>
    Private ReadOnly m_Case As FlarenetCase = FlarenetApplication.Instance.NewCase()
    ''' <summary>
    ''' The Get methods take no case argument; they read the model the application currently holds,
    ''' which here is the case made just above.
    ''' </summary>
    Private ReadOnly m_Data As New RetrieveData()

    ''' <summary>
    ''' The new unit is named so the tables' Name columns can be checked; DirectCast throws if the
    ''' returned object is not a T.
    ''' </summary>
    Private Function Create(Of T As UnitOperationBase)(name As String) As T
        Dim node = DirectCast(m_App.CreateNewUnitOperationObject(Me, GetType(T), True, False), T)
        node.Name = name
        Return node
    End Function

    ''' <summary>
    ''' Expected cells are formatted the way the tables format them: two decimals in the current
    ''' culture. So 0.5 gives "0.50" whatever the machine's decimal separator is.
    ''' </summary>
    Private Shared Function Text(value As Double) As String
        Return value.ToString("f2", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Reads printing metadata that the table builders store in a column's ExtendedProperties; an
    ''' unknown key gives Nothing, while an unknown column name gives a NullReferenceException.
    ''' </summary>
    Private Shared Function Column(table As DataTable, name As String, key As String) As Object
        Return table.Columns(name).ExtendedProperties(key)
    End Function

    <Fact>
    Public Sub PipeTable_HasPrintColumnsUnitsAndDisplayValues()
        Dim pipe = Create(Of Pipe)("P-1")
        Dim node = Create(Of Connector)("C-1")
        ' The pipe's upstream end is tied to the connector's downstream side and committed to the
        ' saved set before any table is built; both the pipe row and the node row show this link.
        pipe.AddConnection(ConnectionPosition.Upstream, New ConnectionInfo(ConnectionPosition.Downstream, node))
        pipe.SaveConnectionsFromEditingToSaved()
        ' The value 101.6 is stored and the case is then put in British units, so the cell is
        ' expected as "4.00": 101.6 / 25.4 = 4, a SmallLength in millimetres shown in inches.
        pipe.InternalDiameter.InternalValue = 101.6
        m_Case.SetCurrentUnit(en_Units.British)

        Dim table = m_Data.GetPipeDataTable()
        ' Name comes first and is repeated, with width 30; the diameter column is tagged
        ' SmallLength with Alignment 2, and the text column Location has Alignment 0.
        Assert.Equal("Pipes", table.TableName)
        Assert.Equal("Name", table.Columns(0).ColumnName)
        Assert.True(CBool(Column(table, "Name", "Repeat")))
        Assert.False(CBool(Column(table, "InternalDiameter", "Repeat")))
        Assert.Equal(30, Column(table, "Name", "ColumnWidth"))
        Assert.Equal("SmallLength", Column(table, "InternalDiameter", "UnitType"))
        Assert.Equal(2, Column(table, "InternalDiameter", "Alignment"))
        Assert.Equal(0, Column(table, "Location", "Alignment"))
        ' Single throws unless the case holds exactly one pipe.
        Dim row = table.Rows.Cast(Of DataRow).Single()
        Assert.Equal("P-1", row("Name"))
        Assert.Equal("C-1", row("UpstreamNode"))
        ' An open end prints as "", and booleans print as "No"/"Yes" text, as the Ignored column
        ' shows later.
        Assert.Equal("", row("DownstreamNode"))
        Assert.Equal(Text(4), row("InternalDiameter"))
        Assert.Equal("No", row("Ignore"))

        ' The fitting is added after the pipe table was built; GetFittingDataTable reads the model
        ' afresh and lists the owning pipe's name for each fitting.
        pipe.Fittings.Add(New Fitting(pipe, "Elbow") With {.KOffset = 0.5})
        Dim fittings = m_Data.GetFittingDataTable()
        Assert.Equal({"P-1", "Elbow", Text(0.5)}, {fittings.Rows(0)("Pipe"), fittings.Rows(0)("Description"), fittings.Rows(0)("KOffset")})

        ' Only the connector counts as a node, and its row shows the link from its own side.
        Dim nodes = m_Data.GetNodeDataTable()
        Assert.Equal({"C-1"}, nodes.Rows.Cast(Of DataRow).Select(Function(r) r("Name")).ToArray())
        Assert.Equal("P-1", nodes.Rows(0)("DownstreamNode"))
    End Sub

    <Fact>
    Public Sub ResultTable_MapsRowsToPipesAndMarksEnds()
        Dim pipe = Create(Of Pipe)("P-1")
        ' PresProp(0) feeds the upstream pressure and PresProp(1) feeds the downstream pressure.
        pipe.ResObj.PresProp(0).InternalValue = 250
        pipe.ResObj.PresProp(1).InternalValue = 120
        ' Mass flow is set, yet UpstreamVelocity is expected empty, so the table derives no
        ' velocity from the mass flow.
        pipe.ResObj.MassFlow = 1000

        Dim table = m_Data.GetResultDataTable()
        Assert.Equal(m_App.GetCurrentScenario().Name & "_Pressure/Flow Summary", table.TableName)
        Assert.Equal(Text(250), table.Rows(0)("UpstreamPressure"))
        Assert.Equal(Text(120), table.Rows(0)("DownstreamPressure"))
        Assert.Equal("", table.Rows(0)("UpstreamVelocity"))
        ' DataKey names the result member a column reads; DataType tells the two ends apart,
        ' Property1 for upstream and Property2 for downstream, as the Mach columns show.
        Assert.Equal("PresProp", Column(table, "DownstreamPressure", "DataKey"))
        Assert.Equal("Property1", Column(table, "UpstreamMachNo", "DataType"))
        Assert.Equal("Property2", Column(table, "DownstreamMachNo", "DataType"))
        Assert.Equal("Pressure", Column(table, "UpstreamPressure", "UnitType"))
        Assert.True(table.Columns.Cast(Of DataColumn).Where(Function(c) CStr(c.ExtendedProperties("DataKey")) = "Velocity").All(Function(c) c.ColumnName.ToLower().StartsWith("upstream") OrElse c.ColumnName.ToLower().StartsWith("downstream")))
        ' The row map survives the copy FormPrint prints from.
        Dim uos = DirectCast(table.DeepClone().ExtendedProperties("UOs"), Dictionary(Of Integer, UnitOperationBase))
        ' The "UOs" map goes from row index to the unit behind that row; after the clone it must
        ' still hold the very same pipe object, under key 0.
        Assert.Same(pipe, uos(0))
    End Sub

    <Fact>
    Public Sub AllScenarios_OneTablePerScenarioInCaseOrder()
        ' The scenario is built and added in two separate steps, and the name "Fire" comes from
        ' the argument.
        Dim second = m_Case.ScenManager.CreateScenario("Fire", True)
        m_Case.ScenManager.AddScenario(second)
        Create(Of Pipe)("P-1")
        ' The source is created after Fire joined the case and still has data in Fire; Ignored is
        ' set in the Fire copy only.
        Dim source = Create(Of SourceBase)("PSV-1")
        second.GetSourceData(source.UID).Ignored = True

        ' There is one table per scenario, named after the scenario plus "_Sources", in case
        ' order.
        Dim sources = m_Data.GetSourceDataForAllScenarios()
        Dim first = m_App.GetScenarios()(0).Name
        Assert.Equal({first & "_Sources", "Fire_Sources"}, sources.Tables.Cast(Of DataTable).Select(Function(t) t.TableName).ToArray())
        Assert.Equal("No", sources.Tables(0).Rows(0)("Ignored"))
        Assert.Equal("Yes", sources.Tables(1).Rows(0)("Ignored"))
        Assert.Equal("PSV-1", sources.Tables(1).Rows(0)("Name"))

        ' Only the current scenario has results in the model.
        Dim results = m_Data.GetResultDataForAllScenarios()
        Assert.Equal(2, results.Tables.Count)
        Assert.Equal(1, results.Tables(0).Rows.Count)
        Assert.Equal(0, results.Tables(1).Rows.Count)
        ' The empty Fire table keeps the same column set as the table holding the pipe's row.
        Assert.Equal(results.Tables(0).Columns.Count, results.Tables(1).Columns.Count)
        Assert.Equal(2, m_Data.GetPhysicalPropertiesDataForAllScenarios().Tables.Count)

        ' Scenario rows follow the same order as the per-scenario tables.
        Dim scenarios = m_Data.GetScenarioDataTable()
        Assert.Equal({first, "Fire"}, scenarios.Rows.Cast(Of DataRow).Select(Function(r) r("Name")).ToArray())
    End Sub

    <Fact>
    Public Sub CompositionTables_HaveAColumnPerComponent()
        ' Only Methane gets a Type and a MolWt; GetComponents()(0) is the first component created.
        m_App.CreateNewComponent(New Component(False, "Methane") With {.Type = "Paraffin"})
        m_App.CreateNewComponent(New Component(False, "Ethane"))
        m_App.GetComponents()(0).MolWt.InternalValue = 16.043
        ' The fraction tables have one row per source, and after Name they have one column per
        ' component in creation order.
        Create(Of SourceBase)("PSV-1")

        Dim mass = m_Data.GetMassFractionsDataTable()
        Assert.EndsWith("_Mass Fractions", mass.TableName)
        Assert.Equal({"Name", "Methane", "Ethane"}, mass.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal("Fraction", Column(mass, "Ethane", "DataKey"))
        Assert.Equal(1, mass.Rows.Count)
        Assert.EndsWith("_Mole Fractions", m_Data.GetMoleFractionsDataForAllScenarios().Tables(0).TableName)

        Dim components = m_Data.GetComponentDataTable()
        Assert.Equal("Methane", components.Rows(0)("Name"))
        ' IDs count from 1 in creation order and print as text; a MolWt that was never set prints
        ' as "".
        Assert.Equal("1", components.Rows(0)("ID"))
        Assert.Equal(Text(16.043), components.Rows(0)("MolWt"))
        Assert.Equal("", components.Rows(1)("MolWt"))
        Assert.Equal("Temperature", Column(components, "NBP", "UnitType"))
    End Sub

    <Fact>
    Public Sub Messages_FiveTablesByCategory()
        ' AddMessage takes a level, a category and the text; level 2 is expected to print as
        ' "Warning" and level 1 as "Error".
        m_App.GetSolver().AddMessage(2, "Source", "PSV-1 is over its back pressure.")
        m_App.GetSolver().AddMessage(1, "Solver", "Not converged.")

        Dim messages = m_Data.GetMessageDataSet()
        ' Five tables come back although only two messages exist; the Pipe table is present but
        ' empty, and the "Solver" message lands in General.
        Assert.Equal(5, messages.Tables.Count)
        Dim source = messages.Tables("Messages - Source")
        Assert.Equal("Warning", source.Rows(0)("Level"))
        Assert.Equal("PSV-1 is over its back pressure.", source.Rows(0)("Message"))
        Assert.Equal("Error", messages.Tables("Messages - General").Rows(0)("Level"))
        Assert.Equal(0, messages.Tables("Messages - Pipe").Rows.Count)
    End Sub

    <Fact>
    Public Sub DatabaseTables_KeepScheduleMillimetresAndConvertComponentData()
        ' A schedule set in the layout the builder reads: one table per material, with text
        ' Nominal and Schedule columns and numeric diameter and wall thickness columns.
        Dim schedules As New DataSet()
        Dim steel = schedules.Tables.Add("CarbonSteel")
        steel.Columns.Add("Nominal", GetType(String))
        steel.Columns.Add("Schedule", GetType(String))
        steel.Columns.Add("InternalDiameter", GetType(Double))
        steel.Columns.Add("WallThickness", GetType(Double))
        steel.Rows.Add("4 inch", "40", 102.26, 6.02)
        ' Each source table becomes "Pipe Schedules - " plus its own name; 102.26 comes back as it
        ' is in the source row, and text columns get an empty UnitType.
        Dim table = m_Data.GetDbScheduleDataSet(schedules).Tables(0)
        Assert.Equal("Pipe Schedules - CarbonSteel", table.TableName)
        Assert.Equal(Text(102.26), table.Rows(0)(2))
        Assert.Equal("SmallLength", table.Columns(3).ExtendedProperties("UnitType"))
        Assert.Equal("", table.Columns(1).ExtendedProperties("UnitType"))

        ' The three tables are joined by ID: value rows are keyed by ComponentID and PropertyID
        ' and given out of row order, so they must be matched by ID, not by position.
        Dim components As New DataTable()
        components.Columns.Add("ID", GetType(Integer))
        components.Columns.Add("Name", GetType(String))
        components.Columns.Add("Type", GetType(String))
        components.Rows.Add(1, "Methane", "Paraffin")
        components.Rows.Add(2, "Water", "Misc")
        Dim properties As New DataTable()
        properties.Columns.Add("ID", GetType(Integer))
        properties.Columns.Add("Name", GetType(String))
        properties.Columns.Add("UnitType", GetType(String))
        properties.Rows.Add(1, "MolWt", "None")
        properties.Rows.Add(2, "NBP", "Temperature")
        Dim values As New DataTable()
        values.Columns.Add("ComponentID", GetType(Integer))
        values.Columns.Add("PropertyID", GetType(Integer))
        values.Columns.Add("Value", GetType(Double))
        values.Rows.Add(2, 2, 100.0)
        values.Rows.Add(1, 1, 16.043)
        ' British units apply when the table is built: NBP 100 (°C) is expected as 212 (°F), while
        ' MolWt, whose unit type is "None", stays 16.043.
        m_Case.SetCurrentUnit(en_Units.British)
        Dim db = m_Data.GetDbComponentDataTable(components, properties, values)
        ' The ID column is dropped, leaving Name and Type followed by one column per property row.
        Assert.Equal({"Name", "Type", "MolWt", "NBP"}, db.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal(Text(212), db.Rows(1)("NBP"))
        Assert.Equal(Text(16.043), db.Rows(0)("MolWt"))
        ' A missing value stays DBNull here, unlike the "" the model tables print; the unit type
        ' "None" becomes an empty UnitType.
        Assert.True(IsDBNull(db.Rows(0)("NBP")))
        Assert.Equal("Temperature", Column(db, "NBP", "UnitType"))
        Assert.Equal("", Column(db, "MolWt", "UnitType"))
    End Sub

    <Fact>
    Public Sub ReferenceDatabases_FromTheDataFile()
        ' The same builder, this time fed from the data services' own tables.
        Dim db = m_Data.GetDbComponentDataTable(DataServices.ComponentDataService.GetComponentTable(), DataServices.ComponentDataService.GetPropertyTable(), DataServices.ComponentDataService.GetPropertyValueTable())
        Dim methane = db.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Name")) = "Methane")
        Assert.Equal(Text(-82.6), methane("Tc"))
        Assert.Equal("Pressure", Column(db, "Pc", "UnitType"))
        Assert.True(IsDBNull(db.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Name")) = "CO2")("NBP")))

        Dim schedules = m_Data.GetDbScheduleDataSet(DataServices.PipeDataService.GetScheduleDataset())
        Assert.True(schedules.Tables.Count >= 2)
        Dim fittings = m_Data.GetDbFittingDataTable(DataServices.FittingsDataService.GetFittingTable())
        Assert.Equal("Pipe Fitting Database", fittings.TableName)
        ' The table is renamed "Pipe Fitting Database" and keeps one row per source row.
        Assert.Equal(DataServices.FittingsDataService.GetFittingTable().Rows.Count, fittings.Rows.Count)
    End Sub

    <Fact>
    Public Sub RowHeight_IsTheTallestCell()
        Dim table = m_Data.GetPipeDataTable()
        table.Columns.Add("Note")
        Dim row = table.Rows.Add("P-9")
        ' Rows.Add("P-9") fills only Name. GetRowHeightCount gives the line count of the tallest
        ' cell: 1 while every cell is one line, and 2 once Note holds a CrLf.
        Assert.Equal(1, m_Data.GetRowHeightCount(row))
        row("Note") = "one" & vbCrLf & "two"
        Assert.Equal(2, m_Data.GetRowHeightCount(row))
    End Sub

    <Fact>
    Public Sub TextExport_OfThePipeTable_WritesCaptionsUnitsAndRows()
        Dim pipe = Create(Of Pipe)("P-1")
        pipe.InternalDiameter.InternalValue = 154.06
        Dim table = m_Data.GetPipeDataTable()
        Dim path = IO.Path.GetTempFileName()
        Using writer As New StreamWriter(path)
            ' WriteTableColumn writes the table name and the caption lines, and WriteTableContent
            ' writes the quoted rows.
            Dim printer As ITextPrinter = New DelimitedTextPrinter(",")
            printer.WriteTableColumn(writer, table)
            printer.WriteTableContent(writer, table)
        End Using
        Dim lines = File.ReadAllLines(path)
        File.Delete(path)
        Dim columns = table.Columns.Count
        ' The first caption line starts with the Name field; the diameter caption is split, with
        ' "Internal" on that line and "Diameter" on the next, followed by the units line and then
        ' the data.
        Dim index = Array.FindIndex(lines, Function(l) l.StartsWith("""Name"","))
        Assert.Equal("Pipes", lines(0).Trim())
        Assert.Contains("""Internal""", lines(index))
        Assert.Contains("""Diameter""", lines(index + 1))
        ' The units line has one comma-separated field per column; this split assumes no unit
        ' string contains a comma.
        Assert.Equal(columns, lines(index + 2).Split(","c).Length)
        Assert.Contains("""(" & XmlUtility.GetUnitString("SmallLength") & ")""", lines(index + 2))
        Assert.StartsWith("""P-1"",", lines(index + 3))
        Assert.Contains("""" & Text(154.06) & """", lines(index + 3))

        Using writer As New StreamWriter(path)
            Dim printer As ITextPrinter = New FixedLengthTextPrinter(20)
            printer.WriteTableContent(writer, table)
        End Using
        Dim fixedRow = File.ReadAllLines(path)(0)
        File.Delete(path)
        Assert.Equal(20 * columns, fixedRow.Length)
        Assert.StartsWith("P-1".PadRight(20), fixedRow)
        Assert.Contains(Text(154.06).PadRight(20), fixedRow)
    End Sub

    <Fact>
    Public Sub PrintOptions_AreKeptAndWrittenToTheSettingsFolder()
        ' Settings are pointed at a new temporary folder so the real PrintOptions.txt is not
        ' touched; Finally puts the old path back even when an assertion fails.
        Dim saved = XmlUtility.SettingsFolder
        XmlUtility.SettingsFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Try
            ' The list is kept for GetPrintOptions and written one option per line in the given
            ' order; the folder is created in the process, since the test never creates it.
            m_App.UpdatePrintOptions(New List(Of String) From {"Pipe", "Mass Fraction"})
            Assert.Equal({"Pipe", "Mass Fraction"}, m_App.GetPrintOptions())
            Assert.Equal({"Pipe", "Mass Fraction"}, File.ReadAllLines(Path.Combine(XmlUtility.SettingsFolder, "PrintOptions.txt")))
        Finally
            Directory.Delete(XmlUtility.SettingsFolder, True)
            XmlUtility.SettingsFolder = saved
        End Try
    End Sub

End Class
