' Pairs a display string with an underlying value for list-bound editors, raising PropertyChanged
' when a setter actually changes either one. The shared factory builds such a list from a
' DataTable's rows.
Imports System.ComponentModel

Class TextValuePair
    Implements INotifyPropertyChanged

    Private m_Text As String
    Private m_Value As Object

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


    Public Property Text() As String
        Get
            Return Me.m_Text
        End Get

        Set(value As String)
            ' Assigning equal text raises no notification.
            If Me.m_Text <> value Then
                Me.m_Text = value
                Me.OnPropertyChanged("Text")
            End If
        End Set
    End Property


    Public Property Value() As Object
        Get
            Return Me.m_Value
        End Get

        Set(value As Object)
            If Me.m_Value <> value Then
                Me.m_Value = value
                Me.OnPropertyChanged("Value")
            End If
        End Set
    End Property

    Public Sub New()
    End Sub


    ''' <summary>
    ''' Sets the fields directly, so no PropertyChanged is raised.
    ''' </summary>
    Public Sub New(ByVal text As String, ByVal value As Object)
        Me.m_Text = text
        Me.m_Value = value
    End Sub

    ''' <summary>
    ''' Reads columns named "Text" and "Value".
    ''' </summary>
    Public Shared Function GetCollectionFromDataTable(dt As DataTable) As IList(Of TextValuePair)
        Return GetCollectionFromDataTable(dt, "Text", "Value")
    End Function

    ''' <summary>
    ''' Produces one pair per row, in table order; a DBNull text cell makes CStr throw
    ''' InvalidCastException.
    ''' </summary>
    Public Shared Function GetCollectionFromDataTable(dt As DataTable, textFieldName As String, valueFieldName As Object) As IList(Of TextValuePair)
        Dim collection As IList(Of TextValuePair) = New List(Of TextValuePair)()
        For Each row As DataRow In dt.Rows
            collection.Add(New TextValuePair(CStr(row(textFieldName)), row(valueFieldName)))
        Next
        Return collection
    End Function

End Class
