Imports System.Runtime.CompilerServices

''' <summary>ExtensionMethods.Refresh as an extension, called as label.Refresh().</summary>
Public Module UIElementExtensions

    ''' <summary>Forces WPF to redraw the element (see ExtensionMethods.Refresh).</summary>
    <Extension>
    Public Sub Refresh(element As UIElement)
        ExtensionMethods.Refresh(element)
    End Sub

End Module
