' STAND-IN: relief valve inlet line sizing, which the program's network solver would do.
Namespace FlarenetFramework.NetworkSolver

    ''' <summary>Sizes the sizeable inlet segment of relief valves.</summary>
    Public Class InletPipeDesign

        ''' <summary>
        ''' Gives each valve's sizeable segment the smallest listed size (of its material and, where
        ''' listed, its schedule) that keeps the inlet loss at rated flow (else mass flow) under 3 %
        ''' of the MAWP, else the largest. The loss is Darcy's Σ(f·L/D + K1 + K2·f)·ρv²/2 over all
        ''' segments, with the fully rough friction factor f = 0.25/log10(ε/3.7D)² and ideal-gas
        ''' density at the relieving conditions. Valves lacking an input are left as they are.
        ''' </summary>
        Public Sub InletLineSizer(valves As List(Of ReliefValve))
            For Each rv In valves
                Dim pipes = Enumerable.Range(0, rv.InletPipesCount()).Select(Function(i) rv.GetInletPipe(i)).ToList()
                Dim target = pipes.FirstOrDefault(Function(p) p.Sizeable = en_YesNo.Yes)
                Dim rho = Density(rv.SrcData)
                Dim flow = If(rv.SrcData.RatedFlow.InternalValue <> EmptyValue, rv.SrcData.RatedFlow.InternalValue, rv.SrcData.MassFlow.InternalValue) / 3600
                If target Is Nothing OrElse rho <= 0 OrElse flow <= 0 OrElse rv.MAWP.InternalValue = EmptyValue Then Continue For
                Dim sizes = FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.Where(Function(s) s IsNot Nothing AndAlso s.Material = target.Material).ToList()
                If sizes.Any(Function(s) s.Schedule = target.Schedule) Then sizes = sizes.Where(Function(s) s.Schedule = target.Schedule).ToList()
                If sizes.Count = 0 Then Continue For
                Dim chosen = sizes.OrderBy(Function(s) s.InternalDiameter.InternalValue).First()
                For Each size In sizes.OrderBy(Function(s) s.InternalDiameter.InternalValue)
                    chosen = size
                    target.InternalDiameter.InternalValue = size.InternalDiameter.InternalValue
                    If pipes.Sum(Function(p) Loss(p, flow, rho)) < 0.03 * rv.MAWP.InternalValue * 1000 Then Exit For
                Next
                target.InternalDiameter.InternalValue = chosen.InternalDiameter.InternalValue
                target.SetPropertyValue("NominalDiameter", chosen.Nominal)
                target.SetPropertyValue("Schedule", chosen.Schedule)
            Next
        End Sub

        ''' <summary>ρ = P·M/(Z·R·T), kg/m3; 0 when an input is missing.</summary>
        Private Shared Function Density(data As SourceData) As Double
            Dim p = data.InletPressure.InternalValue, m = data.Composition.MolWt, z = data.Compressibility.InternalValue
            Dim t = data.CurrentInletTemperature()
            If p = EmptyValue OrElse t = EmptyValue OrElse m <= 0 OrElse z <= 0 Then Return 0
            Return p * 1000 * m / (z * 8314.46 * (t + 273.15))
        End Function

        ''' <summary>The pressure loss (Pa) of one segment at a mass flow (kg/s).</summary>
        Private Shared Function Loss(p As InletPipe, flow As Double, rho As Double) As Double
            Dim d = p.InternalDiameter.InternalValue / 1000
            If d <= 0 Then Return Double.MaxValue
            Dim f = 0.25 / Math.Log10(Math.Max(p.Roughness.InternalValue, 0.000001) / 1000 / (3.7 * d)) ^ 2
            Dim v = flow / (rho * Math.PI * d * d / 4)
            Return (f * p.Length.InternalValue / d + p.KOffset.InternalValue + p.KMultiply.InternalValue * f) * rho * v * v / 2
        End Function

    End Class

End Namespace
