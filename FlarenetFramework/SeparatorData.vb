Namespace FlarenetFramework

    ''' <summary>
    ''' The results of one separator in one scenario, as the solver writes them: whether the
    ''' drum separates the rated droplet and holds the liquid, and the figures behind it.
    ''' </summary>
    Public Class SeparatorData
        Inherits BaseObject

        Public Property ScenarioName As String = String.Empty
        Public Property SeparatorName As String = String.Empty
        ''' <summary>The drum does not separate the rated droplet.</summary>
        Public Property ProbSeparation As Boolean
        ''' <summary>The held-up liquid rises above the drum's limit.</summary>
        Public Property ProbOverfill As Boolean

        ''' <summary>The shortest separation path (diameter of a vertical drum) that separates the droplet.</summary>
        Public ReadOnly Property MinSepPathLength As DoubleSimVar = AddVar(New DoubleSimVar("MinSepPathLength", en_UnitEnum.Length, EmptyValue))
        ''' <summary>The largest droplet the drum lets through.</summary>
        Public ReadOnly Property RatingMaxDropletDiameterRated As DoubleSimVar = AddVar(New DoubleSimVar("RatingMaxDropletDiameterRated", en_UnitEnum.SmallLength, EmptyValue))
        ''' <summary>The liquid level at the end of the holdup time.</summary>
        Public ReadOnly Property RatingHoldupLiquidLevel As DoubleSimVar = AddVar(New DoubleSimVar("RatingHoldupLiquidLevel", en_UnitEnum.Length, EmptyValue))

    End Class

End Namespace
