Namespace FlarenetFramework

    ''' <summary>
    ''' A relief valve: its set pressure (MAWP), the valves in parallel, their type and orifice,
    ''' the rating coefficients and the methods. Its per-scenario data (relieving pressure,
    ''' contingency, flows, fluid) is its SrcData.
    ''' </summary>
    Public Class ReliefValve
        Inherits SourceBase

        ''' <summary>Copying another relief valve (Clone From) takes its current source data too.</summary>
        Public Overrides Sub CopyFrom(source As UnitOperationBase, Optional keepIdentity As Boolean = True)
            MyBase.CopyFrom(source, keepIdentity)
            If Not keepIdentity Then SrcData.CopyFrom(DirectCast(source, SourceBase).SrcData)
        End Sub

        Public ReadOnly Property MAWP As DoubleSimVar = AddVar(New DoubleSimVar("MAWP", en_UnitEnum.Pressure, EmptyValue, 0))
        Public ReadOnly Property ValveCount As IntegerSimVar = AddVar(New IntegerSimVar("ValveCount", 1, 1))
        Public ReadOnly Property ValveType As SimVarBase(Of en_ValveType) = AddVar(New SimVarBase(Of en_ValveType)("ValveType", en_ValveType.Conventional))
        ''' <summary>The orifice area of one valve, mm2.</summary>
        Public ReadOnly Property OrificeAreaPerValve As DoubleSimVar = AddVar(New DoubleSimVar("OrificeAreaPerValve", en_UnitEnum.None, EmptyValue, 0))
        Public ReadOnly Property OrificeAreaPerValveType As SimVarBase(Of en_OrificeDesignation) = AddVar(New SimVarBase(Of en_OrificeDesignation)("OrificeAreaPerValveType", en_OrificeDesignation.NotDefined))
        ''' <summary>The mechanical design pressure of the outlet.</summary>
        Public ReadOnly Property MechPres As DoubleSimVar = AddVar(New DoubleSimVar("MechPres", en_UnitEnum.Pressure, EmptyValue, 0))
        ''' <summary>The maximum allowable back pressure.</summary>
        Public ReadOnly Property MABP As DoubleSimVar = AddVar(New DoubleSimVar("MABP", en_UnitEnum.Pressure, EmptyValue, 0))
        Public ReadOnly Property UserSpecifiedMABP As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("UserSpecifiedMABP", False))
        Public ReadOnly Property CalculationCode As SimVarBase(Of en_PSVRatingCode) = AddVar(New SimVarBase(Of en_PSVRatingCode)("CalculationCode", en_PSVRatingCode.API520))
        Public ReadOnly Property Vaporkd As DoubleSimVar = AddVar(New DoubleSimVar("Vaporkd", en_UnitEnum.None, 0.975, 0, 1))
        Public ReadOnly Property MultiPhaseKd As DoubleSimVar = AddVar(New DoubleSimVar("MultiPhaseKd", en_UnitEnum.None, 0.85, 0, 1))
        ''' <summary>The back-pressure correction factor.</summary>
        Public ReadOnly Property Kb As DoubleSimVar = AddVar(New DoubleSimVar("Kb", en_UnitEnum.None, 1, 0, 1))
        ''' <summary>A rupture disk sits upstream (combination factor 0.9).</summary>
        Public ReadOnly Property RuptureDisk As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("RuptureDisk", False))
        Public ReadOnly Property RestrictedLiftCheck As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("RestrictedLiftCheck", False))
        ''' <summary>The share of the full lift the valve opens to.</summary>
        Public ReadOnly Property RestrictedLiftFrac As DoubleSimVar = AddVar(New DoubleSimVar("RestrictedLiftFrac", en_UnitEnum.None, 1, 0, 1))
        Public ReadOnly Property IsentropicFlash As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("IsentropicFlash", False))
        Public ReadOnly Property IsentropicEfficiency As DoubleSimVar = AddVar(New DoubleSimVar("IsentropicEfficiency", en_UnitEnum.None, 1, 0, 1))

        ''' <summary>The relieving pressure of the current scenario, from the MAWP, the valve count and the contingency.</summary>
        Public Sub UpdateRelievingPressure()
            Dim mawpBar = UnitConversion.GetValueInSpecifiedUnit(en_Units.Pressure, MAWP.InternalValue, en_UnitEnum.bar)
            Dim bar = ReliefPressure(mawpBar, ValveCount.Value, SrcData.Contingency)
            SrcData.InletPressure.InternalValue = UnitConversion.SetValueInSpecifiedUnit(en_Units.Pressure, bar, en_UnitEnum.bar)
        End Sub

        ''' <summary>The maximum allowable back pressure: the share of the MAWP the valve type tolerates.</summary>
        Public Sub UpdateMABP()
            MABP.InternalValue = MAWP.InternalValue * BackPressureLimit(ValveType.Value)
        End Sub

        ''' <summary>
        ''' The relieving pressure (bar) of a set pressure (bar): the allowed overpressure is 21 %
        ''' in a fire, else 16 % (at least 0.28 bar) for several valves and 10 % (at least 0.21 bar)
        ''' for one.
        ''' </summary>
        Public Shared Function ReliefPressure(mawpBar As Double, valveCount As Integer, contingency As Integer) As Double
            If contingency = en_Contingency.Fire Then Return mawpBar * 1.21
            If valveCount > 1 Then Return mawpBar + Math.Max(0.16 * mawpBar, 0.276)
            Return mawpBar + Math.Max(0.1 * mawpBar, 0.207)
        End Function

        ''' <summary>The back pressure a valve type tolerates, as a share of its set pressure.</summary>
        Public Shared Function BackPressureLimit(type As en_ValveType) As Double
            Select Case type
                Case en_ValveType.BalancedBellows : Return 0.3
                Case en_ValveType.PilotOperated : Return 0.5
                Case Else : Return 0.1
            End Select
        End Function

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(ReliefValve))
        End Function

    End Class

    Public Enum en_ValveType
        Conventional
        BalancedBellows
        PilotOperated
    End Enum

    ''' <summary>The lettered orifice sizes of relief valves; NotDefined: the area is typed in.</summary>
    Public Enum en_OrificeDesignation
        NotDefined
        D
        E
        F
        G
        H
        J
        K
        L
        M
        N
        P
        Q
        R
        T
    End Enum

End Namespace
