Namespace FlarenetFramework

    ''' <summary>The results only a pipe has: pressure drop, noise, friction, heat transfer and flow regime.</summary>
    Partial Public Class Result

        Private ReadOnly m_dP As DoubleSimVar = AddVar(New DoubleSimVar("dP", en_UnitEnum.DeltaPressure, EmptyValue))
        Private ReadOnly m_TotalPresDrop As DoubleSimVar = AddVar(New DoubleSimVar("TotalPresDrop", en_UnitEnum.DeltaPressure, EmptyValue))
        Private ReadOnly m_Noise As DoubleSimVar = AddVar(New DoubleSimVar("Noise", en_UnitEnum.Noise, EmptyValue))
        Private ReadOnly m_FrictionFactor As DoubleSimVar = AddVar(New DoubleSimVar("FrictionFactor", en_UnitEnum.None, EmptyValue))
        Private ReadOnly m_Reynolds As DoubleSimVar = AddVar(New DoubleSimVar("Reynolds", en_UnitEnum.None, EmptyValue))
        Private ReadOnly m_EquivlengthForPipeSummary As DoubleSimVar = AddVar(New DoubleSimVar("EquivlengthForPipeSummary", en_UnitEnum.Length, EmptyValue))
        Private ReadOnly m_Duty As DoubleSimVar = AddVar(New DoubleSimVar("Duty", en_UnitEnum.Energy, EmptyValue))
        Private ReadOnly m_WallTemperature As DoubleSimVar = AddVar(New DoubleSimVar("WallTemperature", en_UnitEnum.Temperature, EmptyValue))
        Private ReadOnly m_ExtTemperature As DoubleSimVar = AddVar(New DoubleSimVar("ExtTemperature", en_UnitEnum.Temperature, EmptyValue))
        Private ReadOnly m_HtcOverall As DoubleSimVar = AddVar(New DoubleSimVar("HtcOverall", en_UnitEnum.HeatTransferCoefficient, EmptyValue))
        Private ReadOnly m_HtcConvExternal As DoubleSimVar = AddVar(New DoubleSimVar("HtcConvExternal", en_UnitEnum.HeatTransferCoefficient, EmptyValue))
        Private ReadOnly m_HtcRadExt As DoubleSimVar = AddVar(New DoubleSimVar("HtcRadExt", en_UnitEnum.HeatTransferCoefficient, EmptyValue))
        Private ReadOnly m_HtcInternal As DoubleSimVar = AddVar(New DoubleSimVar("HtcInternal", en_UnitEnum.HeatTransferCoefficient, EmptyValue))
        Private ReadOnly m_FlowRegime As SimVarBase(Of String)() = {AddVar(New SimVarBase(Of String)("FlowRegime", String.Empty)), New SimVarBase(Of String)("FlowRegime", String.Empty) With {.Owner = Me}}

        ''' <summary>The pressure drop along the pipe.</summary>
        Public Property dP As Double
            Get
                Return m_dP.Value
            End Get
            Set(value As Double)
                m_dP.Value = value
            End Set
        End Property

        Public Property TotalPresDrop As Double
            Get
                Return m_TotalPresDrop.Value
            End Get
            Set(value As Double)
                m_TotalPresDrop.Value = value
            End Set
        End Property

        Public Property Noise As Double
            Get
                Return m_Noise.Value
            End Get
            Set(value As Double)
                m_Noise.Value = value
            End Set
        End Property

        Public Property FrictionFactor As Double
            Get
                Return m_FrictionFactor.Value
            End Get
            Set(value As Double)
                m_FrictionFactor.Value = value
            End Set
        End Property

        Public Property Reynolds As Double
            Get
                Return m_Reynolds.Value
            End Get
            Set(value As Double)
                m_Reynolds.Value = value
            End Set
        End Property

        ''' <summary>The equivalent length (pipe and fittings).</summary>
        Public Property EquivlengthForPipeSummary As Double
            Get
                Return m_EquivlengthForPipeSummary.Value
            End Get
            Set(value As Double)
                m_EquivlengthForPipeSummary.Value = value
            End Set
        End Property

        Public Property Duty As Double
            Get
                Return m_Duty.Value
            End Get
            Set(value As Double)
                m_Duty.Value = value
            End Set
        End Property

        Public Property WallTemperature As Double
            Get
                Return m_WallTemperature.Value
            End Get
            Set(value As Double)
                m_WallTemperature.Value = value
            End Set
        End Property

        Public Property ExtTemperature As Double
            Get
                Return m_ExtTemperature.Value
            End Get
            Set(value As Double)
                m_ExtTemperature.Value = value
            End Set
        End Property

        Public Property HtcOverall As Double
            Get
                Return m_HtcOverall.Value
            End Get
            Set(value As Double)
                m_HtcOverall.Value = value
            End Set
        End Property

        Public Property HtcConvExternal As Double
            Get
                Return m_HtcConvExternal.Value
            End Get
            Set(value As Double)
                m_HtcConvExternal.Value = value
            End Set
        End Property

        Public Property HtcRadExt As Double
            Get
                Return m_HtcRadExt.Value
            End Get
            Set(value As Double)
                m_HtcRadExt.Value = value
            End Set
        End Property

        Public Property HtcInternal As Double
            Get
                Return m_HtcInternal.Value
            End Get
            Set(value As Double)
                m_HtcInternal.Value = value
            End Set
        End Property

        ''' <summary>The two-phase flow regime at an end; "" for single phase or before a solve.</summary>
        Public ReadOnly Property FlowRegime(index As Integer) As SimVarBase(Of String)
            Get
                Return m_FlowRegime(index)
            End Get
        End Property

    End Class

End Namespace
