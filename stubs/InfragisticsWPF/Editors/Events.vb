' STUB: stand-in for the event arguments of the WPF editors library.
Namespace Infragistics.Windows.Editors.Events

    ''' <summary>Raised by an editor once its edit mode has ended.</summary>
    Public Class EditModeEndedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>Raised when an editor's text does not convert to its value; ErrorMessage is shown on the editor.</summary>
    Public Class EditModeValidationErrorEventArgs
        Inherits EventArgs

        Public Property ErrorMessage As String
    End Class

End Namespace
