' STUB: stand-in for the helpers namespace of the WPF library; the files only import it, so it holds an empty placeholder.
Namespace Infragistics.Windows.Helpers

    ''' <summary>Placeholder so the imported namespace exists.</summary>
    Public NotInheritable Class HelpersPlaceholder
    End Class

End Namespace
