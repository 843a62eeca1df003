' STAND-IN: the allowable back pressure of a control valve, which the network solver's valve model would give.
Namespace FlarenetFramework

    Partial Public Class ControlValve

        ''' <summary>
        ''' The allowable back pressure of the current scenario: the critical (choking) pressure of
        ''' an ideal gas with Cp/Cv 1.4, 0.528 times the inlet pressure.
        ''' </summary>
        Public Sub UpdateValues()
            Dim data = SrcData
            If data.InletPressure.InternalValue = EmptyValue Then Return
            Const k As Double = 1.4
            data.AllowableBackpressure.InternalValue = data.InletPressure.InternalValue * (2 / (k + 1)) ^ (k / (k - 1))
        End Sub

    End Class

End Namespace
