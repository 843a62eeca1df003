Namespace FlarenetFramework

    Partial Public Class Result

        ''' <summary>The noise at the pipe is over its limit.</summary>
        Public Property ProbNoise As Boolean

        ''' <summary>The flow regime is slug flow.</summary>
        Public Property ProbSlugs As Boolean

        ''' <summary>The pressure at a source the pipe serves is over its allowed back pressure.</summary>
        Public Property ProbSourcePres As Boolean

        ''' <summary>The outcome of the acoustic-induced-vibration screening; NA when not screened.</summary>
        Public Property ProbAIV As en_ScreeningResult

    End Class

End Namespace
