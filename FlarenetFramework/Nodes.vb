Namespace FlarenetFramework

    ''' <summary>How a fitting's loss coefficient is found: a plain K, or Miller's charts.</summary>
    Public Enum en_FittingLossMethod
        Simple
        Miller
    End Enum

    ''' <summary>How the pressure change across a fitting is found; Transition turns compressible above CompressibleTransition.</summary>
    Public Enum en_PressureLossMethod
        Compressible
        Incompressible
        Transition
    End Enum

    ''' <summary>The diameter a tee's losses use: its connections' or its body's.</summary>
    Public Enum en_BodyDimension
        Connections
        Body
    End Enum

    ''' <summary>A node joining two pipes, with no loss of its own.</summary>
    Public Class Connector
        Inherits UnitOperationBase

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(Connector))
        End Function

    End Class

    ''' <summary>
    ''' A flow bleed: takes off Multiplier × flow + Offset, kept between Minimum and Maximum
    ''' (-32767 = none), with a fixed pressure drop.
    ''' </summary>
    Public Class FlowBleed
        Inherits UnitOperationBase

        Public ReadOnly Property OfftakeMultiplier As DoubleSimVar = AddVar(New DoubleSimVar("OfftakeMultiplier", en_UnitEnum.None, 0, 0))
        Public ReadOnly Property OfftakeOffset As DoubleSimVar = AddVar(New DoubleSimVar("OfftakeOffset", en_UnitEnum.MassFlow, 0))
        Public ReadOnly Property OfftakeMinimum As DoubleSimVar = AddVar(New DoubleSimVar("OfftakeMinimum", en_UnitEnum.MassFlow, 0, 0))
        Public ReadOnly Property OfftakeMaximum As DoubleSimVar = AddVar(New DoubleSimVar("OfftakeMaximum", en_UnitEnum.MassFlow, EmptyValue, 0))
        Public ReadOnly Property PressureDrop As DoubleSimVar = AddVar(New DoubleSimVar("PressureDrop", en_UnitEnum.DeltaPressure, 0, 0))
        Public ReadOnly Property CustomAIVAttenuation As DoubleSimVar = AddVar(New DoubleSimVar("CustomAIVAttenuation", en_UnitEnum.Noise, 0))

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(FlowBleed))
        End Function

    End Class

    ''' <summary>A node with a loss of its own: the loss methods of tees and orifice plates.</summary>
    Public MustInherit Class FittingNodeBase
        Inherits UnitOperationBase

        Private ReadOnly m_FittingLossMethod As SimVarBase(Of en_FittingLossMethod) = AddVar(New SimVarBase(Of en_FittingLossMethod)("FittingLossMethod", en_FittingLossMethod.Simple))
        Private ReadOnly m_IsothermalPressureDrop As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("IsothermalPressureDrop", False))
        Private ReadOnly m_TwoPhaseCorrection As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("TwoPhaseCorrection", False))
        Private ReadOnly m_Method As SimVarBase(Of en_PressureLossMethod) = AddVar(New SimVarBase(Of en_PressureLossMethod)("Method", en_PressureLossMethod.Compressible))

        Public ReadOnly Property CustomAIVAttenuation As DoubleSimVar = AddVar(New DoubleSimVar("CustomAIVAttenuation", en_UnitEnum.Noise, 0))
        ''' <summary>The Mach number above which Transition calculates as compressible.</summary>
        Public ReadOnly Property CompressibleTransition As DoubleSimVar = AddVar(New DoubleSimVar("CompressibleTransition", en_UnitEnum.None, 0.3, 0, 1))

        Public Property FittingLossMethod As en_FittingLossMethod
            Get
                Return m_FittingLossMethod.Value
            End Get
            Set(value As en_FittingLossMethod)
                m_FittingLossMethod.Value = value
            End Set
        End Property

        Public Property IsothermalPressureDrop As Boolean
            Get
                Return m_IsothermalPressureDrop.Value
            End Get
            Set(value As Boolean)
                m_IsothermalPressureDrop.Value = value
            End Set
        End Property

        Public Property TwoPhaseCorrection As Boolean
            Get
                Return m_TwoPhaseCorrection.Value
            End Get
            Set(value As Boolean)
                m_TwoPhaseCorrection.Value = value
            End Set
        End Property

        Public Property Method As en_PressureLossMethod
            Get
                Return m_Method.Value
            End Get
            Set(value As en_PressureLossMethod)
                m_Method.Value = value
            End Set
        End Property

    End Class

    ''' <summary>A tee: a run (Upstream, Downstream) and a Branch at angle Theta.</summary>
    Public Class Tee
        Inherits FittingNodeBase

        Private ReadOnly m_MillerChartExtrapolation As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("MillerChartExtrapolation", False))
        Private ReadOnly m_ConnectorIfIncomplete As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("ConnectorIfIncomplete", True))
        Private ReadOnly m_BodyDimension As SimVarBase(Of en_BodyDimension) = AddVar(New SimVarBase(Of en_BodyDimension)("BodyDimension", en_BodyDimension.Connections))

        ''' <summary>The branch angle in degrees; a new tee takes the preferences' DefaultTee.</summary>
        Public ReadOnly Property Theta As DoubleSimVar = AddVar(New DoubleSimVar("Theta", en_UnitEnum.None, 90, 0, 180))
        ''' <summary>The body diameter; -32767 = none given.</summary>
        Public ReadOnly Property Body As DoubleSimVar = AddVar(New DoubleSimVar("Body", en_UnitEnum.SmallLength, EmptyValue, 0))

        Public Sub New()
            Theta.InternalValue = FlarenetApplication.Instance.GetPreferences().DefaultTee.InternalValue
        End Sub

        Public Overrides Function GetAllConnectionPositions() As List(Of ConnectionPosition)
            Return New List(Of ConnectionPosition) From {ConnectionPosition.Upstream, ConnectionPosition.Downstream, ConnectionPosition.Branch}
        End Function

        ''' <summary>Miller's charts are read beyond their range.</summary>
        Public Property MillerChartExtrapolation As Boolean
            Get
                Return m_MillerChartExtrapolation.Value
            End Get
            Set(value As Boolean)
                m_MillerChartExtrapolation.Value = value
            End Set
        End Property

        ''' <summary>With a branch missing the tee is calculated as a connector.</summary>
        Public Property ConnectorIfIncomplete As Boolean
            Get
                Return m_ConnectorIfIncomplete.Value
            End Get
            Set(value As Boolean)
                m_ConnectorIfIncomplete.Value = value
            End Set
        End Property

        Public Property BodyDimension As en_BodyDimension
            Get
                Return m_BodyDimension.Value
            End Get
            Set(value As en_BodyDimension)
                m_BodyDimension.Value = value
            End Set
        End Property

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(Tee))
        End Function

    End Class

    ''' <summary>An orifice plate between two pipes.</summary>
    Public Class OrificePlate
        Inherits FittingNodeBase

        Public ReadOnly Property Diameter As DoubleSimVar = AddVar(New DoubleSimVar("Diameter", en_UnitEnum.SmallLength, EmptyValue, 0))
        ''' <summary>The orifice diameter over the upstream pipe's; -32767 = none given.</summary>
        Public ReadOnly Property UpstreamDiameterRatio As DoubleSimVar = AddVar(New DoubleSimVar("UpstreamDiameterRatio", en_UnitEnum.None, EmptyValue, 0, 1))
        ''' <summary>The orifice diameter over the downstream pipe's; -32767 = none given.</summary>
        Public ReadOnly Property DownstreamDiameterRatio As DoubleSimVar = AddVar(New DoubleSimVar("DownstreamDiameterRatio", en_UnitEnum.None, EmptyValue, 0, 1))

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(OrificePlate))
        End Function

    End Class

End Namespace
