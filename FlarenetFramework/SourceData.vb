Namespace FlarenetFramework

    ''' <summary>One source's data in one scenario (minimal here: whether it is ignored).</summary>
    Partial Public Class SourceData
        Inherits BaseObject

        Private ReadOnly m_Ignored As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("Ignored", False))

        Public Property Ignored As Boolean
            Get
                Return m_Ignored.Value
            End Get
            Set(value As Boolean)
                m_Ignored.Value = value
            End Set
        End Property

    End Class

    Partial Public Class Scenario

        ''' <summary>The data of each source of the case in this scenario, by the source's UID.</summary>
        Friend ReadOnly Property SourceDataMap As New Dictionary(Of Guid, SourceData)

        Public Function GetSourceData(uid As Guid) As SourceData
            Return SourceDataMap(uid)
        End Function

    End Class

End Namespace
