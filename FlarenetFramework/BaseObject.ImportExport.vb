Namespace FlarenetFramework

    Partial Public Class BaseObject

        ''' <summary>The sim vars registered with AddVar, in registration order (export definitions list them).</summary>
        Friend ReadOnly Property SimVars As IEnumerable(Of SimVarBase)
            Get
                Return m_Vars.Values
            End Get
        End Property

    End Class

End Namespace
