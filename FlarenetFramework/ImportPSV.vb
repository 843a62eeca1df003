Imports System.Collections.ObjectModel

Namespace FlarenetFramework

    ''' <summary>A relief-valve importer: maps simulator valves and scenarios to flare sources and scenarios.</summary>
    Public Interface IImportPSV
        Property ModelFileName As String
        Property ComponentDataIndex As Integer
        ReadOnly Property PSVMaps As List(Of SimulatorFntPSVMap)
        Property ScenarioMappingRuleList As ObservableCollection(Of IScenarioMappingRule)
        Sub Clear()
        Sub ClearTemporaryFiles()
        Sub ClearMyAddedFntPSVs()
        ''' <summary>True when every mapped value was written.</summary>
        Function ExtractData() As Boolean
        Function GetAllSourceNames() As Dictionary(Of String, Integer)
        Sub SetPSVMap(simPsv As String, simScenario As String, fntPsv As String, fntScenario As String)
        Function GetPSVMap(simPsv As String) As SimulatorFntPSVMap
        Sub SetAutoScenarioMaps(simPsv As String, simScenario As String, fntScenario As String)
        Sub AddPSVIfRequired(name As String, Optional ByRef rv As ReliefValve = Nothing)
        Function GetMyFlarenetPsv(name As String) As ReliefValve
        Sub UpdateBinding(fntScenario As String)
        Function SaveXML(file As String) As XMLStatus
        Function LoadXML(file As String) As XMLStatus
    End Interface

    ''' <summary>
    ''' The mapping part of the relief-valve importers (their reader, LoadSafetyCase, is a
    ''' stand-in). One SimulatorFntPSVMap per simulator valve; the link table shows, for one flare
    ''' scenario at a time, each valve's flare source and the simulator scenario linked to it.
    ''' </summary>
    Partial Public MustInherit Class ImportPSVBase
        Inherits ImportSourcesBase
        Implements IImportPSV

        ''' <summary>
        ''' Callback LoadXML passes each flare scenario name to before linking to it; it may be
        ''' Nothing, and then no scenario is added.
        ''' </summary>
        Private ReadOnly m_AddScenario As AddImportSetScenario
        ''' <summary>
        ''' One map per simulator relief valve. LoadSafetyCase fills it and Clear empties it, and
        ''' GetPSVMap, ReadData, UpdateBinding, SaveXML and LoadXML all work only on the valves it
        ''' holds.
        ''' </summary>
        Private ReadOnly m_Maps As New List(Of SimulatorFntPSVMap)
        ''' <summary>
        ''' Relief valves created by AddPSVIfRequired. ClearMyAddedFntPSVs removes them from the
        ''' case, and ExtractData empties the list so that valves that received data are kept.
        ''' </summary>
        Private ReadOnly m_Added As New List(Of ReliefValve)
        ''' <summary>
        ''' This importer's own link table, separate from the base table. ConstructTable creates it,
        ''' and UpdateBinding refills it for one flare scenario at a time.
        ''' </summary>
        Private m_PsvTable As DataTable

        Protected Sub New(addScenAction As AddImportSetScenario)
            m_AddScenario = addScenAction
        End Sub

        Public ReadOnly Property PSVMaps As List(Of SimulatorFntPSVMap) Implements IImportPSV.PSVMaps
            Get
                Return m_Maps
            End Get
        End Property

        Public Property ScenarioMappingRuleList As New ObservableCollection(Of IScenarioMappingRule) Implements IImportPSV.ScenarioMappingRuleList

        ''' <summary>
        ''' Private explicit implementation that forwards to the base property, so the interface and
        ''' the base class share one file name.
        ''' </summary>
        Private Property PsvModelFileName As String Implements IImportPSV.ModelFileName
            Get
                Return ModelFileName
            End Get
            Set(value As String)
                ModelFileName = value
            End Set
        End Property

        ''' <summary>
        ''' Forwards to the base ComponentDataIndex, the composition set LoadSafetyCase reads.
        ''' </summary>
        Private Property PsvComponentDataIndex As Integer Implements IImportPSV.ComponentDataIndex
            Get
                Return ComponentDataIndex
            End Get
            Set(value As Integer)
                ComponentDataIndex = value
            End Set
        End Property

        ''' <summary>
        ''' Forwards to the base method, which maps relief valves to 1 and other sources to 0,
        ''' without regard to case.
        ''' </summary>
        Private Function PsvSourceNames() As Dictionary(Of String, Integer) Implements IImportPSV.GetAllSourceNames
            Return GetAllSourceNames()
        End Function

        ''' <summary>The link table: simulator valve, flare source, type, simulator scenario, mass flow, relieving pressure and temperature.</summary>
        Public Overrides Function ConstructTable(mode As Integer) As DataTable
            ' mode is ignored. Unlike the base table, this one gets seven String columns and none
            ' of the buffered rows; UpdateBinding supplies the rows.
            m_PsvTable = New DataTable("ReliefValves")
            For Each column In {"Simulator PSV", "Flare Source", "Type", "Scenario"}
                m_PsvTable.Columns.Add(column, GetType(String))
            Next
            For Each column In {"Mass Flow|MassFlow", "Relieving Pressure|Pressure", "Relieving Temperature|Temperature"}
                Dim parts = column.Split("|"c)
                ' Appends the unit string in parentheses to the header, such as "Mass Flow (" +
                ' unit + ")". The parentheses are added even when the unit string is empty.
                m_PsvTable.Columns.Add(parts(0) & " (" & XmlUtility.GetUnitString(parts(1)) & ")", GetType(String))
            Next
            Return m_PsvTable
        End Function

        ''' <summary>One buffered row per valve of the loaded case; False when the case has none.</summary>
        Public Overrides Function ReadData() As Boolean
            ' Rows come from m_Maps, not from the file, so LoadSafetyCase must run first. Each row
            ' is typed 1, a relief valve.
            ClearRows()
            For Each map In m_Maps
                AddRow(New ImportedSource(map.SimulatorPSVName) With {.Type = 1})
            Next
            Return HasSourceBufferData()
        End Function

        Public Overrides Sub Clear() Implements IImportPSV.Clear
            MyBase.Clear()
            m_Maps.Clear()
            ' Keeps the table object, which the dialog may still be bound to, and empties only its
            ' rows.
            If m_PsvTable IsNot Nothing Then m_PsvTable.Rows.Clear()
        End Sub

        ''' <summary>Fills the link table for the flare scenario.</summary>
        Public Sub UpdateBinding(fntScenario As String) Implements IImportPSV.UpdateBinding
            ' Builds the table on first use, so UpdateBinding can be called before ConstructTable.
            If m_PsvTable Is Nothing Then ConstructTable(0)
            m_PsvTable.Rows.Clear()
            Dim units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()
            For Each map In m_Maps
                ' Each valve gets exactly one row, in m_Maps order, whether or not it has a link
                ' for this flare scenario. An unlinked valve shows empty scenario and value cells.
                Dim linked = map.MappedScenario(fntScenario)
                If linked Is Nothing Then
                    ' The seven values match the seven columns made by ConstructTable. Type is
                    ' always the text "ReliefValve" here.
                    m_PsvTable.Rows.Add(map.SimulatorPSVName, map.FntPsvName, "ReliefValve", String.Empty, String.Empty, String.Empty, String.Empty)
                Else
                    m_PsvTable.Rows.Add(map.SimulatorPSVName, map.FntPsvName, "ReliefValve", linked.SimulatorScenarioName, linked.GetSimulatorMassFlowTextValue(units),
                                        linked.GetSimulatorRelievingPressureTextValue(units), linked.GetSimulatorRelievingTemperatureTextValue(units))
                End If
            Next
        End Sub

        Public Function GetPSVMap(simPsv As String) As SimulatorFntPSVMap Implements IImportPSV.GetPSVMap
            ' First map whose simulator valve name matches, ignoring case; Nothing when no valve
            ' matches.
            Return m_Maps.Find(Function(m) String.Equals(m.SimulatorPSVName, simPsv, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Links the simulator valve to the flare source and, for the flare scenario, to the simulator scenario ("" unlinks).</summary>
        Public Sub SetPSVMap(simPsv As String, simScenario As String, fntPsv As String, fntScenario As String) Implements IImportPSV.SetPSVMap
            Dim map = GetPSVMap(simPsv)
            If map Is Nothing Then Return
            ' A Nothing or blank flare name becomes "", which ExtractData and SaveXML treat as no
            ' flare source.
            map.FntPsvName = If(fntPsv, String.Empty).Trim()
            map.LinkScenario(simScenario, fntScenario)
        End Sub

        ''' <summary>Records a link made by an automatic rule.</summary>
        Public Sub SetAutoScenarioMaps(simPsv As String, simScenario As String, fntScenario As String) Implements IImportPSV.SetAutoScenarioMaps
            Dim map = GetPSVMap(simPsv)
            ' Does nothing when either the valve or its simulator scenario is unknown.
            Dim scenarioMap = If(map Is Nothing, Nothing, map.GetPSVScenarioMap(simScenario))
            If scenarioMap IsNot Nothing Then scenarioMap.AddFntScenarioName(fntScenario, True)
        End Sub

        ''' <summary>rv is the case's relief valve of that name; a new one is created (and remembered) when no source has the name.</summary>
        Public Sub AddPSVIfRequired(name As String, Optional ByRef rv As ReliefValve = Nothing) Implements IImportPSV.AddPSVIfRequired
            ' The lookup ignores case and covers every kind of source. If the name belongs to a
            ' control valve, nothing is created and rv comes back Nothing.
            Dim source = FindSource(name)
            If source Is Nothing Then
                source = CreateSource(name.Trim(), 1)
                ' Remembered so ClearMyAddedFntPSVs can undo the creation if the import is
                ' abandoned.
                m_Added.Add(DirectCast(source, ReliefValve))
            End If
            rv = TryCast(source, ReliefValve)
        End Sub

        Public Function GetMyFlarenetPsv(name As String) As ReliefValve Implements IImportPSV.GetMyFlarenetPsv
            Return TryCast(FindSource(name), ReliefValve)
        End Function

        ''' <summary>Removes from the case the relief valves this importer added and not yet imported into.</summary>
        Public Sub ClearMyAddedFntPSVs() Implements IImportPSV.ClearMyAddedFntPSVs
            For Each rv In m_Added
                ' Skips valves already removed from the case in the meantime.
                If FlarenetApplication.Instance.GetUnitOps().Contains(rv) Then
                    FlarenetApplication.Instance.RemoveUnitOperationObject(Me, rv, False, True)
                    OnDeleteUOFromPFD(rv)
                End If
            Next
            m_Added.Clear()
        End Sub

        ''' <summary>
        ''' Writes, for every flare scenario, the relieving data of the linked simulator scenario
        ''' into the linked flare source (created when missing). True when a value was refused.
        ''' </summary>
        Public Overrides Function ExtractData() As Boolean
            Dim errors = False
            ' Only valves linked to a flare source are written. Unlike the base ExtractData, every
            ' scenario of the case is visited, not ScenarioSelected.
            For Each map In m_Maps.Where(Function(m) m.FntPsvName.Length > 0)
                ' The two-argument If calls CreateSource only when FindSource finds nothing; any
                ' source created here is always a relief valve.
                Dim source = If(FindSource(map.FntPsvName), CreateSource(map.FntPsvName, 1))
                For Each scen In FlarenetApplication.Instance.GetScenarios()
                    Dim linked = map.MappedScenario(scen.Name)
                    ' Flare scenarios with no simulator scenario linked to this valve leave the
                    ' source data untouched.
                    If linked Is Nothing Then Continue For
                    OnProgress("Extracting " & map.SimulatorPSVName & " / " & linked.SimulatorScenarioName)
                    Dim row As New ImportedSource(map.SimulatorPSVName) With {.MassFlow = linked.MassFlow, .Pressure = linked.RelievingPressure, .Temperature = linked.RelievingTemperature, .MolWt = linked.MolWt}
                    For Each pair In linked.Components
                        row.Components(pair.Key) = pair.Value
                    Next
                    ' WriteSourceData is placed first so it runs for every scenario; written as
                    ' errors OrElse WriteSourceData, writing would stop after the first refused
                    ' value.
                    errors = WriteSourceData(scen.GetSourceData(source.UID), row) OrElse errors
                Next
            Next
            ' The added valves now carry imported data, so ClearMyAddedFntPSVs must no longer
            ' remove them.
            m_Added.Clear()
            FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
            Return errors
        End Function

        Private Function ExtractPsv() As Boolean Implements IImportPSV.ExtractData
            ' Inverts the sense: ExtractData returns True on a refused value, while the interface
            ' expects True when everything was written.
            Return Not ExtractData()
        End Function

        ''' <summary>Saves the rules and links as an import set.</summary>
        Public Function SaveXML(file As String) As XMLStatus Implements IImportPSV.SaveXML
            Try
                ' Nothing strings become "" so every attribute is written.
                Dim root As New XElement("ImportSet", New XAttribute("Model", If(ModelFileName, String.Empty)),
                    ScenarioMappingRuleList.Select(Function(r) New XElement("Rule", New XAttribute("FntScenario", If(r.FntScenario, "")), New XAttribute("Rule", If(r.Rule, "")), New XAttribute("Criterion", If(r.Criterion, "")))))
                For Each map In m_Maps
                    Dim psv As New XElement("PSV", New XAttribute("Name", map.SimulatorPSVName), New XAttribute("Flare", map.FntPsvName))
                    For Each scenarioMap In map.ScenarioMaps
                        For Each fnt In scenarioMap.FntScenarioNames
                            ' One Scenario element per pair of simulator scenario and flare
                            ' scenario. For example, a simulator scenario linked to flare
                            ' scenarios S1 and S2 gives two elements, each with its own Auto flag.
                            psv.Add(New XElement("Scenario", New XAttribute("Name", scenarioMap.SimulatorScenarioName), New XAttribute("Flare", fnt), New XAttribute("Auto", scenarioMap.HasAutoScenarioMapping(fnt))))
                        Next
                    Next
                    root.Add(psv)
                Next
                root.Save(file)
                Return XMLStatus.OK
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Return XMLStatus.FAILED
            End Try
        End Function

        ''' <summary>Restores rules and links for the valves of the loaded case; missing flare scenarios and valves are added.</summary>
        Public Function LoadXML(file As String) As XMLStatus Implements IImportPSV.LoadXML
            Dim root As XElement
            Try
                root = XElement.Load(file)
            Catch ex As Exception When TypeOf ex Is Xml.XmlException OrElse TypeOf ex Is IO.IOException
                Return XMLStatus.FAILED
            End Try
            If root.Name <> "ImportSet" Then Return XMLStatus.FAILED
            ' Replaces the rule collection with a new instance instead of refilling the old one.
            ScenarioMappingRuleList = New ObservableCollection(Of IScenarioMappingRule)(root.Elements("Rule").Select(Function(r) New ScenarioMappingRule(r.@FntScenario, r.@Rule, r.@Criterion)))
            For Each psv In root.Elements("PSV")
                Dim map = GetPSVMap(psv.@Name)
                ' Links are restored only for valves of the currently loaded case; entries naming
                ' other valves are skipped.
                If map Is Nothing Then Continue For
                map.FntPsvName = If(psv.@Flare, String.Empty)
                ' Makes sure the flare relief valve exists, creating it if needed, so ExtractData
                ' has a target.
                If map.FntPsvName.Length > 0 Then AddPSVIfRequired(map.FntPsvName)
                For Each link In psv.Elements("Scenario")
                    ' The flare scenario is added first so the link refers to a scenario the case
                    ' has.
                    If m_AddScenario IsNot Nothing Then m_AddScenario(link.@Flare)
                    ' Auto holds the Boolean text SaveXML wrote; auto links go through
                    ' SetAutoScenarioMaps so they stay marked as made by a rule.
                    If CBool(link.@Auto) Then
                        SetAutoScenarioMaps(map.SimulatorPSVName, link.@Name, link.@Flare)
                    Else
                        map.LinkScenario(link.@Name, link.@Flare)
                    End If
                Next
            Next
            Return XMLStatus.OK
        End Function

    End Class

    ''' <summary>The relief-valve importer for .hsc/.hscz cases.</summary>
    Public Class ImportHysysPSV
        Inherits ImportPSVBase

        Public Sub New(addScenAction As AddImportSetScenario)
            MyBase.New(addScenAction)
        End Sub

    End Class

    ''' <summary>The relief-valve importer for .bkp/.apw/.apwz cases.</summary>
    Public Class ImportAspenPlusPSV
        Inherits ImportPSVBase

        Public Sub New(addScenAction As AddImportSetScenario)
            MyBase.New(addScenAction)
        End Sub

    End Class

End Namespace
