Namespace FlarenetFramework

    Partial Public Class DataLoggerObject

        ''' <summary>The logged values, one history per logged variable.</summary>
        Public ReadOnly Property VariableHistoryList As New List(Of VariableHistory)

    End Class

    ''' <summary>A variable a data logger records.</summary>
    Partial Public Class Variable

        ''' <summary>The quantity of the variable, which its logged values are converted by.</summary>
        Public Property UnitType As en_UnitEnum

    End Class

    ''' <summary>The values logged for one variable, in the display units of the case.</summary>
    Partial Public Class VariableHistory

        Public Property VariableReference As Variable
        ''' <summary>The logged values (the name is the program's own).</summary>
        Public Property Histrory As New myListOfDouble()

    End Class

    ''' <summary>A list of logged values.</summary>
    Public Class myListOfDouble
        Inherits List(Of Double)
    End Class

End Namespace
