' STAND-IN: physical-property estimation of a hypothetical component (Component.EstimateUnknown), by textbook
' petroleum-fraction correlations: Riazi-Daubert (1980) for mol wt, boiling point, density and critical data,
' Edmister for the acentric factor, Soave for the SRK m factor, Fallon-Watson for the ideal-gas heat capacity,
' Eyring's rule for the liquid viscosity and the paraffin line of the net heat of combustion in mol wt.
Namespace FlarenetFramework

    Partial Public Class Component

        ''' <summary>
        ''' Fills every quantity still at -32767 from the mol wt, normal boiling point and standard
        ''' liquid density (two of the three must be given); given values are kept. False, and
        ''' nothing changed, when the data are too few.
        ''' </summary>
        Public Function EstimateUnknown() As Boolean
            Dim m = MolWt.InternalValue, boiling = NBP.InternalValue, rho = StdLiquidDensity.InternalValue
            Dim known = {m, boiling, rho}.Count(Function(v) v <> EmptyValue)
            If known < 2 Then Return False
            ' Riazi-Daubert, Tb in °R: M = 4.5673e-5 Tb^2.1962 SG^-1.0164
            Dim sg = If(rho = EmptyValue, 0, rho / 999.0)
            Dim tb = If(boiling = EmptyValue, 0, (boiling + 273.15) * 1.8)
            If tb = 0 Then tb = (m * sg ^ 1.0164 / 0.000045673) ^ (1 / 2.1962)
            If sg = 0 Then sg = (m / (0.000045673 * tb ^ 2.1962)) ^ (-1 / 1.0164)
            If m = EmptyValue Then m = 0.000045673 * tb ^ 2.1962 * sg ^ -1.0164
            Fill(MolWt, m)
            ' Paraffin line of the net heat of combustion: ΔHc = 44 100·M + 100 000 kJ/kgmole.
            Fill(HeatOfCombustion, 44100 * m + 100000)
            Fill(NBP, tb / 1.8 - 273.15)
            Fill(StdLiquidDensity, sg * 999.0)
            Fill(WatsonK, tb ^ (1 / 3) / sg)
            Fill(Tc, 24.2787 * tb ^ 0.58848 * sg ^ 0.3596 / 1.8 - 273.15)
            Fill(Pc, 3122810000.0 * tb ^ -2.3125 * sg ^ 2.3201 * 6.894757)
            Fill(Vc, 0.0075214 * tb ^ 0.2896 * sg ^ -0.7666 * 0.062428 * m)
            Fill(CharacteristicVolume, Vc.InternalValue)
            ' Edmister, from the critical data now held (given or estimated).
            Dim tcR = (Tc.InternalValue + 273.15) * 1.8
            Dim omega = 3.0 / 7.0 * Math.Log10(Pc.InternalValue / 6.894757 / 14.696) / (tcR / tb - 1) - 1
            Fill(AcentricFactor, omega)
            omega = AcentricFactor.InternalValue
            Fill(SRK, 0.48 + 1.574 * omega - 0.176 * omega ^ 2)
            ' Fallon-Watson Cp [Btu/lb/°F] = a + b·t + c·t², t in °F, rewritten for T in K and integrated.
            Dim kw = WatsonK.InternalValue
            Dim a = 0.045 * kw - 0.233, b = (0.44 + 0.0177 * kw) / 1000.0, c = -0.000000153
            Dim p0 = a - 459.67 * b + 459.67 ^ 2 * c, p1 = 1.8 * b - 2 * 1.8 * 459.67 * c, p2 = 3.24 * c
            Fill(EnthalpyA, 0)
            Fill(EnthalpyB, 4.1868 * p0)
            Fill(EnthalpyC, 4.1868 * p1 / 2)
            Fill(EnthalpyD, 4.1868 * p2 / 3)
            Fill(EnthalpyE, 0)
            Fill(EnthalpyF, 0)
            Fill(Entropy, 0)
            ' Eyring: μ = (N·h/V)·exp(3.8·Tb/T), V = M/ρ.
            Fill(ViscosityA, Math.Log(0.000399 * StdLiquidDensity.InternalValue / MolWt.InternalValue))
            Fill(ViscosityB, 3.8 * (NBP.InternalValue + 273.15))
            Return True
        End Function

        Private Shared Sub Fill(var As DoubleSimVar, estimate As Double)
            If var.InternalValue = EmptyValue Then var.InternalValue = estimate
        End Sub

    End Class

End Namespace
