Namespace FlarenetFramework

    ''' <summary>
    ''' What the vertical and horizontal knock-out drums share: the vessel diameter, the loss
    ''' methods, the liquid composition used when no vapour enters, the rating inputs and the
    ''' solver's results. The edit boxes reach the sim vars by name.
    ''' </summary>
    Public MustInherit Class SeparatorBase
        Inherits FittingNodeBase

        Public ReadOnly Property Diameter As DoubleSimVar = AddVar(New DoubleSimVar("Diameter", en_UnitEnum.Length, EmptyValue, 0) With {.Required = True})
        ''' <summary>The settling velocity of the design droplet (Sizing).</summary>
        Public ReadOnly Property Vsettling As DoubleSimVar = AddVar(New DoubleSimVar("Vsettling", en_UnitEnum.Velocity, EmptyValue, 0))
        ''' <summary>The largest droplet the rating lets through.</summary>
        Public ReadOnly Property MaxDropletDiameter As DoubleSimVar = AddVar(New DoubleSimVar("MaxDropletDiameter", en_UnitEnum.SmallLength, 0.3, 0) With {.Required = True})

        Private ReadOnly m_RatingRateSeparation As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("RatingRateSeparation", False))

        ''' <summary>The pressure-loss method of the inlet and outlet swages (the node's Method).</summary>
        Public Property SwageMethod As en_PressureLossMethod
            Get
                Return Method
            End Get
            Set(value As en_PressureLossMethod)
                Method = value
            End Set
        End Property

        ''' <summary>Whether the solver rates the separation (the rating inputs apply).</summary>
        Public Property RatingRateSeparation As Boolean
            Get
                Return m_RatingRateSeparation.Value
            End Get
            Set(value As Boolean)
                m_RatingRateSeparation.Value = value
            End Set
        End Property

        ''' <summary>The liquid composition used when no vapour enters.</summary>
        Public ReadOnly Property NoVaporComposition As New Composition()

        ''' <summary>The basis of NoVaporComposition (setting it converts the fractions).</summary>
        Public Property Basis As en_Basis
            Get
                Return NoVaporComposition.Basis.Value
            End Get
            Set(value As en_Basis)
                NoVaporComposition.Basis.Value = value
            End Set
        End Property

        ''' <summary>The separator results of the last calculation; Nothing before one.</summary>
        Public Property ResObj As SeparatorData

        ''' <summary>A copy with its own sim vars and its own composition.</summary>
        Public Overrides Function Clone() As Object
            Dim copy = DirectCast(MyBase.Clone(), SeparatorBase)
            copy._NoVaporComposition = DirectCast(NoVaporComposition.Clone(), Composition)
            Return copy
        End Function

        ''' <summary>Takes source's inputs and composition (results stay).</summary>
        Public Overrides Sub CopyFrom(source As UnitOperationBase, Optional keepIdentity As Boolean = True)
            MyBase.CopyFrom(source, keepIdentity)
            NoVaporComposition.CopyFrom(DirectCast(source, SeparatorBase).NoVaporComposition)
        End Sub

    End Class

    ''' <summary>A vertical knock-out drum; Sizing finds its design diameter.</summary>
    Public Class VerticalSeparator
        Inherits SeparatorBase

        ''' <summary>The diameter the last design found (also shown as the design box).</summary>
        Public ReadOnly Property ResultDesignPropertyDiameter As DoubleSimVar = AddVar(New DoubleSimVar("ResultDesignPropertyDiameter", en_UnitEnum.Length, EmptyValue, 0))

        Public ReadOnly Property DesignDiameter As DoubleSimVar
            Get
                Return ResultDesignPropertyDiameter
            End Get
        End Property

        ' The names the vertical separator's boxes give the links and the ignore flag.
        Public Property ConnectedUpstream As Object
            Get
                Return UpstreamNodeValue
            End Get
            Set(value As Object)
                UpstreamNodeValue = value
            End Set
        End Property

        Public Property UpstreamConnectionLocation As Object
            Get
                Return UpstreamNodeAt
            End Get
            Set(value As Object)
                UpstreamNodeAt = value
            End Set
        End Property

        Public Property ConnectedDownstream As Object
            Get
                Return DownstreamNodeValue
            End Get
            Set(value As Object)
                DownstreamNodeValue = value
            End Set
        End Property

        Public Property DownstreamConnectionLocation As Object
            Get
                Return DownstreamNodeAt
            End Get
            Set(value As Object)
                DownstreamNodeAt = value
            End Set
        End Property

        Public Property IsIgnored As Boolean
            Get
                Return Ignore
            End Get
            Set(value As Boolean)
                Ignore = value
            End Set
        End Property

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(VerticalSeparator))
        End Function

    End Class

    ''' <summary>
    ''' A horizontal knock-out drum with a primary and a secondary inlet. Sizing finds the length
    ''' needed at the design diameter; the rating inputs describe the drum the solver rates.
    ''' </summary>
    Public Class HorizontalSeparator
        Inherits SeparatorBase

        ''' <summary>The normal liquid height in the drum.</summary>
        Public ReadOnly Property LiquidLevel As DoubleSimVar = AddVar(New DoubleSimVar("LiquidLevel", en_UnitEnum.Length, 0, 0) With {.Required = True})

        ''' <summary>Design: the drum diameter the length is found for.</summary>
        Public ReadOnly Property DesignDiameter As DoubleSimVar = AddVar(New DoubleSimVar("DesignDiameter", en_UnitEnum.Length, EmptyValue, 0) With {.Required = True})
        ''' <summary>Design: the largest droplet allowed to leave with the vapour.</summary>
        Public ReadOnly Property DesignDropletDiameter As DoubleSimVar = AddVar(New DoubleSimVar("DesignDropletDiameter", en_UnitEnum.SmallLength, 0.3, 0) With {.Required = True})
        ''' <summary>Design: the highest vapour velocity along the drum.</summary>
        Public ReadOnly Property MaxVelocity As DoubleSimVar = AddVar(New DoubleSimVar("MaxVelocity", en_UnitEnum.Velocity, 10, 0) With {.Required = True})
        ''' <summary>Design result: the length needed.</summary>
        Public ReadOnly Property DesignLength As DoubleSimVar = AddVar(New DoubleSimVar("DesignLength", en_UnitEnum.Length, EmptyValue, 0))

        ' Rating inputs.
        Public ReadOnly Property Length As DoubleSimVar = AddVar(New DoubleSimVar("Length", en_UnitEnum.Length, EmptyValue, 0))
        Public ReadOnly Property SeparationPathLength As DoubleSimVar = AddVar(New DoubleSimVar("SeparationPathLength", en_UnitEnum.Length, EmptyValue, 0))
        Public ReadOnly Property NumberOfPath As IntegerSimVar = AddVar(New IntegerSimVar("NumberOfPath", 1, 1, 2))
        Public ReadOnly Property InitialLiqLevel As DoubleSimVar = AddVar(New DoubleSimVar("InitialLiqLevel", en_UnitEnum.Length, 0, 0))
        Public ReadOnly Property HoldupTime As DoubleSimVar = AddVar(New DoubleSimVar("HoldupTime", en_UnitEnum.Time, 1800, 0))
        Public ReadOnly Property PumpoutRate As DoubleSimVar = AddVar(New DoubleSimVar("PumpoutRate", en_UnitEnum.MassFlow, 0, 0))

        Private ReadOnly m_BodyDimension As SimVarBase(Of en_BodyDimension) = AddVar(New SimVarBase(Of en_BodyDimension)("BodyDimension", en_BodyDimension.Connections))

        Public Property BodyDimension As en_BodyDimension
            Get
                Return m_BodyDimension.Value
            End Get
            Set(value As en_BodyDimension)
                m_BodyDimension.Value = value
            End Set
        End Property

        ''' <summary>The primary inlet (Upstream), the outlet (Downstream) and the secondary inlet (Branch).</summary>
        Public Overrides Function GetAllConnectionPositions() As List(Of ConnectionPosition)
            Return New List(Of ConnectionPosition) From {ConnectionPosition.Upstream, ConnectionPosition.Downstream, ConnectionPosition.Branch}
        End Function

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(HorizontalSeparator))
        End Function

    End Class

End Namespace
