Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace FlarenetFramework

    ''' <summary>
    ''' A flowsheet label: a name and the display units it shows (the labels editor lets a label hold
    ''' three at most). Built-in labels are locked: they cannot be renamed, deleted or given other units.
    ''' </summary>
    Public Class CustomerLabel
        Implements INotifyPropertyChanged

        Private m_LabelName As String
        Private m_LabelUnitList As New ObservableCollection(Of String)

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>A new unlocked label with no units.</summary>
        Public Sub New()
        End Sub

        ''' <summary>A label holding its own copy of the unit texts.</summary>
        Public Sub New(labelName As String, locked As Boolean, units As IEnumerable(Of String))
            m_LabelName = labelName
            Me.Locked = locked
            m_LabelUnitList = New ObservableCollection(Of String)(units)
        End Sub

        Public Property LabelName As String
            Get
                Return m_LabelName
            End Get
            Set(value As String)
                m_LabelName = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LabelName"))
            End Set
        End Property

        ''' <summary>The display unit texts (Common.EnumToString of an en_DisplayLabelType), in order.</summary>
        Public Property LabelUnitList As ObservableCollection(Of String)
            Get
                Return m_LabelUnitList
            End Get
            Set(value As ObservableCollection(Of String))
                m_LabelUnitList = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LabelUnitList"))
            End Set
        End Property

        Public ReadOnly Property Locked As Boolean

    End Class

End Namespace
