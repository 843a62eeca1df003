Imports System.Collections.ObjectModel
Imports System.IO

Namespace FlarenetFramework

    ''' <summary>The program: the open case (at most one) and the defaults for new cases.</summary>
    Public Class FlarenetApplication

        Public Shared ReadOnly Property Instance As New FlarenetApplication()

        Private Sub New()
        End Sub

        ''' <summary>The open case; Nothing before NewCase.</summary>
        Public ReadOnly Property CurrentCase As FlarenetCase

        ''' <summary>The preferences copied into each new case.</summary>
        Public ReadOnly Property DefaultPreferences As New Preference()

        ''' <summary>Starts a new case (replacing the open one) with a copy of the default preferences and one scenario.</summary>
        Public Function NewCase() As FlarenetCase
            _CurrentCase = New FlarenetCase(DirectCast(DefaultPreferences.Clone(), Preference))
            Return _CurrentCase
        End Function

        Public ReadOnly Property IsCaseExists As Boolean
            Get
                Return CurrentCase IsNot Nothing
            End Get
        End Property

        ''' <summary>The open case's preferences, or the defaults when no case is open.</summary>
        Public Function GetPreferences() As Preference
            Return If(CurrentCase Is Nothing, DefaultPreferences, CurrentCase.Preferences)
        End Function

        Public ReadOnly Property DocumentationDescriptions As Documentation
            Get
                Return CurrentCase.Documentation
            End Get
        End Property

        Public Function GetDocumentationDescriptions() As Documentation
            Return DocumentationDescriptions
        End Function

        Public Function GetScenarios() As ObservableCollection(Of Scenario)
            Return CurrentCase.GetScenarios()
        End Function

        Public Function GetCurrentScenario() As Scenario
            Return CurrentCase.CurrentScenario
        End Function

        ''' <summary>
        ''' Removes the scenario from the open case, but never the case's last one. When it was the
        ''' current one, the first remaining scenario becomes current and is announced.
        ''' </summary>
        Public Sub RemoveScenario(s As Scenario)
            Dim list = CurrentCase.ScenManager
            If list.Scenarios.Count <= 1 OrElse Not list.Scenarios.Remove(s) Then Return
            CurrentCase.IsDirty = True
            If list.CurrentScenario Is s Then
                list.CurrentScenario = list.Scenarios(0)
                CurrentCase.SubmitCurrentScenarioChanges(Me)
            End If
        End Sub

#Region "Components and solver"

        Public Function GetComponents() As List(Of Component)
            Return CurrentCase.GetComponents()
        End Function

        ''' <summary>Registers a new hypothetical component in the open case.</summary>
        Public Sub CreateNewComponent(comp As Component)
            CurrentCase.CompManager.CreateNewComponent(comp)
        End Sub

        Public Function GetSolver() As Solver
            Return CurrentCase.CurrentSolver
        End Function

        ''' <summary>The open case's solver engine (its solver's SolverEngine).</summary>
        Public Property SolverOption As en_SolverOption
            Get
                Return GetSolver().SolverEngine
            End Get
            Set(value As en_SolverOption)
                GetSolver().SolverEngine = value
            End Set
        End Property

#End Region

#Region "Nodes"

        ''' <summary>The open case's nodes and pipes.</summary>
        Public Function GetUnitOps() As IEnumerable(Of UnitOperationBase)
            Return CurrentCase.UnitOps
        End Function

        ''' <summary>
        ''' A new node of nodeType, named by its type and the smallest number no node has. With
        ''' addToCase it joins the case (a source with its data in every scenario); with markDirty
        ''' the case is marked changed.
        ''' </summary>
        Public Function CreateNewUnitOperationObject(sender As Object, nodeType As Type, addToCase As Boolean, markDirty As Boolean) As Object
            Dim node = DirectCast(Activator.CreateInstance(nodeType), UnitOperationBase)
            Dim prefix = node.GetTypeDisplayName()
            Dim number = 1
            While CurrentCase.UnitOps.Any(Function(n) String.Equals(n.Name, prefix & " " & number, StringComparison.OrdinalIgnoreCase))
                number += 1
            End While
            node.Name = prefix & " " & number
            If addToCase Then
                CurrentCase.UnitOps.Add(node)
                If TypeOf node Is SourceBase Then
                    For Each scen In GetScenarios()
                        scen.SourceDataMap(node.UID) = New SourceData() With {.ScenarioName = scen.Name}
                    Next
                End If
            End If
            If markDirty Then CurrentCase.ScenManager.SetDirtyStatus(True)
            Return node
        End Function

        ''' <summary>
        ''' Takes the node and its source data out of the case. Unless keepConnections, the nodes it
        ''' linked to drop their ends; unless silent, the case is marked changed.
        ''' </summary>
        Public Sub RemoveUnitOperationObject(sender As Object, uo As UnitOperationBase, keepConnections As Boolean, silent As Boolean)
            If Not keepConnections Then uo.DisconnectAll()
            CurrentCase.UnitOps.Remove(uo)
            For Each scen In GetScenarios()
                scen.SourceDataMap.Remove(uo.UID)
            Next
            If Not silent Then CurrentCase.ScenManager.SetDirtyStatus(True)
        End Sub

#End Region

#Region "Print options"

        Private Const PrintOptionsFile As String = "PrintOptions.txt"
        Private m_PrintOptions As List(Of String)

        ''' <summary>
        ''' The captions of the print dialog's ticked boxes as last saved, in this session or an
        ''' earlier one (the settings folder keeps them); Nothing when never saved.
        ''' </summary>
        Public Function GetPrintOptions() As List(Of String)
            Dim file = Path.Combine(XmlUtility.SettingsFolder, PrintOptionsFile)
            If m_PrintOptions Is Nothing AndAlso IO.File.Exists(file) Then m_PrintOptions = IO.File.ReadAllLines(file).ToList()
            Return m_PrintOptions
        End Function

        ''' <summary>Keeps the ticked captions for the next opening and writes them to the settings folder.</summary>
        Public Sub UpdatePrintOptions(options As List(Of String))
            m_PrintOptions = New List(Of String)(options)
            Directory.CreateDirectory(XmlUtility.SettingsFolder)
            IO.File.WriteAllLines(Path.Combine(XmlUtility.SettingsFolder, PrintOptionsFile), options)
        End Sub

#End Region

#Region "Backups"

        Private m_BackupTimer As Timers.Timer

        ''' <summary>Raised every BackupInterval minutes of the open case's preferences; the host saves a backup.</summary>
        Public Event BackupDue As EventHandler

        ''' <summary>Restarts the backup timer from the current preferences.</summary>
        Public Sub RefreshBackupTimer()
            If m_BackupTimer IsNot Nothing Then m_BackupTimer.Dispose()
            m_BackupTimer = Nothing
            Dim minutes = GetPreferences().BackupInterval
            If minutes <= 0 Then Return
            m_BackupTimer = New Timers.Timer(minutes * 60000.0)
            AddHandler m_BackupTimer.Elapsed, Sub() RaiseEvent BackupDue(Me, EventArgs.Empty)
            m_BackupTimer.Start()
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' One case: its scenarios, nodes, components, solver, pipe sizes, documentation and
    ''' preferences (whose Units are the display set).
    ''' </summary>
    Public Class FlarenetCase

        Friend Sub New(preferences As Preference)
            Me.Preferences = preferences
            ScenManager = New ScenarioList(Me)
            ScenManager.AddScenario(ScenManager.CreateScenario(Nothing, True))
        End Sub

        Friend ReadOnly Property Preferences As Preference
        Public ReadOnly Property ScenManager As ScenarioList
        Public ReadOnly Property Documentation As New Documentation()
        Public Property CaseFileName As String = String.Empty
        Public Property IsDirty As Boolean
        Public Property IsDynamicMode As Boolean
        ''' <summary>The case's nodes and pipes, in the order they were added.</summary>
        Friend ReadOnly Property UnitOps As New List(Of UnitOperationBase)

        ''' <summary>Raised by SubmitCurrentScenarioChanges with the current scenario; views and results refresh on it.</summary>
        Public Event CurrentScenarioChanged(sender As Object, scenario As Scenario)

        Public Property CurrentScenario As Scenario
            Get
                Return ScenManager.CurrentScenario
            End Get
            Set(value As Scenario)
                ScenManager.CurrentScenario = value
            End Set
        End Property

        Public Function GetScenarios() As ObservableCollection(Of Scenario)
            Return ScenManager.Scenarios
        End Function

        ''' <summary>Announces the current scenario after it was set.</summary>
        Public Sub SubmitCurrentScenarioChanges(sender As Object)
            RaiseEvent CurrentScenarioChanged(sender, CurrentScenario)
        End Sub

        ''' <summary>The display unit set.</summary>
        Public Function GetCurrentUnit() As en_Units
            Return Preferences.Units
        End Function

        Public Sub SetCurrentUnit(units As en_Units)
            Preferences.Units = units
        End Sub

        ''' <summary>The case's nodes of type T, in the order they were added.</summary>
        Public Function GetUnitOperations(Of T As UnitOperationBase)() As IEnumerable(Of T)
            Return UnitOps.OfType(Of T)().ToList()
        End Function

#Region "Components, solver and pipe sizes"

        Private m_CompManager As ComponentList
        Private m_Solver As Solver

        ''' <summary>The case's components and compositions.</summary>
        Public ReadOnly Property CompManager As ComponentList
            Get
                If m_CompManager Is Nothing Then m_CompManager = New ComponentList()
                Return m_CompManager
            End Get
        End Property

        ''' <summary>The case's calculation options.</summary>
        Public ReadOnly Property CurrentSolver As Solver
            Get
                If m_Solver Is Nothing Then m_Solver = New Solver(CompManager)
                Return m_Solver
            End Get
        End Property

        Public Function GetComponents() As List(Of Component)
            Return CompManager.Components
        End Function

        Private m_PipeSizes As PipeSizeList

        ''' <summary>The case's pipe sizes and pipe class, read from the schedule table on first use.</summary>
        Public ReadOnly Property PipeSizes As PipeSizeList
            Get
                If m_PipeSizes Is Nothing Then m_PipeSizes = New PipeSizeList()
                Return m_PipeSizes
            End Get
        End Property

#End Region

#Region "Model check"

        ''' <summary>
        ''' The model-consistency messages: node names missing or used twice, nodes without
        ''' connections, and stored values of scenarios, nodes and source data their rules refuse.
        ''' </summary>
        Public Function CheckModel() As List(Of String)
            Dim messages As New List(Of String)
            Dim nodes = UnitOps.ToList()
            For Each group In nodes.GroupBy(Function(n) n.Name.Trim(), StringComparer.OrdinalIgnoreCase).Where(Function(g) g.Count() > 1)
                messages.Add(String.Format("{0} nodes are named '{1}'.", group.Count(), group.Key))
            Next
            For Each node In nodes
                If node.GetAllConnectedConnections().Count = 0 Then messages.Add(node.Name & " is not connected.")
                CheckValues(node.Name, node, messages)
                If TypeOf node Is SourceBase Then
                    For Each scen In GetScenarios()
                        CheckValues(node.Name & " (" & scen.Name & ")", scen.GetSourceData(node.UID), messages)
                    Next
                End If
            Next
            For Each scen In GetScenarios()
                CheckValues(scen.Name, scen, messages)
            Next
            Return messages
        End Function

        ''' <summary>Adds the message of each stored value its rule refuses (a value of -32767 only when one is required).</summary>
        Private Shared Sub CheckValues(owner As String, item As BaseObject, messages As List(Of String))
            For Each var In item.SimVars
                Dim quantity = TryCast(var, DoubleSimVar)
                Dim value = If(quantity IsNot Nothing AndAlso quantity.InternalValue = EmptyValue, String.Empty, var.ValueAsObject)
                Dim message = var.Validate(value)
                If Not String.IsNullOrEmpty(message) Then messages.Add(owner & ": " & message)
            Next
        End Sub

#End Region

    End Class

    ''' <summary>The case's documentation; the edit boxes reach the four texts by name.</summary>
    Public Class Documentation
        Inherits BaseObject

        Private ReadOnly m_UserName As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("UserName", String.Empty))
        Private ReadOnly m_JobCode As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("JobCode", String.Empty))
        Private ReadOnly m_Project As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("Project", String.Empty))
        Private ReadOnly m_Description As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("Description", String.Empty))

        Public Property UserName As String
            Get
                Return m_UserName.Value
            End Get
            Set(value As String)
                m_UserName.Value = value
            End Set
        End Property

        Public Property JobCode As String
            Get
                Return m_JobCode.Value
            End Get
            Set(value As String)
                m_JobCode.Value = value
            End Set
        End Property

        Public Property Project As String
            Get
                Return m_Project.Value
            End Get
            Set(value As String)
                m_Project.Value = value
            End Set
        End Property

        Public Property Description As String
            Get
                Return m_Description.Value
            End Get
            Set(value As String)
                m_Description.Value = value
            End Set
        End Property

    End Class

End Namespace
