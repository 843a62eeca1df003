' STAND-IN: resetting the dynamic solver, whose state the program's dynamic engine would hold.
Namespace FlarenetFramework

    Partial Public Class Solver

        ''' <summary>Takes the dynamic run back to time 0 and empties what the data loggers recorded.</summary>
        Public Sub ResetDynamics()
            Dynamic.Integrator.CurrentTime.InternalValue = 0
            For Each logger In Dynamic.ListDataLoggerObjects
                logger.TimeArray.Clear()
                For Each history In logger.VariableHistoryList
                    history.Histrory.Clear()
                Next
            Next
        End Sub

    End Class

End Namespace
