Namespace FlarenetFramework

    Partial Public Class FlarenetCase

        ''' <summary>
        ''' The model-consistency messages: node names missing or used twice, nodes without
        ''' connections, and stored values of scenarios, nodes and source data their rules refuse.
        ''' </summary>
        Public Function CheckModel() As List(Of String)
            Dim messages As New List(Of String)
            Dim nodes = UnitOps.ToList()
            For Each group In nodes.GroupBy(Function(n) n.Name.Trim(), StringComparer.OrdinalIgnoreCase).Where(Function(g) g.Count() > 1)
                messages.Add(String.Format("{0} nodes are named '{1}'.", group.Count(), group.Key))
            Next
            For Each node In nodes
                If node.GetAllConnectedConnections().Count = 0 Then messages.Add(node.Name & " is not connected.")
                CheckValues(node.Name, node, messages)
                If TypeOf node Is SourceBase Then
                    For Each scen In GetScenarios()
                        CheckValues(node.Name & " (" & scen.Name & ")", scen.GetSourceData(node.UID), messages)
                    Next
                End If
            Next
            For Each scen In GetScenarios()
                CheckValues(scen.Name, scen, messages)
            Next
            Return messages
        End Function

        ''' <summary>Adds the message of each stored value its rule refuses (a value of -32767 only when one is required).</summary>
        Private Shared Sub CheckValues(owner As String, item As BaseObject, messages As List(Of String))
            For Each var In item.SimVars
                Dim quantity = TryCast(var, DoubleSimVar)
                Dim value = If(quantity IsNot Nothing AndAlso quantity.InternalValue = EmptyValue, String.Empty, var.ValueAsObject)
                Dim message = var.Validate(value)
                If Not String.IsNullOrEmpty(message) Then messages.Add(owner & ": " & message)
            Next
        End Sub

    End Class

End Namespace
