' STAND-IN: the source calculation (flash of the inlet fluid), which the program's thermodynamics would give.
Namespace FlarenetFramework

    Partial Public Class SourceData

        ''' <summary>
        ''' Works out the source's own results: molar flow from the mass flow and the composition's
        ''' mol wt, the inlet total pressure as the inlet pressure, and the inlet temperature, which
        ''' for a superheat specification lies that far above the dew point estimated from the
        ''' mole-weighted normal boiling point by Trouton's rule and Clausius-Clapeyron:
        ''' T = Tb / (1 - (R/88) ln(P/101.325 kPa)). The flags are not used by the stand-in.
        ''' </summary>
        Public Sub Calculate(flag1 As Boolean, flag2 As Boolean, flag3 As Boolean)
            Dim mw = Composition.MolWt
            MolarFlow.InternalValue = If(mw > 0 AndAlso MassFlow.InternalValue <> EmptyValue, MassFlow.InternalValue / mw, EmptyValue)
            InletPresTotalCalc.InternalValue = InletPressure.InternalValue
            Tempincalc.InternalValue = CurrentInletTemperature()
        End Sub

        ''' <summary>The inlet temperature (C) of the data as they stand now; no value without one.</summary>
        Friend Function CurrentInletTemperature() As Double
            Dim t = InletTemperature.InternalValue
            If InletTempSpecType.Value = en_InletTempSpec.Superheat AndAlso t <> EmptyValue Then
                Dim dew = DewPoint()
                t = If(dew = EmptyValue, EmptyValue, dew + t)
            End If
            Return t
        End Function

        ''' <summary>The estimated dew point (C) at the inlet pressure; no value without it or without boiling points.</summary>
        Private Function DewPoint() As Double
            Dim comps = FlarenetApplication.Instance.GetComponents()
            Dim x = Composition.FractionsOn(en_Basis.MoleFraction)
            Dim total = Enumerable.Range(0, x.Length).Where(Function(i) comps(i).NBP.InternalValue <> EmptyValue).Sum(Function(i) x(i))
            If total <= 0 OrElse InletPressure.InternalValue = EmptyValue OrElse InletPressure.InternalValue <= 0 Then Return EmptyValue
            Dim tb = Enumerable.Range(0, x.Length).Where(Function(i) comps(i).NBP.InternalValue <> EmptyValue).Sum(Function(i) x(i) * (comps(i).NBP.InternalValue + 273.15)) / total
            Return tb / (1 - 8.314 / 88 * Math.Log(InletPressure.InternalValue / 101.325)) - 273.15
        End Function

    End Class

End Namespace
