Imports System.Globalization

Namespace FlarenetFramework

    ''' <summary>
    ''' The clock of the dynamic run: current and end time, the logging interval, the integration
    ''' step and its lower limit (all in seconds). The edit boxes reach the five times by name.
    ''' </summary>
    Public Class Integrator
        Inherits BaseObject

        Public ReadOnly Property CurrentTime As DoubleSimVar = AddVar(New DoubleSimVar("CurrentTime", en_UnitEnum.Time, 0, 0))
        Public ReadOnly Property EndTime As DoubleSimVar = AddVar(New DoubleSimVar("EndTime", en_UnitEnum.Time, 3600, 0))
        Public ReadOnly Property Interval As DoubleSimVar = AddVar(New DoubleSimVar("Interval", en_UnitEnum.Time, 10, 0))
        Public ReadOnly Property [Step] As DoubleSimVar = AddVar(New DoubleSimVar("Step", en_UnitEnum.Time, 1, 0))
        Public ReadOnly Property MinStep As DoubleSimVar = AddVar(New DoubleSimVar("MinStep", en_UnitEnum.Time, 0.01, 0))

        ''' <summary>Raised by IntegratorOptionChanged; objects that follow the clock re-read it here.</summary>
        Public Event OptionChanged As EventHandler

        Public Sub New()
            AddCoupledRule("Steps", {"MinStep", "Step"}, Function(v) If(Not IsNumeric(v(0)) OrElse Not IsNumeric(v(1)) OrElse ToNumber(v(0)) <= ToNumber(v(1)), {"", ""}, {"The minimum step must not exceed the step.", "The step must not be below the minimum step."}))
        End Sub

        ''' <summary>Takes the five times of other.</summary>
        Public Sub CopyFrom(other As Integrator)
            CurrentTime.InternalValue = other.CurrentTime.InternalValue
            EndTime.InternalValue = other.EndTime.InternalValue
            Interval.InternalValue = other.Interval.InternalValue
            [Step].InternalValue = other.Step.InternalValue
            MinStep.InternalValue = other.MinStep.InternalValue
        End Sub

        ''' <summary>Tells the objects that follow the clock that its settings changed.</summary>
        Public Sub IntegratorOptionChanged()
            RaiseEvent OptionChanged(Me, EventArgs.Empty)
        End Sub

        Private Shared Function ToNumber(value As Object) As Double
            Return Double.Parse(Convert.ToString(value, CultureInfo.CurrentCulture), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture)
        End Function

    End Class

End Namespace
