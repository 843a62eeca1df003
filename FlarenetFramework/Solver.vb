Namespace FlarenetFramework

    ''' <summary>The case's calculation options.</summary>
    Partial Public Class Solver
        Inherits BaseObject

        ''' <summary>The outlet pressure where the scenario sets none.</summary>
        Public ReadOnly Property AtmosphericPressure As DoubleSimVar = AddVar(New DoubleSimVar("AtmosphericPressure", en_UnitEnum.Pressure, 101.325, 0))

    End Class

    Partial Public Class FlarenetCase

        Public ReadOnly Property CurrentSolver As New Solver()

    End Class

    Partial Public Class FlarenetApplication

        ''' <summary>The open case's solver.</summary>
        Public Function GetSolver() As Solver
            Return CurrentCase.CurrentSolver
        End Function

    End Class

End Namespace
