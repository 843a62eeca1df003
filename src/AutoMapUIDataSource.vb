Imports System
Imports System.Collections.ObjectModel

''' <summary>
''' Fixed lists of standard relief scenario names for the auto-map UI, built in the constructor. All
''' properties stay Nothing until New runs.
''' </summary>
Public Class AutoMapUIDataSource
    ''' <summary>
    ''' Holds the 26 ungrouped scenario names. New assigns this field directly rather than going
    ''' through the FlareScenarios setter.
    ''' </summary>
    Private flareScenarioList As ObservableCollection(Of String)
    Private flareRuleList As ObservableCollection(Of String)
    Private criterionList As ObservableCollection(Of String)

    ''' <summary>
    ''' The getter and setter pass the collection reference through unchanged, with no copy and no
    ''' null check, so assigning Nothing makes the getter return Nothing. The class implements no
    ''' change-notification interface, so replacing the collection raises no event. Only Add and
    ''' Remove on the collection itself raise CollectionChanged.
    ''' </summary>
    Public Property FlareScenarios() As ObservableCollection(Of String)
        Get
            Return flareScenarioList
        End Get
        Set(value As ObservableCollection(Of String))
            flareScenarioList = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same pass-through pattern as FlareScenarios, backed by flareRuleList and its three
    ''' labels.
    ''' </summary>
    Public Property FlareRules() As ObservableCollection(Of String)
        Get
            Return flareRuleList
        End Get
        Set(value As ObservableCollection(Of String))
            flareRuleList = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same pass-through pattern, backed by criterionList and its four entries.
    ''' </summary>
    Public Property Criterions() As ObservableCollection(Of String)
        Get
            Return criterionList
        End Get
        Set(value As ObservableCollection(Of String))
            criterionList = value
        End Set
    End Property

    ''' <summary>
    ''' In each lb_ list, the first entry is the group heading and the rest are the scenarios in
    ''' that group.
    ''' </summary>
    Public Property lb_General() As ObservableCollection(Of String)
        Get
            Return _lb_General
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _lb_General = value
        End Set
    End Property
    ''' <summary>
    ''' Each lb_ property keeps its backing field just after the property. New assigns these fields
    ''' only through the property setters.
    ''' </summary>
    Private _lb_General As ObservableCollection(Of String)

    ''' <summary>
    ''' Passes the reference through the same way as lb_General. Its heading entry is "Control Value
    ''' Related".
    ''' </summary>
    Public Property lb_ControlValueRelated() As ObservableCollection(Of String)
        Get
            Return _lb_ControlValueRelated
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _lb_ControlValueRelated = value
        End Set
    End Property
    Private _lb_ControlValueRelated As ObservableCollection(Of String)

    Public Property lb_HeatersAndCoolers() As ObservableCollection(Of String)
        Get
            Return _lb_HeatersAndCoolers
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _lb_HeatersAndCoolers = value
        End Set
    End Property
    Private _lb_HeatersAndCoolers As ObservableCollection(Of String)

    Public Property lb_Flare() As ObservableCollection(Of String)
        Get
            Return _lb_Flare
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _lb_Flare = value
        End Set
    End Property
    Private _lb_Flare As ObservableCollection(Of String)

    Public Property lb_ReactionOrMixing() As ObservableCollection(Of String)
        Get
            Return _lb_ReactionOrMixing
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _lb_ReactionOrMixing = value
        End Set
    End Property
    Private _lb_ReactionOrMixing As ObservableCollection(Of String)

    Public Property lb_DistillationOrTower() As ObservableCollection(Of String)
        Get
            Return _lb_DistillationOrTower
        End Get
        Set(ByVal value As ObservableCollection(Of String))
            _lb_DistillationOrTower = value
        End Set
    End Property
    Private _lb_DistillationOrTower As ObservableCollection(Of String)

    ''' <summary>
    ''' Each group list is rebuilt here, so setting a property afterwards replaces the whole list
    ''' rather than adding to it.
    ''' </summary>
    Public Sub New()

        ' Each group list is assigned through its setter and then filled through its getter, which
        ' returns the same collection on every call. For example, lb_General ends with Count 5:
        ' index 0 is the heading "General" and indexes 1 to 4 are scenarios, so lb_General(1) is
        ' "Fire".
        Me.lb_General = New ObservableCollection(Of String)()
        Me.lb_General.Add("General")
        Me.lb_General.Add("Fire")
        Me.lb_General.Add("Thermal Expansion")
        Me.lb_General.Add("Overfilling")
        Me.lb_General.Add("User Defined")

        Me.lb_ControlValueRelated = New ObservableCollection(Of String)()
        Me.lb_ControlValueRelated.Add("Control Value Related")
        Me.lb_ControlValueRelated.Add("Blocked Outlet")
        Me.lb_ControlValueRelated.Add("Control Valve Failure")
        Me.lb_ControlValueRelated.Add("Abnormal Flow through Valve")
        Me.lb_ControlValueRelated.Add("Failure of Automatic Controls")

        Me.lb_HeatersAndCoolers = New ObservableCollection(Of String)()
        Me.lb_HeatersAndCoolers.Add("Heaters and Coolers")
        Me.lb_HeatersAndCoolers.Add("Exchanger Tube Rupture")
        Me.lb_HeatersAndCoolers.Add("Cold Side of Exchanger Blocked in")
        Me.lb_HeatersAndCoolers.Add("Fan Failure")
        Me.lb_HeatersAndCoolers.Add("Blocked-in fired Heater")

        ' Flare is the fourth group built here, but its five scenarios come second in
        ' flareScenarioList, right after General's. The two orders have to be kept in step by
        ' hand.
        Me.lb_Flare = New ObservableCollection(Of String)()
        Me.lb_Flare.Add("Flare")
        Me.lb_Flare.Add("General Power Failure")
        Me.lb_Flare.Add("Local Power Failure")
        Me.lb_Flare.Add("Cooling Water Failure")
        Me.lb_Flare.Add("Coolant Failure (other than CW)")
        Me.lb_Flare.Add("Loss of Heat")

        Me.lb_ReactionOrMixing = New ObservableCollection(Of String)()
        Me.lb_ReactionOrMixing.Add("Reaction/Mixing")
        Me.lb_ReactionOrMixing.Add("Chemical Reaction")
        Me.lb_ReactionOrMixing.Add("Accidental Mixing")
        Me.lb_ReactionOrMixing.Add("Inadvertent Loss of Segregation")
        Me.lb_ReactionOrMixing.Add("Pressure Surge or Internal Explosion")

        ' Distillation is the only group besides Flare with five scenarios, so this list reaches
        ' Count 6.
        Me.lb_DistillationOrTower = New ObservableCollection(Of String)()
        Me.lb_DistillationOrTower.Add("Distillation Column/Tower")
        Me.lb_DistillationOrTower.Add("Reflux Failure")
        Me.lb_DistillationOrTower.Add("Reflux Failure (Side Stream)")
        Me.lb_DistillationOrTower.Add("Accumulation of Non-Condensables")
        Me.lb_DistillationOrTower.Add("Abnormal Heat or Vapor Input")
        Me.lb_DistillationOrTower.Add("Loss of Absorbent")


        ' flareScenarioList holds the 26 group scenarios without the six headings: General's four
        ' (with "User Defined" moved first), then Flare's five, Control Value Related's four,
        ' Heaters and Coolers' four, Reaction/Mixing's four, and Distillation's five. A new
        ' scenario has to be added both to its group list and here.
        flareScenarioList = New ObservableCollection(Of String)
        ' flareRuleList and criterionList are created here and filled below. Unlike the group
        ' lists, they have no heading entry at index 0.
        flareRuleList = New ObservableCollection(Of String)
        criterionList = New ObservableCollection(Of String)

        ' The order here sets each scenario's index. "User Defined" is at 0 and "Fire" at 1 here,
        ' while in lb_General "Fire" is at 1 and "User Defined" is at 4. Because of this, the two
        ' lists line up by text but not by index.
        flareScenarioList.Add("User Defined")
        flareScenarioList.Add("Fire")
        flareScenarioList.Add("Thermal Expansion")
        flareScenarioList.Add("Overfilling")
        flareScenarioList.Add("General Power Failure")
        flareScenarioList.Add("Local Power Failure")
        flareScenarioList.Add("Cooling Water Failure")
        flareScenarioList.Add("Coolant Failure (other than CW)")
        flareScenarioList.Add("Loss of Heat")
        ' From here Control Value Related's four entries follow in the same order as in
        ' lb_ControlValueRelated, minus the heading. The later groups also keep their group order.
        flareScenarioList.Add("Blocked Outlet")
        flareScenarioList.Add("Control Valve Failure")
        flareScenarioList.Add("Abnormal Flow through Valve")
        flareScenarioList.Add("Failure of Automatic Controls")
        flareScenarioList.Add("Exchanger Tube Rupture")
        flareScenarioList.Add("Cold Side of Exchanger Blocked in")
        flareScenarioList.Add("Fan Failure")
        flareScenarioList.Add("Blocked-in fired Heater")
        flareScenarioList.Add("Chemical Reaction")
        flareScenarioList.Add("Accidental Mixing")
        flareScenarioList.Add("Inadvertent Loss of Segregation")
        flareScenarioList.Add("Pressure Surge or Internal Explosion")
        flareScenarioList.Add("Reflux Failure")
        flareScenarioList.Add("Reflux Failure (Side Stream)")
        flareScenarioList.Add("Accumulation of Non-Condensables")
        flareScenarioList.Add("Abnormal Heat or Vapor Input")
        ' "Loss of Absorbent" closes the list at index 25, as the 26th entry.
        flareScenarioList.Add("Loss of Absorbent")

        ' These labels do not match the "Name contains" and "Type is" text that the view model's
        ' rule check compares against.
        flareRuleList.Add("Scenario Name Contains")
        ' The three rule labels take indexes 0 to 2 in the order they are added.
        flareRuleList.Add("Scenario Type is")
        flareRuleList.Add("Custom")

        ' Of the four criteria, "General Power Failure" and "Fire" are also scenario names in
        ' flareScenarioList. "Big Fire" and "Small Fire" appear in no other list of this class.
        criterionList.Add("Big Fire")
        criterionList.Add("Small Fire")
        criterionList.Add("General Power Failure")
        criterionList.Add("Fire")
    End Sub

End Class
