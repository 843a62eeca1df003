Imports System.Drawing
Imports System.Globalization
Imports System.Reflection

Namespace FlarenetFramework

    ''' <summary>
    ''' The printable tables built from the open case. A table is named "Scenario_Title" ("Title"
    ''' when it belongs to no scenario) and holds display text in the case's units. Each column
    ''' carries ColumnWidth (mm), Repeat (shown again on every page across), Alignment (0 left,
    ''' 2 right), UnitType (an en_UnitEnum name or ""), DataKey (the model property) and DataType
    ''' ("Property1"/"Property2" for a pipe's upstream/downstream end). Result tables carry "UOs",
    ''' row index → pipe. The model keeps the results of the current scenario only, so the result
    ''' tables of another scenario have no rows.
    ''' </summary>
    Public Class RetrieveData

        ''' <summary>Columns of each table: "ColumnName=path/width;..."; a path walks properties, "X(i)" indexes, "X()" calls.</summary>
        Private Const PipeColumns As String = "Name=Name/30;Location=Location/25;UpstreamNode=UpstreamNodeValue/25;DownstreamNode=DownstreamNodeValue/25;" &
            "Length=Length/20;ElevationChange=ElevationChange/20;Material=Material/25;NominalDiameter=NominalDiameter/20;Schedule=Schedule/15;" &
            "InternalDiameter=InternalDiameter/20;WallThickness=WallThickness/20;Roughness=Roughness/20;FittingsLossOffset=FittingsLossOffset/20;" &
            "FittingsLossMultiply=FittingsLossMultiply/20;Ignore=Ignore/15"
        Private Const NodeColumns As String = "Name=Name/30;Type=GetTypeDisplayName()/25;Location=Location/25;UpstreamNode=UpstreamNodeValue/25;" &
            "DownstreamNode=DownstreamNodeValue/25;BranchNode=BranchNodeValue/25;Ignore=Ignore/15"
        Private Const ComponentColumns As String = "Name=Name/30;ID=ID/10;Type=Type/20;MolWt=MolWt/15;NBP=NBP/20;StdLiquidDensity=StdLiquidDensity/20;" &
            "Tc=Tc/20;Pc=Pc/20;AcentricFactor=AcentricFactor/20;Hypothetical=Hypothetical/20"
        Private Const ScenarioColumns As String = "Name=Name/30;Pressure=Pressure/20;CalculateMe=CalculateMe/20"
        Private Const FittingColumns As String = "Pipe=Owner.Name/30;Description=Description/45;KOffset=KOffset/20;KMultiply=KMultipler/20"
        Private Const SourceColumns As String = "Name=Item1.Name/30;Type=Item1.GetTypeDisplayName()/25;Ignored=Item2.Ignored/15;MassFlow=Item2.MassFlow/20;" &
            "MolWt=Item2.Composition.MolWt/15;InletPressure=Item2.InletPressure/20;OutletTemperature=Item2.OutletTemperature/20"
        Private Const ResultColumns As String = "Name=Name/30;MassFlow=ResObj.MassFlow/20;MolWt=ResObj.MolWt/15;" &
            "UpstreamPressure=ResObj.PresProp(0)/20;DownstreamPressure=ResObj.PresProp(1)/20;UpstreamTemperature=ResObj.Temperature(0)/20;" &
            "DownstreamTemperature=ResObj.Temperature(1)/20;UpstreamVelocity=ResObj.Velocity(0)/20;DownstreamVelocity=ResObj.Velocity(1)/20;" &
            "UpstreamMachNo=ResObj.MachNo(0)/15;DownstreamMachNo=ResObj.MachNo(1)/15;UpstreamRhoV2=ResObj.RhoV2(0)/20;DownstreamRhoV2=ResObj.RhoV2(1)/20;" &
            "UpstreamSPL=ResObj.SPL(0)/15;DownstreamSPL=ResObj.SPL(1)/15"
        Private Const PropertyColumns As String = "Name=Name/30;MolWt=ResObj.MolWt/15;MassFlow=ResObj.MassFlow/20;MolarFlow=ResObj.MolarFlow/20;" &
            "RatedFlow=ResObj.RatedFlow/20;UpstreamEnergy=ResObj.Energy(0)/20;DownstreamEnergy=ResObj.Energy(1)/20"
        Private Const MessageColumns As String = "Level=Item1/20;Message=Item3/150"

        ''' <summary>The message categories, one table each; messages of another category go to the first.</summary>
        Private Shared ReadOnly MessageCategories As String() = {"General", "Scenario", "Pipe", "Node", "Source"}

        Public Property DefaultPrintingFont As New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)
        ''' <summary>The height of one line of a row, in hundredths of an inch.</summary>
        Public Property DefaultRowHeight As Integer = 16

        ''' <summary>Added to the font's height to give a line's height.</summary>
        Public ReadOnly Property VerticalCellLeeway As Integer = 10

        ''' <summary>The number of lines of the row's tallest cell.</summary>
        Public Function GetRowHeightCount(row As DataRow) As Integer
            Return row.ItemArray.Select(Function(v) Convert.ToString(v, CultureInfo.CurrentCulture).Split(ChrW(10)).Length).DefaultIfEmpty(1).Max()
        End Function

#Region "Case tables"

        Public Function GetPipeDataTable() As DataTable
            Return BuildTable("Pipes", PipeColumns, Pipes())
        End Function

        ''' <summary>Every node that is not a pipe.</summary>
        Public Function GetNodeDataTable() As DataTable
            Return BuildTable("Nodes", NodeColumns, FlarenetApplication.Instance.GetUnitOps().Where(Function(n) TypeOf n IsNot Pipe))
        End Function

        Public Function GetComponentDataTable() As DataTable
            Return BuildTable("Components", ComponentColumns, FlarenetApplication.Instance.GetComponents())
        End Function

        Public Function GetScenarioDataTable() As DataTable
            Return BuildTable("Scenarios", ScenarioColumns, FlarenetApplication.Instance.GetScenarios())
        End Function

        ''' <summary>The fittings of every pipe, pipe by pipe.</summary>
        Public Function GetFittingDataTable() As DataTable
            Dim fittings = Pipes().SelectMany(Function(p) If(TryCast(Member(p, "Fittings", Nothing), IEnumerable), New Object() {}).Cast(Of Object)())
            Return BuildTable("Fittings", FittingColumns, fittings)
        End Function

        ''' <summary>Each source with its data in the scenario (Nothing: the current one).</summary>
        Public Function GetSourceDataTable(scenario As Object) As DataTable
            Dim scen = If(TryCast(scenario, Scenario), FlarenetApplication.Instance.GetCurrentScenario())
            Dim rows = Sources().Select(Function(s) Tuple.Create(s, scen.GetSourceData(s.UID)))
            Return BuildTable(TableName("Sources", scen), SourceColumns, rows)
        End Function

        ''' <summary>The pressure/flow summary of the current scenario's pipes.</summary>
        Public Function GetResultDataTable() As DataTable
            Return ResultTable("Pressure/Flow Summary", ResultColumns, FlarenetApplication.Instance.GetCurrentScenario())
        End Function

        Public Function GetPhysicalPropertiesDataTable() As DataTable
            Return ResultTable("Physical Properties", PropertyColumns, FlarenetApplication.Instance.GetCurrentScenario())
        End Function

        Public Function GetMoleFractionsDataTable() As DataTable
            Return CompositionTable(FlarenetApplication.Instance.GetCurrentScenario(), en_Basis.MoleFraction)
        End Function

        Public Function GetMassFractionsDataTable() As DataTable
            Return CompositionTable(FlarenetApplication.Instance.GetCurrentScenario(), en_Basis.Mass)
        End Function

        ''' <summary>The case's messages, one table per category (General, Scenario, Pipe, Node, Source).</summary>
        Public Function GetMessageDataSet() As DataSet
            Dim messages = FlarenetApplication.Instance.GetSolver().Messages
            Dim result As New DataSet()
            For Each category In MessageCategories
                Dim rows = messages.Where(Function(m) String.Equals(category, If(MessageCategories.Contains(m.Item2, StringComparer.OrdinalIgnoreCase), m.Item2, MessageCategories(0)), StringComparison.OrdinalIgnoreCase))
                result.Tables.Add(BuildTable("Messages - " & category, MessageColumns, rows.Select(Function(m) Tuple.Create(LevelText(m.Item1), m.Item2, m.Item3))))
            Next
            Return result
        End Function

#End Region

#Region "All scenarios: one table per scenario, in case order"

        Public Function GetSourceDataForAllScenarios() As DataSet
            Return ForAllScenarios(Function(s) GetSourceDataTable(s))
        End Function

        Public Function GetResultDataForAllScenarios() As DataSet
            Return ForAllScenarios(Function(s) ResultTable("Pressure/Flow Summary", ResultColumns, s))
        End Function

        Public Function GetMoleFractionsDataForAllScenarios() As DataSet
            Return ForAllScenarios(Function(s) CompositionTable(s, en_Basis.MoleFraction))
        End Function

        Public Function GetMassFractionsDataForAllScenarios() As DataSet
            Return ForAllScenarios(Function(s) CompositionTable(s, en_Basis.Mass))
        End Function

        Public Function GetPhysicalPropertiesDataForAllScenarios() As DataSet
            Return ForAllScenarios(Function(s) ResultTable("Physical Properties", PropertyColumns, s))
        End Function

#End Region

#Region "Reference databases"

        ''' <summary>The fittings database (id, Description, Offset, Multiply).</summary>
        Public Function GetDbFittingDataTable(fittings As DataTable) As DataTable
            Return DbTable("Pipe Fitting Database", fittings, Nothing)
        End Function

        ''' <summary>One table per material of the schedule database; columns 2-3 (inside diameter, wall) stay in mm.</summary>
        Public Function GetDbScheduleDataSet(schedules As DataSet) As DataSet
            Dim result As New DataSet()
            For Each table As DataTable In schedules.Tables
                result.Tables.Add(DbTable("Pipe Schedules - " & table.TableName, table, {2, 3}))
            Next
            Return result
        End Function

        ''' <summary>
        ''' The component database, one row per component (ID, Name, Type), one column per property
        ''' (ID, Name, UnitType) with the values (ComponentID, PropertyID, Value, internal units)
        ''' in the case's units.
        ''' </summary>
        Public Function GetDbComponentDataTable(components As DataTable, properties As DataTable, values As DataTable) As DataTable
            Dim table = DbTable("Component Database", components.DefaultView.ToTable(False, "Name", "Type"), Nothing)
            For Each prop As DataRow In properties.Rows
                Dim kind = CType([Enum].Parse(GetType(en_UnitEnum), CStr(prop("UnitType"))), en_UnitEnum)
                Dim column = AddColumn(table, CStr(prop("Name")), 20, 2)
                If kind <> en_UnitEnum.None Then column.ExtendedProperties("UnitType") = kind.ToString()
                For i = 0 To components.Rows.Count - 1
                    Dim id = components.Rows(i)("ID")
                    Dim found = values.Select().FirstOrDefault(Function(v) v("ComponentID").Equals(id) AndAlso v("PropertyID").Equals(prop("ID")))
                    If found IsNot Nothing Then table.Rows(i)(column) = UnitConversion.FromInternal(CDbl(found("Value")), kind, en_Units.DEFAULT).ToString("f2", CultureInfo.CurrentCulture)
                Next
            Next
            Return table
        End Function

#End Region

#Region "Building"

        Private Shared Function Pipes() As List(Of Pipe)
            Return FlarenetApplication.Instance.GetUnitOps().OfType(Of Pipe)().ToList()
        End Function

        Private Shared Function Sources() As List(Of SourceBase)
            Return FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)().ToList()
        End Function

        Private Shared Function TableName(title As String, scenario As Scenario) As String
            Return scenario.Name & "_" & title
        End Function

        Private Shared Function LevelText(level As Integer) As String
            Return If(level = 1, "Error", If(level = 2, "Warning", "Information"))
        End Function

        Private Shared Function ForAllScenarios(build As Func(Of Scenario, DataTable)) As DataSet
            Dim result As New DataSet()
            For Each scen In FlarenetApplication.Instance.GetScenarios()
                result.Tables.Add(build(scen))
            Next
            Return result
        End Function

        ''' <summary>The pipes' results in the scenario (none unless it is the current one), with "UOs".</summary>
        Private Shared Function ResultTable(title As String, columns As String, scenario As Scenario) As DataTable
            Dim rows = If(scenario Is FlarenetApplication.Instance.GetCurrentScenario(), Pipes(), New List(Of Pipe))
            Dim table = BuildTable(TableName(title, scenario), columns, rows)
            Dim uos As New Dictionary(Of Integer, UnitOperationBase)
            For i = 0 To rows.Count - 1
                uos.Add(i, rows(i))
            Next
            table.ExtendedProperties("UOs") = uos
            Return table
        End Function

        ''' <summary>Each source's composition in the scenario, one column per component of the case.</summary>
        Private Shared Function CompositionTable(scenario As Scenario, basis As en_Basis) As DataTable
            Dim title = If(basis = en_Basis.Mass, "Mass Fractions", "Mole Fractions")
            Dim rows = Sources().Select(Function(s) Tuple.Create(s, scenario.GetSourceData(s.UID))).ToList()
            Dim table = BuildTable(TableName(title, scenario), "Name=Item1.Name/30", rows)
            Dim format = XmlUtility.GetFormat("Composition", "Fraction")
            For Each comp In FlarenetApplication.Instance.GetComponents()
                Dim column = AddColumn(table, comp.Name, 20, 2)
                column.ExtendedProperties("DataKey") = "Fraction"
                For i = 0 To rows.Count - 1
                    Dim composition = TryCast(Member(rows(i).Item2, "Composition", Nothing), Composition)
                    If composition IsNot Nothing Then table.Rows(i)(column) = composition.FractionsOn(basis)(column.Ordinal - 1).ToString(format, CultureInfo.CurrentCulture)
                Next
            Next
            Return table
        End Function

        ''' <summary>A text copy of a database table; numbers right-aligned in f2, unitColumns in SmallLength.</summary>
        Private Shared Function DbTable(title As String, source As DataTable, unitColumns As Integer()) As DataTable
            Dim table As New DataTable(title)
            For Each sourceColumn As DataColumn In source.Columns
                Dim isText = sourceColumn.DataType Is GetType(String)
                Dim column = AddColumn(table, sourceColumn.ColumnName, If(isText, 45, 20), If(isText, 0, 2))
                If unitColumns IsNot Nothing AndAlso unitColumns.Contains(sourceColumn.Ordinal) Then column.ExtendedProperties("UnitType") = en_UnitEnum.SmallLength.ToString()
            Next
            For Each sourceRow As DataRow In source.Rows
                table.Rows.Add(sourceRow.ItemArray.Select(Function(v) If(TypeOf v Is Double, CDbl(v).ToString("f2", CultureInfo.CurrentCulture), Convert.ToString(v, CultureInfo.CurrentCulture))).ToArray())
            Next
            Return table
        End Function

        ''' <summary>A text column with the printing properties; the first column repeats on every page.</summary>
        Private Shared Function AddColumn(table As DataTable, name As String, width As Integer, alignment As Integer) As DataColumn
            Dim column = table.Columns.Add(name, GetType(String))
            column.ExtendedProperties("ColumnWidth") = width
            column.ExtendedProperties("Repeat") = column.Ordinal = 0
            column.ExtendedProperties("Alignment") = alignment
            column.ExtendedProperties("UnitType") = String.Empty
            column.ExtendedProperties("DataKey") = name
            column.ExtendedProperties("DataType") = String.Empty
            Return column
        End Function

        ''' <summary>A table with a row per item and the columns of the spec, each cell the text of its path on the item.</summary>
        Private Shared Function BuildTable(name As String, columns As String, items As IEnumerable) As DataTable
            Dim table As New DataTable(name)
            Dim paths As New List(Of String)
            For Each spec In columns.Split(";"c)
                Dim parts = spec.Split("="c, "/"c)
                Dim column = AddColumn(table, parts(0), CInt(parts(2)), 0)
                Dim last = parts(1).Split("."c).Last()
                Dim open = last.IndexOf("("c)
                column.ExtendedProperties("DataKey") = If(open < 0, last, last.Substring(0, open))
                If open >= 0 AndAlso Not last.EndsWith("()") Then column.ExtendedProperties("DataType") = "Property" & (CInt(last.Substring(open + 1, last.Length - open - 2)) + 1)
                paths.Add(parts(1))
            Next
            For Each item In items
                Dim row = table.NewRow()
                For Each column As DataColumn In table.Columns
                    row(column) = CellText(item, paths(column.Ordinal), column)
                Next
                table.Rows.Add(row)
            Next
            Return table
        End Function

        ''' <summary>
        ''' The display text of the path on item: "" when it does not resolve or holds no value
        ''' (-32767), Yes/No for a flag, a number in its property's format. A number also makes its
        ''' column right-aligned and gives it the unit of its sim var.
        ''' </summary>
        Private Shared Function CellText(item As Object, path As String, column As DataColumn) As String
            Dim owner As Object = Nothing
            Dim value = item
            Dim name As String = Nothing
            For Each segment In path.Split("."c)
                If value Is Nothing Then Return String.Empty
                owner = value
                value = Member(owner, segment, name)
            Next
            Dim model = TryCast(owner, BaseObject)
            Dim var = If(TryCast(value, DoubleSimVar), If(model Is Nothing, Nothing, TryCast(model.PropertyByName(name), DoubleSimVar)))
            If TypeOf value Is SimVarBase Then value = DirectCast(value, SimVarBase).ValueAsObject
            If value Is Nothing Then Return String.Empty
            If TypeOf value Is Boolean Then Return If(CBool(value), "Yes", "No")
            If TypeOf value Is Double OrElse TypeOf value Is Integer Then
                column.ExtendedProperties("Alignment") = 2
                If var IsNot Nothing AndAlso var.UnitType <> en_UnitEnum.None Then column.ExtendedProperties("UnitType") = var.UnitType.ToString()
                If TypeOf value Is Double AndAlso CDbl(value) = EmptyValue Then Return String.Empty
                If model IsNot Nothing Then value = model.FormatValue(name, value)
            End If
            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>The public property ("X", or "X(i)" indexed) or parameterless method ("X()") of owner; Nothing when it has none.</summary>
        Private Shared Function Member(owner As Object, segment As String, ByRef name As String) As Object
            Dim open = segment.IndexOf("("c)
            name = If(open < 0, segment, segment.Substring(0, open))
            Dim memberName = name
            If segment.EndsWith("()") Then
                Dim method = owner.GetType().GetMethod(name, Type.EmptyTypes)
                Return If(method Is Nothing, Nothing, method.Invoke(owner, Nothing))
            End If
            Dim info = owner.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(Function(p) p.Name = memberName)
            If info Is Nothing Then Return Nothing
            If open < 0 Then Return info.GetValue(owner, Nothing)
            Return info.GetValue(owner, New Object() {CInt(segment.Substring(open + 1, segment.Length - open - 2))})
        End Function

#End Region

    End Class

End Namespace
