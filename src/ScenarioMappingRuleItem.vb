' Represents one row of the rule grid. It carries the three values of IScenarioMappingRule and
' raises PropertyChanged so a bound grid refreshes. The view model sets MaskType to mark the blank
' row and replaces FntScenarioList with the choices that row may offer.
Imports System.Collections.ObjectModel
Imports FlarenetFramework

Imports Infragistics.Windows.Ribbon
Imports System.Runtime.CompilerServices
Imports System.ComponentModel


Public Class ScenarioMappingRuleItem
    Implements IScenarioMappingRule, INotifyPropertyChanged

    Private _DisplayID As Integer
    Public Property DisplayID() As Integer
        Get
            Return _DisplayID
        End Get
        Set(ByVal value As Integer)
            _DisplayID = value
            NotifyPropertychanged("DisplayID")
        End Set
    End Property

    ''' <summary>
    ''' Raises no change notification. The constructor sets it to 10, and AutoMapDialogViewModel
    ''' never reads it.
    ''' </summary>
    Private _MatchedCount As Integer
    Public Property MatchedCount() As Integer
        Get
            Return _MatchedCount
        End Get
        Set(ByVal value As Integer)
            _MatchedCount = value
        End Set
    End Property

    Private _FntScenario As String
    Public Property FntScenario() As String Implements IScenarioMappingRule.FntScenario
        Get
            Return _FntScenario
        End Get
        Set(ByVal value As String)
            _FntScenario = value
            NotifyPropertychanged("FntScenario")
        End Set
    End Property

    Private _rule As String
    Public Property Rule() As String Implements IScenarioMappingRule.Rule
        Get
            Return _rule
        End Get
        Set(ByVal value As String)
            ' Rule, Criterion and MaskType skip notification when the value is unchanged, while
            ' the other properties always notify. VB's = on strings treats Nothing as equal to "",
            ' so setting "" over Nothing keeps Nothing.
            If value = _rule Then
                Exit Property
            End If
            _rule = value
            NotifyPropertychanged("Rule")
        End Set
    End Property

    Private _criterion As String
    Public Property Criterion() As String Implements IScenarioMappingRule.Criterion
        Get
            Return _criterion
        End Get
        Set(ByVal value As String)
            If value = _criterion Then
                Exit Property
            End If
            _criterion = value
            NotifyPropertychanged("Criterion")
        End Set
    End Property

    Private _MaskType As Boolean
    Public Property MaskType() As Boolean
        Get
            Return _MaskType
        End Get
        Set(ByVal value As Boolean)
            If value = _MaskType Then
                Exit Property
            End If

            _MaskType = value
            NotifyPropertychanged("MaskType")
        End Set
    End Property

    ''' <summary>
    ''' The view model replaces this list as a whole, and the notification lets a bound combo box
    ''' pick up the new list.
    ''' </summary>
    Private FntScenarioListValue As ObservableCollection(Of String)
    Public Property FntScenarioList As ObservableCollection(Of String)

        Get
            Return FntScenarioListValue
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            FntScenarioListValue = value
            NotifyPropertychanged("FntScenarioList")

        End Set
    End Property

    ''' <summary>
    ''' Assigns through the setters. Because the fields start at Nothing and False, a Nothing or ""
    ''' rule or criterion and a False MaskType raise no event.
    ''' </summary>
    Public Sub New(scenario As String, rule As String, criterion As String)
        Me.FntScenario = scenario
        Me.Rule = rule
        Me.Criterion = criterion
        Me.MaskType = False
        Me.MatchedCount = 10
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with the property name passed in. Callers pass literal names, so
    ''' renaming a property also requires changing its string.
    ''' </summary>
    Private Sub NotifyPropertychanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(name))
    End Sub
End Class
