' STAND-IN: a scenario's readiness for a dynamic run, in place of the steady-state network solver's own record of its detailed results.
Namespace FlarenetFramework

    Partial Public Class Scenario

        Private m_SolvedWithDetails As Boolean

        ''' <summary>
        ''' Called when a steady-state solve of this scenario ends: its results are then current,
        ''' and detailed when CollectDetailedResults was on.
        ''' </summary>
        Public Sub MarkSteadyStateSolved()
            m_SolvedWithDetails = CollectDetailedResults
            Dirty = False
        End Sub

        ''' <summary>A steady-state solve with detailed results exists, they are still kept, and nothing changed since (Dirty).</summary>
        Public ReadOnly Property IsReadyForDynamics As Boolean
            Get
                Return m_SolvedWithDetails AndAlso CollectDetailedResults AndAlso Not Dirty
            End Get
        End Property

    End Class

End Namespace
