Public Class PipeClassWindow

    ''' <summary>Closes the window when its PipeClassWindowViewModel asks (OK has applied the class).</summary>
    Private Sub PipeClassWindow_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim model = TryCast(e.NewValue, PipeClassWindowViewModel)
        If model IsNot Nothing Then AddHandler model.CloseWindowRequest, AddressOf Close
    End Sub

End Class
