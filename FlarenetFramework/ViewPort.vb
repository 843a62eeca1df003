Imports System.ComponentModel

Namespace FlarenetFramework

    ''' <summary>
    ''' A saved view of the flowsheet, known to the user by its name.
    ''' </summary>
    Public Class ViewPort
        Implements INotifyPropertyChanged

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

    End Class

End Namespace
