Imports System.Collections.ObjectModel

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

    End Class

    ''' <summary>One case: its scenarios, documentation and preferences (whose Units are the display set).</summary>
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

        ''' <summary>The display unit set.</summary>
        Public Function GetCurrentUnit() As en_Units
            Return Preferences.Units
        End Function

        Public Sub SetCurrentUnit(units As en_Units)
            Preferences.Units = units
        End Sub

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
