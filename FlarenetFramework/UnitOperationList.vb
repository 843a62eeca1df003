Namespace FlarenetFramework

    Partial Public Class FlarenetCase

        ''' <summary>The case's nodes and pipes, in the order they were added.</summary>
        Friend ReadOnly Property UnitOps As New List(Of UnitOperationBase)

    End Class

    Partial Public Class FlarenetApplication

        ''' <summary>The open case's nodes and pipes.</summary>
        Public Function GetUnitOps() As IEnumerable(Of UnitOperationBase)
            Return CurrentCase.UnitOps
        End Function

        ''' <summary>
        ''' A new node of nodeType, named by its type and the smallest number no node has. With
        ''' addToCase it joins the case (a source with its data in every scenario); with markDirty
        ''' the case is marked changed.
        ''' </summary>
        Public Function CreateNewUnitOperationObject(sender As Object, nodeType As Type, addToCase As Boolean, markDirty As Boolean) As Object
            Dim node = DirectCast(Activator.CreateInstance(nodeType), UnitOperationBase)
            Dim prefix = node.GetTypeDisplayName()
            Dim number = 1
            While CurrentCase.UnitOps.Any(Function(n) String.Equals(n.Name, prefix & " " & number, StringComparison.OrdinalIgnoreCase))
                number += 1
            End While
            node.Name = prefix & " " & number
            If addToCase Then
                CurrentCase.UnitOps.Add(node)
                If TypeOf node Is SourceBase Then
                    For Each scen In GetScenarios()
                        scen.SourceDataMap(node.UID) = New SourceData() With {.ScenarioName = scen.Name}
                    Next
                End If
            End If
            If markDirty Then CurrentCase.ScenManager.SetDirtyStatus(True)
            Return node
        End Function

        ''' <summary>
        ''' Takes the node and its source data out of the case. Unless keepConnections, the nodes it
        ''' linked to drop their ends; unless silent, the case is marked changed.
        ''' </summary>
        Public Sub RemoveUnitOperationObject(sender As Object, uo As UnitOperationBase, keepConnections As Boolean, silent As Boolean)
            If Not keepConnections Then uo.DisconnectAll()
            CurrentCase.UnitOps.Remove(uo)
            For Each scen In GetScenarios()
                scen.SourceDataMap.Remove(uo.UID)
            Next
            If Not silent Then CurrentCase.ScenManager.SetDirtyStatus(True)
        End Sub

    End Class

End Namespace
