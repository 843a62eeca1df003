' STUB: stand-in for the visualisation shell's main window (CommonShell).
Imports System.Windows
Imports Microsoft.Practices.Prism.Events

Namespace AspenTech.Visualisation.CommonShell

    ''' <summary>
    ''' The host's main window; dialogs publish their events through its aggregator.
    ''' </summary>
    Public Class CommonShellWindow
        Inherits Window

        Public ReadOnly Property EventAggregator As IEventAggregator = New EventAggregator()

    End Class

End Namespace

Namespace BelneLia.Visualisation.CommonShell

    ''' <summary>
    ''' The same shell window under the second namespace the dialogs import.
    ''' </summary>
    Public Class CommonShellWindow
        Inherits AspenTech.Visualisation.CommonShell.CommonShellWindow
    End Class

End Namespace
