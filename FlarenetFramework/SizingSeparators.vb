' STAND-IN: separator sizing (the design of vertical and horizontal knock-out drums), by the
' plainest textbook rule: the design droplet settles at its terminal velocity (constant drag
' coefficient) in vapour taken as an ideal gas at the inlet pipe's calculated outlet conditions;
' the liquid density comes from the separator's no-vapour composition (water when unknown).

Namespace FlarenetFramework

    Partial Public Class Sizing

        Private Const DragCoefficient As Double = 0.44
        Private Const Gravity As Double = 9.81
        Private Const GasConstant As Double = 8314.46

        ''' <summary>
        ''' Sets the design diameter, where the vapour rises at the settling velocity
        ''' (D = √(4·Qv / (π·Vt))), and Vsettling. False, with errMess, when there is no fluid.
        ''' </summary>
        Public Function SizeVerticalSeparator(op As UnitOperationBase, ByRef errMess As String) As Boolean
            Dim sep = DirectCast(op, VerticalSeparator)
            Dim flow, vapourDensity, vt As Double
            If Not SettlingVelocity(sep, sep.MaxDropletDiameter, flow, vapourDensity, vt, errMess) Then Return False
            sep.DesignDiameter.InternalValue = Math.Sqrt(4 * flow / vapourDensity / (Math.PI * vt))
            sep.Vsettling.InternalValue = vt
            Return True
        End Function

        ''' <summary>
        ''' Sets the length at the design diameter over which a droplet falls through the vapour
        ''' space (L = h·Uv / Vt, h the vapour height, Uv the vapour velocity along the drum), and
        ''' Vsettling. False, with errMess, when there is no fluid, no vapour space, or Uv is above
        ''' MaxVelocity.
        ''' </summary>
        Public Function SizeHorizontalSeparator(op As UnitOperationBase, ByRef errMess As String) As Boolean
            Dim sep = DirectCast(op, HorizontalSeparator)
            Dim flow, vapourDensity, vt As Double
            If Not SettlingVelocity(sep, sep.DesignDropletDiameter, flow, vapourDensity, vt, errMess) Then Return False
            Dim d = sep.DesignDiameter.InternalValue, level = Math.Max(sep.LiquidLevel.InternalValue, 0)
            If d <= 0 OrElse level >= d Then
                errMess = sep.Name & ": the liquid level leaves no vapour space at the design diameter."
                Return False
            End If
            Dim r = d / 2, c = r - level
            Dim liquidArea = r * r * Math.Acos(c / r) - c * Math.Sqrt(r * r - c * c)
            Dim uv = flow / vapourDensity / (Math.PI * r * r - liquidArea)
            If uv > sep.MaxVelocity.InternalValue Then
                errMess = String.Format(Globalization.CultureInfo.CurrentCulture, "{0}: the vapour velocity {1:G4} m/s is above the maximum; take a larger design diameter.", sep.Name, uv)
                Return False
            End If
            sep.DesignLength.InternalValue = (d - level) * uv / vt
            sep.Vsettling.InternalValue = vt
            Return True
        End Function

        ''' <summary>
        ''' The vapour mass flow (kg/s) entering at the upstream and branch pipes, its density at
        ''' the upstream pipe's outlet, and the droplet's terminal velocity √(4·g·d·(ρL−ρV) / (3·C·ρV)).
        ''' </summary>
        Private Shared Function SettlingVelocity(sep As SeparatorBase, droplet As DoubleSimVar, ByRef flow As Double, ByRef vapourDensity As Double, ByRef vt As Double, ByRef errMess As String) As Boolean
            Dim inlet = TryCast(sep.GetConnectionObjectByPosition(ConnectionPosition.Upstream), Pipe)
            Dim res = If(inlet Is Nothing, Nothing, inlet.ResObj)
            If res Is Nothing OrElse res.MassFlow = EmptyValue OrElse res.MolWt <= 0 OrElse res.PresProp(1).InternalValue <= 0 Then
                errMess = sep.Name & ": no calculated flow enters the separator; calculate the network first."
                Return False
            End If
            flow = 0
            For Each pos In {ConnectionPosition.Upstream, ConnectionPosition.Branch}
                Dim p = TryCast(sep.GetConnectionObjectByPosition(pos), Pipe)
                Dim mass = If(p Is Nothing, EmptyValue, DirectCast(p.ResObj.PropertyByName("MassFlow"), DoubleSimVar).InternalValue)
                If mass > 0 Then flow += mass / 3600
            Next
            vapourDensity = res.PresProp(1).InternalValue * 1000 * res.MolWt / (GasConstant * (res.Temperature(1).InternalValue + 273.15))
            Dim liquidDensity = NoVapourLiquidDensity(sep.NoVaporComposition)
            If flow <= 0 OrElse liquidDensity <= vapourDensity OrElse droplet.InternalValue <= 0 Then
                errMess = sep.Name & ": the flow, the densities or the droplet size give no settling."
                Return False
            End If
            vt = Math.Sqrt(4 * Gravity * droplet.InternalValue / 1000 * (liquidDensity - vapourDensity) / (3 * DragCoefficient * vapourDensity))
            Return True
        End Function

        ''' <summary>1 / Σ(wᵢ/ρᵢ) over the components with a standard liquid density; 1000 kg/m3 when none has one.</summary>
        Private Shared Function NoVapourLiquidDensity(composition As Composition) As Double
            Dim components = FlarenetApplication.Instance.GetComponents()
            Dim w = composition.FractionsOn(en_Basis.Mass)
            Dim mass = 0.0, volume = 0.0
            For i = 0 To Math.Min(w.Length, components.Count) - 1
                Dim rho = components(i).StdLiquidDensity.InternalValue
                If rho > 0 AndAlso w(i) > 0 Then
                    mass += w(i)
                    volume += w(i) / rho
                End If
            Next
            Return If(volume > 0, mass / volume, 1000)
        End Function

    End Class

End Namespace
