Partial Public Class FormatEditor
    Inherits System.Windows.Window

    ''' <summary>
    ''' Loads the XAML layout; the window holds no logic of its own.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub
End Class
