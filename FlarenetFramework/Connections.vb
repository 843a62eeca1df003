Namespace FlarenetFramework

    ''' <summary>The ends of a node; FormEditorBase indexes pipe results with Position - 1.</summary>
    Public Enum ConnectionPosition
        Upstream = 1
        Downstream = 2
        Branch = 3
    End Enum

    ''' <summary>One end of a link: the other node and the position on it.</summary>
    Public Class ConnectionInfo

        Public Sub New(position As ConnectionPosition, node As UnitOperationBase)
            Me.Position = position
            ParentUnitOperation = node
        End Sub

        ''' <summary>The position on the other node.</summary>
        Public ReadOnly Property Position As ConnectionPosition
        ''' <summary>The other node.</summary>
        Public ReadOnly Property ParentUnitOperation As UnitOperationBase

    End Class

End Namespace
