' STUB: stand-in for the shared control enumerations of the WPF library.
Namespace Infragistics.Windows.Controls

    ''' <summary>How many records (or fields) a click may select.</summary>
    Public Enum SelectionType
        None
        [Single]
        Range
    End Enum

    Public Enum ItemContainerGenerationMode
        Virtualize
    End Enum

End Namespace
