Imports System.Collections.ObjectModel

Namespace FlarenetFramework

    ''' <summary>
    ''' A data logger of the dynamic run: the variables it records every Interval, the times of its
    ''' samples and, per variable, the values logged at those times (-32767 where none was).
    ''' </summary>
    Public Class DataLoggerObject

        Public Property Name As String
        ''' <summary>The time between two samples.</summary>
        Public Property Interval As TimeSpan = TimeSpan.FromSeconds(1)
        Public ReadOnly Property VariablesList As New ObservableCollection(Of Variable)
        ''' <summary>One history per variable of VariablesList.</summary>
        Public ReadOnly Property VariableHistoryList As New List(Of VariableHistory)
        ''' <summary>The run times of the samples logged so far.</summary>
        Public ReadOnly Property TimeArray As New List(Of Double)

    End Class

End Namespace
