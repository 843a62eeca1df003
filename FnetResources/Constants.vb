''' <summary>
''' Names shared between XAML and code.
''' </summary>
Public Class Constants

    ''' <summary>The method a Cancel button's CallMethodAction calls on its target to close it.</summary>
    Public Const ClickCloseMethodName As String = "Close"

End Class
