Namespace FlarenetFramework

    Partial Public Class FlarenetApplication

        ''' <summary>The open case's solver engine (its solver's SolverEngine).</summary>
        Public Property SolverOption As en_SolverOption
            Get
                Return GetSolver().SolverEngine
            End Get
            Set(value As en_SolverOption)
                GetSolver().SolverEngine = value
            End Set
        End Property

    End Class

End Namespace
