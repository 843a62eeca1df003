Namespace FlarenetFramework

    Partial Public Class Solver

        ''' <summary>The case's messages: level (2 = warning), category and text, in the order given.</summary>
        Public ReadOnly Property Messages As New List(Of Tuple(Of Integer, String, String))

        Public Sub AddMessage(level As Integer, category As String, text As String)
            Messages.Add(Tuple.Create(level, category, text))
        End Sub

    End Class

End Namespace
