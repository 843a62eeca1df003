Namespace FlarenetFramework

    ''' <summary>A pipe, linking a node at each of its ends (Upstream, Downstream).</summary>
    Public Class Pipe
        Inherits UnitOperationBase

        Private m_EditIsMultiple As Boolean

        ''' <summary>The pipe's results; all -32767 before a solve.</summary>
        Public ReadOnly Property ResObj As New Result()

        ''' <summary>While on, a multiple edit is validated: "*" (unchanged) values pass.</summary>
        Public Sub SetEditIsMutipleStatus(status As Boolean)
            m_EditIsMultiple = status
        End Sub

        ''' <summary>In a multiple edit, a group holding "*" checks only its changed members' own rules.</summary>
        Public Overrides Function Validate(groupKey As String, values As Object(), index As Integer) As String()
            If Not m_EditIsMultiple OrElse Not CoupledProperties.ContainsKey(groupKey) OrElse Not values.Contains("*") Then Return MyBase.Validate(groupKey, values, index)
            Dim names = CoupledProperties(groupKey)
            Return values.Select(Function(v, i) If("*".Equals(v), String.Empty, Validate(names(i), v, index))).ToArray()
        End Function

    End Class

End Namespace
