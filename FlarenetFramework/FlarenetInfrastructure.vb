Imports System.Collections.Generic
Imports Microsoft.Practices.Prism.Events

Namespace FlarenetInfrastructure

    ''' <summary>
    ''' Asks the host to add a data logger node to its tree.
    ''' </summary>
    Public Class AddDataLoggerChildNodeEvent
        Inherits CompositePresentationEvent(Of AddDataLoggerChildNodeEventArgs)
    End Class

    Public Class AddDataLoggerChildNodeEventArgs
        Inherits EventArgs

        ''' <summary>The data logger just created.</summary>
        Public Property MyDataLogger As FlarenetFramework.DataLoggerObject
    End Class

    ''' <summary>
    ''' Asks the host to open the editors of some unit operations.
    ''' </summary>
    Public Class ShowUnitOperationsEditorEvent
        Inherits CompositePresentationEvent(Of ShowUnitOperationsEditorEventArgs)
    End Class

    Public Class ShowUnitOperationsEditorEventArgs
        Inherits EventArgs

        Public Property Operations As List(Of FlarenetFramework.UnitOperationBase)

        ''' <summary>"DynamicSource" when the operations are dynamic sources.</summary>
        Public Property IsDynamicSource As String
    End Class

    ''' <summary>
    ''' Tells the host that a plot legend label changed.
    ''' </summary>
    Public Class UpdatePlotLegendEvent
        Inherits CompositePresentationEvent(Of UpdatePlotLegendEventArgs)
    End Class

    Public Class UpdatePlotLegendEventArgs
        Inherits EventArgs

        Public Property OldValue As String
        Public Property NewValue As String
    End Class

    ''' <summary>
    ''' Tells the host to refresh its data logger views.
    ''' </summary>
    Public Class UpdateDataLoggerUIEvent
        Inherits CompositePresentationEvent(Of EventArgs)
    End Class

    ''' <summary>
    ''' Tells the host that data logger variables were deleted.
    ''' </summary>
    Public Class DeleteDataLoggerVariablesEvent
        Inherits CompositePresentationEvent(Of EventArgs)
    End Class

End Namespace
