' STUB: stand-in for the WPF parts of the visualisation shell and plot libraries; the dialogs import these namespaces but use nothing from them.

Namespace AspenTech.Visualisation.CommonShell.Wpf
    ''' <summary>Placeholder so the namespace exists.</summary>
    Public NotInheritable Class CommonShellWpfPlaceholder
        Private Sub New()
        End Sub
    End Class
End Namespace

Namespace BelneLia.Visualisation.CommonShell.Wpf
    ''' <summary>Placeholder so the namespace exists.</summary>
    Public NotInheritable Class CommonShellWpfPlaceholder
        Private Sub New()
        End Sub
    End Class
End Namespace

Namespace BelneLia.Visualisation.Controls.Plot.Wpf
    ''' <summary>Placeholder so the namespace exists.</summary>
    Public NotInheritable Class PlotWpfPlaceholder
        Private Sub New()
        End Sub
    End Class
End Namespace
