Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace FlarenetFramework

    ''' <summary>
    ''' A data logger of the dynamic run: the variables it records every Interval, the times of its
    ''' samples and, per variable, the values logged at those times (-32767 where none was).
    ''' Its name must be given and differ from the other loggers' of the open case (IDataErrorInfo).
    ''' </summary>
    Public Class DataLoggerObject
        Implements INotifyPropertyChanged, IDataErrorInfo

        Private m_Name As String

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
                m_Name = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))
            End Set
        End Property

        ''' <summary>The time between two samples.</summary>
        Public Property Interval As TimeSpan = TimeSpan.FromSeconds(1)
        Public ReadOnly Property VariablesList As New ObservableCollection(Of Variable)
        ''' <summary>One history per variable of VariablesList.</summary>
        Public ReadOnly Property VariableHistoryList As New List(Of VariableHistory)
        ''' <summary>The run times of the samples logged so far.</summary>
        Public ReadOnly Property TimeArray As New List(Of Double)

        ''' <summary>"" or why the Name is refused.</summary>
        Private ReadOnly Property ErrorOf(columnName As String) As String Implements IDataErrorInfo.Item
            Get
                If columnName <> "Name" Then Return String.Empty
                If String.IsNullOrWhiteSpace(Name) Then Return "A data logger needs a name."
                If FlarenetApplication.Instance.IsCaseExists AndAlso FlarenetApplication.Instance.GetSolver().Dynamic.ListDataLoggerObjects.Any(Function(l) l IsNot Me AndAlso l.Name = Name) Then
                    Return FnetResources.Resources.DataLogger_AlreadyExists & Name
                End If
                Return String.Empty
            End Get
        End Property

        Private ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
            Get
                Return ErrorOf("Name")
            End Get
        End Property

    End Class

End Namespace
