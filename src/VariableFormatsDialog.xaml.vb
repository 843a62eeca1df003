''' <summary>
''' Behaviour lives in VariableFormatsDialogViewModel; this class only completes the XAML partial
''' class.
''' </summary>
Public Class VariableFormatsDialog

End Class
