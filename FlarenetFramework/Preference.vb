Namespace FlarenetFramework

    ''' <summary>The preferences of a case, or the defaults for new cases.</summary>
    Public Class Preference
        Inherits BaseObject

        Private ReadOnly m_Units As SimVarBase(Of en_Units) = AddVar(New SimVarBase(Of en_Units)("Units", en_Units.SI))

        ''' <summary>The display unit set.</summary>
        Public Property Units As en_Units
            Get
                Return m_Units.Value
            End Get
            Set(value As en_Units)
                m_Units.Value = value
            End Set
        End Property

    End Class

End Namespace
