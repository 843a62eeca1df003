Namespace FlarenetFramework

    ''' <summary>The flags the dynamics wizard reads and sets on a scenario.</summary>
    Partial Public Class Scenario

        ''' <summary>Picked in the dynamics wizard to be made ready for a dynamic run.</summary>
        Public Property Update As Boolean
        ''' <summary>A steady-state solve keeps the detailed results a dynamic run starts from.</summary>
        Public Property CollectDetailedResults As Boolean

        ''' <summary>Some source of the case is not ignored in this scenario (every source has its dynamic boundary).</summary>
        Public ReadOnly Property HasActiveDynamicSources As Boolean
            Get
                Return FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)().Any(Function(src) Not GetSourceData(src.UID).Ignored)
            End Get
        End Property

    End Class

End Namespace
