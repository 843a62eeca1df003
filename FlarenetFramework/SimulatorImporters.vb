' STAND-IN: the importers that drive a process simulator through its COM automation object, got
' with CreateObject by its ProgId: streams, relief blocks, depressuring utilities and snapshots.
Namespace FlarenetFramework

    ''' <summary>Opens simulator cases through the automation object.</summary>
    Friend Module SimulatorAutomation

        ''' <summary>The ProgId of the simulator's automation object, for every simulator importer.</summary>
        Public Const SimulatorProgId As String = "Simulator.Application"

        ''' <summary>The simulator's case saved in the file; throws when the simulator or the case cannot be had.</summary>
        Public Function OpenCase(fileName As String) As Object
            Dim application As Object
            Try
                application = CreateObject(SimulatorProgId)
            Catch ex As Exception
                Throw New Exceptions.ApplicationException("The simulator cannot be started: " & ex.Message)
            End Try
            Dim simCase As Object = application.Open(IO.Path.GetFullPath(fileName))
            If simCase Is Nothing Then Throw New Exceptions.ApplicationException("The simulator cannot open " & fileName & ".")
            Return simCase
        End Function

        ''' <summary>The composition set at index (-1: the first) of a simulator stream, or Nothing.</summary>
        Public Function StreamComposition(stream As Object, index As Integer) As IEnumerable(Of KeyValuePair(Of String, Double))
            Dim sets = stream.Compositions
            If sets.Count = 0 Then Return Nothing
            Return sets(Math.Min(Math.Max(index, 0), sets.Count - 1))
        End Function

    End Module

    ''' <summary>A source importer reading simulator streams into its rows.</summary>
    Public MustInherit Class SimulatorSourceImport
        Inherits ImportSourcesBase

        Protected m_Case As Object

        Public Overrides ReadOnly Property HasSourceObject As Boolean
            Get
                Return m_Case IsNot Nothing
            End Get
        End Property

        Public Overrides Sub Clear()
            MyBase.Clear()
            m_Case = Nothing
        End Sub

        ''' <summary>One row per simulator stream: conditions and the chosen composition set.</summary>
        Protected Function ReadStreams(streams As Object) As Boolean
            ClearRows()
            For Each stream In streams
                OnProgress("Reading " & stream.Name)
                Dim row As New ImportedSource(stream.Name) With {.MassFlow = stream.MassFlow, .Temperature = stream.Temperature, .Pressure = stream.Pressure, .MolWt = stream.MolecularWeight}
                Dim fractions = StreamComposition(stream, ComponentDataIndex)
                If fractions IsNot Nothing Then
                    For Each pair In fractions
                        row.Components(pair.Key) = pair.Value
                    Next
                End If
                AddRow(row)
            Next
            Return HasSourceBufferData()
        End Function

    End Class

    ''' <summary>Streams of a steady-state case (the flowsheet at LocationIndex), or its relief blocks.</summary>
    Public Class ImportAspenPlus
        Inherits SimulatorSourceImport

        ''' <summary>0 streams, 1 relief blocks.</summary>
        Public Property StreamsOrPRBIndex As Integer

        Public Overrides Function ReadData() As Boolean
            m_Case = OpenCase(ModelFileName)
            If StreamsOrPRBIndex = 1 Then Return ReadStreams(m_Case.ReliefBlocks)
            Dim flowsheets = m_Case.Flowsheets
            If flowsheets.Count = 0 Then Return False
            Return ReadStreams(CType(flowsheets.Values, IEnumerable).Cast(Of Object)().ElementAt(Math.Min(Math.Max(LocationIndex, 0), flowsheets.Count - 1)))
        End Function

    End Class

    ''' <summary>The snapshots of a dynamic model (with its properties case); one snapshot's streams.</summary>
    Public Class ImportAspenDynamics
        Inherits SimulatorSourceImport

        Public Property PropertiesFileName As String
        Public Property SnapShotIndex As Integer = -1
        Public ReadOnly Property SnapShotList As New List(Of String)

        ''' <summary>Opens the model and its properties case and lists the snapshots.</summary>
        Public Overrides Function ReadData() As Boolean
            m_Case = OpenCase(ModelFileName)
            OpenCase(PropertiesFileName)
            SnapShotList.Clear()
            For Each name In m_Case.Snapshots.Keys
                SnapShotList.Add(name)
            Next
            Return SnapShotList.Count > 0
        End Function

        ''' <summary>Reads the streams of the snapshot at SnapShotIndex.</summary>
        Public Function ReadSnapshot() As Boolean
            If m_Case Is Nothing OrElse SnapShotIndex < 0 OrElse SnapShotIndex >= SnapShotList.Count Then Return False
            Return ReadStreams(m_Case.Snapshots(SnapShotList(SnapShotIndex)))
        End Function

    End Class

    ''' <summary>The depressuring utilities of a case (its relief blocks).</summary>
    Public Class ImportHysysDDU
        Inherits SimulatorSourceImport

        Public Overrides Function ReadData() As Boolean
            m_Case = OpenCase(ModelFileName)
            Return ReadStreams(m_Case.ReliefBlocks)
        End Function

    End Class

End Namespace
