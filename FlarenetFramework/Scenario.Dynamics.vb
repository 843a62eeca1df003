Namespace FlarenetFramework

    ''' <summary>The flags the dynamics wizard reads and sets on a scenario.</summary>
    Partial Public Class Scenario

        ''' <summary>Picked in the dynamics wizard to be made ready for a dynamic run.</summary>
        Public Property Update As Boolean
        ''' <summary>A steady-state solve keeps the detailed results a dynamic run starts from.</summary>
        Public Property CollectDetailedResults As Boolean

    End Class

End Namespace
