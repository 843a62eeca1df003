Namespace FnetUtilities

    Partial Public Class RelayCommand

        ''' <summary>A command running a parameterless Sub (PipeClassWindowViewModel, under Option Strict On).</summary>
        Public Sub New(execute As Action)
            Me.New(Sub(parameter) execute())
        End Sub

    End Class

End Namespace
