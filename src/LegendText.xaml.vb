' Lets the user rename the legend labels of a graph's data series. On initialization it adds one
' text editor per series to stackP1, each bound to that series' Label. The binding updates only
' when told to, so edits stay in the editors until OK is clicked. OK pushes each editor's text
' back to its series, publishes the old and new label through the main window's event aggregator,
' and then closes.
Option Explicit On
Option Strict On

Imports System.Windows
Imports System.Windows.Controls
Imports Infragistics.Windows.Editors
Imports FlarenetInfrastructure
Imports System.Windows.Data
Imports AspenTech.Visualisation.Controls.Plot

''' <summary>
''' Interaction logic for LegendText.xaml
''' </summary>
Partial Public Class LegendText
    Inherits DialogBase

    Private m_myGraph As IGraph
    Private m_MainWindow As AspenTech.Visualisation.CommonShell.CommonShellWindow = Nothing

#Region " Properties "

    Public Property MyGraph() As IGraph
        Get
            Return m_myGraph
        End Get
        Set(ByVal value As IGraph)
            m_myGraph = value
        End Set
    End Property

    Public Property MainWindow() As AspenTech.Visualisation.CommonShell.CommonShellWindow
        Get
            Return m_MainWindow
        End Get
        Set(ByVal value As AspenTech.Visualisation.CommonShell.CommonShellWindow)
            m_MainWindow = value
        End Set
    End Property

#End Region

#Region " constructor "

    ''' <summary>
    ''' OnInitialized reads MyGraph once the XAML is loaded, so the graph and window are stored
    ''' before InitializeComponent.
    ''' </summary>
    Public Sub New(ByVal graph As IGraph, ByVal myWinodw As AspenTech.Visualisation.CommonShell.CommonShellWindow)

        Me.MyGraph = graph
        Me.MainWindow = myWinodw
        Me.InitializeComponent()
    End Sub
#End Region

#Region " protected member "

    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)

        If MyGraph.DataSeriesCollection.Count > 0 Then
            For Each mySeries As DataSeries In MyGraph.DataSeriesCollection

                Dim text = New XamTextEditor()
                text.Text = mySeries.Label
                text.Margin = New Thickness(2)


                Dim myBindingText As New Binding
                myBindingText.Source = mySeries
                myBindingText.Path = New PropertyPath("Label")
                ' With an explicit trigger, typing never changes the series Label by itself. Only
                ' UpdateSource in btOk_Click commits it, so closing the dialog any other way
                ' leaves the labels unchanged.
                myBindingText.UpdateSourceTrigger = UpdateSourceTrigger.Explicit
                text.SetBinding(ValueEditor.TextProperty, myBindingText)

                stackP1.Children.Add(text)
            Next
        End If

    End Sub


    Private Sub btOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The loop casts every child of stackP1 to XamTextEditor, so adding any other kind of
        ' child to that panel would make this loop throw.
        For Each legendEditor As XamTextEditor In stackP1.Children

            'Data should now be upto date via update source
            legendEditor.GetBindingExpression(ValueEditor.TextProperty).UpdateSource()

            ' And now raise the event
            Dim ev As New UpdatePlotLegendEventArgs
            ev.OldValue = legendEditor.OriginalValue.ToString

            ev.NewValue = legendEditor.Value.ToString
            MainWindow.EventAggregator.GetEvent(Of UpdatePlotLegendEvent).Publish(ev)
        Next

        Me.Close()
    End Sub
#End Region

End Class
