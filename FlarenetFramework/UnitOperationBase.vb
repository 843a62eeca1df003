Namespace FlarenetFramework

    ''' <summary>One flowsheet node.</summary>
    Public MustInherit Class UnitOperationBase
        Inherits BaseObject

        Private ReadOnly m_Name As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("Name", String.Empty) With {.Required = True})

        Public Property Name As String
            Get
                Return m_Name.Value
            End Get
            Set(value As String)
                m_Name.Value = value
            End Set
        End Property

        ''' <summary>The node's identity, kept by Clone.</summary>
        Public ReadOnly Property UID As Guid = Guid.NewGuid()

    End Class

End Namespace
