' STUB: stand-in for the simulator's automation object (the process simulator the importers drive through COM).
Imports System.Runtime.InteropServices

Namespace Simulator

    ''' <summary>
    ''' The automation object that CreateObject("Simulator.Application") gives. It holds the cases
    ''' a caller has given it, by file name, and opens them.
    ''' </summary>
    <ProgId("Simulator.Application"), ComVisible(True)>
    Public Class SimulatorApplication

        Private Shared ReadOnly m_Cases As New Dictionary(Of String, SimulatorCase)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Gives the simulator an empty case under a file name and returns it (the host side).</summary>
        Public Shared Function AddCase(fileName As String) As SimulatorCase
            Dim simCase As New SimulatorCase()
            SyncLock m_Cases
                m_Cases(IO.Path.GetFullPath(fileName)) = simCase
            End SyncLock
            Return simCase
        End Function

        ''' <summary>The case saved under the file name; Nothing when the simulator has none.</summary>
        Public Function Open(fileName As String) As SimulatorCase
            Dim simCase As SimulatorCase = Nothing
            SyncLock m_Cases
                m_Cases.TryGetValue(IO.Path.GetFullPath(fileName), simCase)
            End SyncLock
            Return simCase
        End Function

    End Class

    ''' <summary>A simulation case: streams per flowsheet, relief blocks, snapshots of a dynamic run and relief valves.</summary>
    Public Class SimulatorCase

        ''' <summary>Flowsheet name → its material streams, in the order given.</summary>
        Public ReadOnly Property Flowsheets As New Dictionary(Of String, List(Of SimulatorStream))
        ''' <summary>The streams relieved through relief blocks or depressuring utilities.</summary>
        Public ReadOnly Property ReliefBlocks As New List(Of SimulatorStream)
        ''' <summary>Snapshot name → the streams at that time of a dynamic run.</summary>
        Public ReadOnly Property Snapshots As New Dictionary(Of String, List(Of SimulatorStream))
        Public ReadOnly Property ReliefValves As New List(Of SimulatorReliefValve)

        ''' <summary>Adds a stream to a flowsheet (created when new) and returns it.</summary>
        Public Function AddStream(flowsheet As String, stream As SimulatorStream) As SimulatorStream
            If Not Flowsheets.ContainsKey(flowsheet) Then Flowsheets.Add(flowsheet, New List(Of SimulatorStream))
            Flowsheets(flowsheet).Add(stream)
            Return stream
        End Function

    End Class

    ''' <summary>A material stream: mass flow (kg/h), temperature (C), pressure (kPa), mol wt and composition sets.</summary>
    Public Class SimulatorStream

        Public Sub New(name As String, massFlow As Double, temperature As Double, pressure As Double, molecularWeight As Double)
            Me.Name = name
            Me.MassFlow = massFlow
            Me.Temperature = temperature
            Me.Pressure = pressure
            Me.MolecularWeight = molecularWeight
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property MassFlow As Double
        Public ReadOnly Property Temperature As Double
        Public ReadOnly Property Pressure As Double
        Public ReadOnly Property MolecularWeight As Double
        ''' <summary>Composition sets (one per component list), each component name → mole fraction.</summary>
        Public ReadOnly Property Compositions As New List(Of Dictionary(Of String, Double))

    End Class

    ''' <summary>A relief valve of the case and its relieving scenarios.</summary>
    Public Class SimulatorReliefValve

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Scenarios As New List(Of SimulatorReliefScenario)

    End Class

    ''' <summary>A relieving scenario: its name, type, whether it sizes the valve, and the relieved stream.</summary>
    Public Class SimulatorReliefScenario

        Public Sub New(name As String, scenarioType As String, isSizingCase As Boolean, relief As SimulatorStream)
            Me.Name = name
            Me.ScenarioType = scenarioType
            Me.IsSizingCase = isSizingCase
            Me.Relief = relief
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property ScenarioType As String
        Public ReadOnly Property IsSizingCase As Boolean
        Public ReadOnly Property Relief As SimulatorStream

    End Class

End Namespace
