' STUB: stand-in for the visualisation plot control types (Controls.Plot).
Imports System.Collections.Generic

Namespace AspenTech.Visualisation.Controls.Plot

    ''' <summary>
    ''' A plot holding data series.
    ''' </summary>
    Public Interface IGraph
        ReadOnly Property DataSeriesCollection As IList(Of DataSeries)
    End Interface

    ''' <summary>
    ''' One series of a plot; its label is shown in the legend.
    ''' </summary>
    Public Class DataSeries
        Public Property Label As String
    End Class

End Namespace
