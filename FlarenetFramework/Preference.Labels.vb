Imports System.Collections.ObjectModel

Namespace FlarenetFramework

    ''' <summary>The flowsheet labels and saved views of the preferences.</summary>
    Partial Public Class Preference

        Private m_CustomerLabelList As ObservableCollection(Of CustomerLabel) = DefaultLabels()
        Private m_ViewPortsList As New ObservableCollection(Of ViewPort)

        ''' <summary>The flowsheet labels: the locked built-in ones first, then the user's own.</summary>
        Public ReadOnly Property CustomerLabelList As ObservableCollection(Of CustomerLabel)
            Get
                Return m_CustomerLabelList
            End Get
        End Property

        ''' <summary>The saved views, in the user's order.</summary>
        Public ReadOnly Property ViewPortsList As ObservableCollection(Of ViewPort)
            Get
                Return m_ViewPortsList
            End Get
        End Property

        ''' <summary>A copy with its own labels and views, so a case's edits leave the defaults alone.</summary>
        Public Overrides Function Clone() As Object
            Dim copy = DirectCast(MyBase.Clone(), Preference)
            copy.m_CustomerLabelList = New ObservableCollection(Of CustomerLabel)(m_CustomerLabelList.Select(Function(l) New CustomerLabel(l.LabelName, l.Locked, If(l.LabelUnitList, New ObservableCollection(Of String)))))
            copy.m_ViewPortsList = New ObservableCollection(Of ViewPort)(m_ViewPortsList.Select(Function(v) New ViewPort With {.Name = v.Name}))
            Return copy
        End Function

        ''' <summary>The locked built-in labels, each with at most three units.</summary>
        Private Shared Function DefaultLabels() As ObservableCollection(Of CustomerLabel)
            Return New ObservableCollection(Of CustomerLabel) From {
                BuiltInLabel("Name", en_DisplayLabelType.name),
                BuiltInLabel("Pressure and Temperature", en_DisplayLabelType.name, en_DisplayLabelType.pressure, en_DisplayLabelType.temperature),
                BuiltInLabel("Mass Flow", en_DisplayLabelType.name, en_DisplayLabelType.mass_flow),
                BuiltInLabel("Velocity", en_DisplayLabelType.name, en_DisplayLabelType.velocity, en_DisplayLabelType.mach_no)}
        End Function

        Private Shared Function BuiltInLabel(name As String, ParamArray units() As en_DisplayLabelType) As CustomerLabel
            Return New CustomerLabel(name, True, units.Select(Function(u) EnumToString(u)))
        End Function

    End Class

End Namespace
