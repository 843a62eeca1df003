Namespace FlarenetFramework

    Partial Public MustInherit Class BaseObject

        ''' <summary>Copies the value of each sim var of source into this object's var of the same name.</summary>
        Protected Sub CopyValuesFrom(source As BaseObject)
            For Each pair In source.m_Vars
                Dim var As SimVarBase = Nothing
                If m_Vars.TryGetValue(pair.Key, var) Then var.SetFrom(pair.Value)
            Next
        End Sub

    End Class

    Partial Public MustInherit Class SimVarBase

        ''' <summary>Takes the value of another var of the same kind.</summary>
        Friend Overridable Sub SetFrom(other As SimVarBase)
            CopyValue(other.ValueAsObject, Common.en_Units.DEFAULT)
        End Sub

    End Class

    Partial Public Class SimVarBase(Of T)

        ''' <summary>Takes the stored (internal) value as it is.</summary>
        Friend Overrides Sub SetFrom(other As SimVarBase)
            m_Value = DirectCast(other, SimVarBase(Of T)).m_Value
            NotifyOwner()
        End Sub

    End Class

End Namespace
