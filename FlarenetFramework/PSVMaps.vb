Imports System.Globalization

Namespace FlarenetFramework

    ''' <summary>Asks the import dialog to make sure a flare scenario of that name exists.</summary>
    Public Delegate Sub AddImportSetScenario(fntScenarioName As String)

    Public Enum PSVImportStatus
        OK
        MDB_NOT_FOUND
        INACTIVE_CASE
        SOURCE_NOT_CONVERTED
        FAILED
    End Enum

    ''' <summary>The result of saving or loading an import set; -1 is a failure.</summary>
    Public Enum XMLStatus
        FAILED = -1
        OK = 0
    End Enum

    ''' <summary>An automatic link rule: flare scenario FntScenario takes the simulator scenarios whose name contains, or whose type is, Criterion.</summary>
    Public Interface IScenarioMappingRule
        Property FntScenario As String
        Property Rule As String
        Property Criterion As String
    End Interface

    Public Class ScenarioMappingRule
        Implements IScenarioMappingRule

        Public Sub New(fntScenario As String, rule As String, criterion As String)
            Me.FntScenario = fntScenario
            Me.Rule = rule
            Me.Criterion = criterion
        End Sub

        Public Property FntScenario As String Implements IScenarioMappingRule.FntScenario
        Public Property Rule As String Implements IScenarioMappingRule.Rule
        Public Property Criterion As String Implements IScenarioMappingRule.Criterion

    End Class

    ''' <summary>
    ''' One relief valve of the simulator case and the flare source it is linked to, with one
    ''' scenario map per relieving scenario of the valve.
    ''' </summary>
    Public Class SimulatorFntPSVMap

        Public Sub New(simulatorPsvName As String)
            Me.SimulatorPSVName = simulatorPsvName
        End Sub

        Public ReadOnly Property SimulatorPSVName As String
        ''' <summary>The linked flare source; "" when none.</summary>
        Public Property FntPsvName As String = String.Empty
        Public ReadOnly Property ScenarioMaps As New List(Of SimulatorFntPSVScenarioMap)

        ''' <summary>True when more than one simulator scenario is linked automatically to the flare scenario.</summary>
        Public Function HasAutoScenarioConflict(fntScenario As String) As Boolean
            Return ScenarioMaps.Where(Function(m) m.HasAutoScenarioMapping(fntScenario)).Count() > 1
        End Function

        Public Function GetPSVScenarioMap(simulatorScenario As String) As SimulatorFntPSVScenarioMap
            Return ScenarioMaps.Find(Function(m) String.Equals(m.SimulatorScenarioName, simulatorScenario, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>True when the valve is linked to a flare source of another name.</summary>
        Public Function HasFntPSVMapping() As Boolean
            Return Not String.IsNullOrEmpty(FntPsvName) AndAlso Not String.Equals(FntPsvName, SimulatorPSVName)
        End Function

        Public Function HasSizingCase() As Boolean
            Return SizingCase() IsNot Nothing
        End Function

        Public Function SizingCase() As SimulatorFntPSVScenarioMap
            Return ScenarioMaps.Find(Function(m) m.SimulatorSizingCase)
        End Function

        ''' <summary>The simulator scenario linked to the flare scenario (the first, when several are).</summary>
        Friend Function MappedScenario(fntScenario As String) As SimulatorFntPSVScenarioMap
            Return ScenarioMaps.Find(Function(m) m.HasFntScenarioMapping(fntScenario))
        End Function

        ''' <summary>Links the flare scenario to this simulator scenario only ("" or unknown: to none).</summary>
        Friend Sub LinkScenario(simulatorScenario As String, fntScenario As String)
            For Each map In ScenarioMaps
                map.RemoveFntScenarioName(fntScenario)
            Next
            Dim target = GetPSVScenarioMap(simulatorScenario)
            If target IsNot Nothing Then target.AddFntScenarioName(fntScenario, False)
        End Sub

    End Class

    ''' <summary>
    ''' One relieving scenario of a simulator valve: its relieving data (internal units) and the
    ''' flare scenarios it is linked to. A link made by an automatic rule is also kept in the
    ''' automatic set, so rules can be cleared without touching links set by hand.
    ''' </summary>
    Public Class SimulatorFntPSVScenarioMap

        Private ReadOnly m_FntNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_AutoNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(name As String, type As String, sizingCase As Boolean)
            SimulatorScenarioName = name
            SimulatorScenarioType = type
            SimulatorSizingCase = sizingCase
        End Sub

        Public ReadOnly Property SimulatorScenarioName As String
        Public ReadOnly Property SimulatorScenarioType As String
        Public ReadOnly Property SimulatorSizingCase As Boolean
        ''' <summary>Relieving mass flow (kg/h), pressure (kPa), temperature (C) and mol wt; -32767 = not given.</summary>
        Public Property MassFlow As Double = EmptyValue
        Public Property RelievingPressure As Double = EmptyValue
        Public Property RelievingTemperature As Double = EmptyValue
        Public Property MolWt As Double = EmptyValue
        ''' <summary>Component name → mole fraction.</summary>
        Public ReadOnly Property Components As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The flare scenarios linked, by hand or by a rule.</summary>
        Friend ReadOnly Property FntScenarioNames As IEnumerable(Of String)
            Get
                Return m_FntNames
            End Get
        End Property

        Friend Sub AddFntScenarioName(fntScenario As String, automatic As Boolean)
            m_FntNames.Add(fntScenario)
            If automatic Then m_AutoNames.Add(fntScenario)
        End Sub

        Public Function HasFntScenarioMapping(fntScenario As String) As Boolean
            Return fntScenario IsNot Nothing AndAlso m_FntNames.Contains(fntScenario)
        End Function

        Public Function HasAutoScenarioMapping(fntScenario As String) As Boolean
            Return fntScenario IsNot Nothing AndAlso m_AutoNames.Contains(fntScenario)
        End Function

        ''' <summary>Drops every link made by a rule.</summary>
        Public Sub ClearAutoScenarioNames()
            For Each name In m_AutoNames.ToList()
                RemoveAutoScenarioName(name)
            Next
        End Sub

        ''' <summary>Drops the link to the flare scenario when a rule made it.</summary>
        Public Sub RemoveAutoScenarioName(fntScenario As String)
            If HasAutoScenarioMapping(fntScenario) Then
                m_AutoNames.Remove(fntScenario)
                m_FntNames.Remove(fntScenario)
            End If
        End Sub

        ''' <summary>Drops the link to the flare scenario, however it was made.</summary>
        Public Sub RemoveFntScenarioName(fntScenario As String)
            If fntScenario Is Nothing Then Return
            m_FntNames.Remove(fntScenario)
            m_AutoNames.Remove(fntScenario)
        End Sub

        Public Function GetSimulatorMassFlowTextValue(units As Common.en_Units) As String
            Return Text(MassFlow, Common.en_UnitEnum.MassFlow, units, "MassFlow")
        End Function

        Public Function GetSimulatorRelievingPressureTextValue(units As Common.en_Units) As String
            Return Text(RelievingPressure, Common.en_UnitEnum.Pressure, units, "RelievingPressure")
        End Function

        Public Function GetSimulatorRelievingTemperatureTextValue(units As Common.en_Units) As String
            Return Text(RelievingTemperature, Common.en_UnitEnum.Temperature, units, "OutletTemperature")
        End Function

        ''' <summary>The value in the unit set, in the source data's format; "" when not given.</summary>
        Private Shared Function Text(value As Double, quantity As Common.en_UnitEnum, units As Common.en_Units, name As String) As String
            If value = EmptyValue Then Return String.Empty
            Return UnitConversion.FromInternal(value, quantity, units).ToString(XmlUtility.GetFormat("SourceData", name), CultureInfo.CurrentCulture)
        End Function

    End Class

End Namespace
