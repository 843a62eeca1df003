' STAND-IN: relief valve rating (rated flow and lettered orifice areas), which the program's rating engine would give.
Namespace FlarenetFramework

    Partial Public Class ReliefValve

        ''' <summary>The API 526 orifice areas, in2.</summary>
        Private Shared ReadOnly LetterAreas As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase) From {
            {"D", 0.11}, {"E", 0.196}, {"F", 0.307}, {"G", 0.503}, {"H", 0.785}, {"J", 1.287}, {"K", 1.838},
            {"L", 2.853}, {"M", 3.6}, {"N", 4.34}, {"P", 6.38}, {"Q", 11.05}, {"R", 16}, {"T", 26}}

        ''' <summary>The area (mm2) of one valve of the lettered orifice code; no value for NotDefined or an unknown code.</summary>
        Public Function OrificeAreaFromCode(code As String) As DoubleSimVar
            Dim inch2 As Double
            Dim area = If(LetterAreas.TryGetValue(code.Trim(), inch2), inch2 * 645.16, EmptyValue)
            Return New DoubleSimVar("OrificeAreaPerValve", en_UnitEnum.None, area)
        End Function

        ''' <summary>
        ''' The rated flow of the current scenario by the ideal-gas critical-flow equation for all
        ''' phases: W = n·f·Kd·Kb·Kc·A·P1·√(k·M/(Z·R·T)·(2/(k+1))^((k+1)/(k-1))), with n valves at a lift
        ''' share f, Kc 0.9 behind a rupture disk and Kd by the phase. No value when an input is missing.
        ''' </summary>
        Public Sub UpdateRatedFlow()
            Dim data = SrcData
            Dim t = data.CurrentInletTemperature()
            Dim k = data.CpCv.InternalValue, z = data.Compressibility.InternalValue, m = data.Composition.MolWt
            Dim area = OrificeAreaPerValve.InternalValue, p1 = data.InletPressure.InternalValue
            If t = EmptyValue OrElse area = EmptyValue OrElse p1 = EmptyValue OrElse m <= 0 OrElse k <= 1 OrElse z <= 0 Then
                data.RatedFlow.InternalValue = EmptyValue
                Return
            End If
            Dim kd = Vaporkd.InternalValue
            Select Case Sizing.BasePhase(data.RatingPhase)
                Case en_PSVPhase.Liquid : kd = data.LiquidCd
                Case en_PSVPhase.TwoPhase : kd = MultiPhaseKd.InternalValue
            End Select
            Dim kc = If(RuptureDisk.Value, 0.9, 1.0)
            Dim lift = If(RestrictedLiftCheck.Value, RestrictedLiftFrac.InternalValue, 1.0)
            Dim flux = p1 * 1000 * Math.Sqrt(k * m / (z * 8314.46 * (t + 273.15)) * (2 / (k + 1)) ^ ((k + 1) / (k - 1)))
            data.RatedFlow.InternalValue = ValveCount.Value * lift * kd * Kb.InternalValue * kc * area * 0.000001 * flux * 3600
        End Sub

    End Class

End Namespace
