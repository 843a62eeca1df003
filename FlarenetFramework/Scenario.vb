Imports System.Collections.ObjectModel

Namespace FlarenetFramework

    ''' <summary>The case's scenarios in order, the current one, and when they may be marked dirty.</summary>
    Public Class ScenarioList

        Private ReadOnly m_Case As FlarenetCase
        Private m_DirtyDisabled As Boolean

        Friend Sub New(owner As FlarenetCase)
            m_Case = owner
        End Sub

        Public ReadOnly Property Scenarios As New ObservableCollection(Of Scenario)
        Public Property CurrentScenario As Scenario
        ''' <summary>While True, setting Scenario.Dirty has no effect.</summary>
        Public Property SuppressDirtyFlag As Boolean

        Friend ReadOnly Property CanMarkDirty As Boolean
            Get
                Return Not m_DirtyDisabled AndAlso Not SuppressDirtyFlag
            End Get
        End Property

        ''' <summary>
        ''' A new scenario, not added. A name of Nothing gives "Scenario N"; with makeUnique a
        ''' number is appended until no scenario of the list has the name.
        ''' </summary>
        Public Function CreateScenario(name As String, makeUnique As Boolean) As Scenario
            Dim baseName = If(name, "Scenario")
            Dim result = If(name, baseName & " 1")
            Dim number = 1
            While (makeUnique OrElse name Is Nothing) AndAlso Scenarios.Any(Function(s) String.Equals(s.Name, result, StringComparison.OrdinalIgnoreCase))
                number += 1
                result = baseName & " " & number
            End While
            Return WithSourceData(New Scenario(Me, result))
        End Function

        ''' <summary>Gives a new scenario data for each source of the case.</summary>
        Private Function WithSourceData(s As Scenario) As Scenario
            For Each source In m_Case.GetUnitOperations(Of SourceBase)()
                s.SourceDataMap(source.UID) = New SourceData() With {.ScenarioName = s.Name}
            Next
            Return s
        End Function

        ''' <summary>Appends a scenario; the first one becomes current.</summary>
        Public Sub AddScenario(s As Scenario)
            s.List = Me
            Scenarios.Add(s)
            If CurrentScenario Is Nothing Then CurrentScenario = s
        End Sub

        ''' <summary>Empties the list (the current scenario is kept for re-adding).</summary>
        Public Sub Clear()
            Scenarios.Clear()
        End Sub

        Public Sub DisableDirty()
            m_DirtyDisabled = True
        End Sub

        Public Sub EnableDirty()
            m_DirtyDisabled = False
        End Sub

        ''' <summary>Marks the current scenario and the case, unless dirty marking is off.</summary>
        Public Sub SetDirtyStatus(dirty As Boolean)
            If Not CanMarkDirty Then Return
            If CurrentScenario IsNot Nothing Then CurrentScenario.Dirty = dirty
            m_Case.IsDirty = dirty
        End Sub

    End Class

    ''' <summary>The base of Scenario.</summary>
    Public MustInherit Class ScenarioData
        Inherits BaseObject
    End Class

    ''' <summary>
    ''' One scenario of the case. Its name must be given and unique in its list. It holds the data
    ''' of each source of the case, and the flags the dynamics wizard reads and sets.
    ''' </summary>
    Public Class Scenario
        Inherits ScenarioData

        Private ReadOnly m_Name As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("Name", String.Empty) With {.Required = True, .Check = AddressOf CheckUniqueName})
        Private m_Dirty As Boolean

        Friend Sub New(list As ScenarioList, name As String)
            Me.List = list
            m_Name.Value = name
        End Sub

        Friend Property List As ScenarioList
        Public ReadOnly Property UID As Guid = Guid.NewGuid()
        Public Property CalculateMe As Boolean = True
        ''' <summary>The scenario's pressure; -32767 = not set.</summary>
        Public ReadOnly Property Pressure As DoubleSimVar = AddVar(New DoubleSimVar("Pressure", en_UnitEnum.Pressure, EmptyValue, 0))
        ''' <summary>Picked in the dynamics wizard to be made ready for a dynamic run.</summary>
        Public Property Update As Boolean
        ''' <summary>A steady-state solve keeps the detailed results a dynamic run starts from.</summary>
        Public Property CollectDetailedResults As Boolean
        ''' <summary>The data of each source of the case in this scenario, by the source's UID.</summary>
        Friend ReadOnly Property SourceDataMap As New Dictionary(Of Guid, SourceData)

        Public Property Name As String
            Get
                Return m_Name.Value
            End Get
            Set(value As String)
                m_Name.Value = value
            End Set
        End Property

        ''' <summary>The results are out of date. Setting it is ignored while the list refuses dirty marking.</summary>
        Public Property Dirty As Boolean
            Get
                Return m_Dirty
            End Get
            Set(value As Boolean)
                If List Is Nothing OrElse List.CanMarkDirty Then m_Dirty = value
            End Set
        End Property

        ''' <summary>The data of every source in this scenario.</summary>
        Public ReadOnly Property SourceData As IEnumerable(Of SourceData)
            Get
                Return SourceDataMap.Values
            End Get
        End Property

        Public Function GetSourceData(uid As Guid) As SourceData
            Return SourceDataMap(uid)
        End Function

        ''' <summary>
        ''' Takes other's pressure and a copy of each of its sources' data (a source this scenario
        ''' lacks gets a new copy); the name and the data's scenario names stay.
        ''' </summary>
        Public Sub CopyFrom(other As Scenario)
            Pressure.InternalValue = other.Pressure.InternalValue
            For Each pair In other.SourceDataMap
                Dim data As SourceData = Nothing
                If Not SourceDataMap.TryGetValue(pair.Key, data) Then
                    data = New SourceData() With {.ScenarioName = Name}
                    SourceDataMap.Add(pair.Key, data)
                End If
                data.CopyFrom(pair.Value)
            Next
        End Sub

        ''' <summary>Some source of the case is not ignored in this scenario (every source has its dynamic boundary).</summary>
        Public ReadOnly Property HasActiveDynamicSources As Boolean
            Get
                Return FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)().Any(Function(src) Not GetSourceData(src.UID).Ignored)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function

        Public Shared Narrowing Operator CType(s As Scenario) As String
            Return s.Name
        End Operator

        ''' <summary>Variable key → display name (the variable formats dialog).</summary>
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return New Dictionary(Of String, String) From {{"Name", "Name"}, {"Pressure", "Pressure"}}
        End Function

        Private Shared Function CheckUniqueName(owner As BaseObject, value As Object) As String
            Dim scen = DirectCast(owner, Scenario)
            Dim text = Convert.ToString(value).Trim()
            If scen.List IsNot Nothing AndAlso scen.List.Scenarios.Any(Function(s) s IsNot scen AndAlso String.Equals(s.Name, text, StringComparison.OrdinalIgnoreCase)) Then
                Return "A scenario named " & text & " already exists."
            End If
            Return String.Empty
        End Function

    End Class

End Namespace
