Imports System.Runtime.CompilerServices
Imports System.Windows.Threading

''' <summary>Repaints an element at once, as ExtensionMethods.Refresh does, called as label.Refresh().</summary>
Public Module UIElementExtensions

    ''' <summary>Runs the dispatcher's pending layout and render work before returning, so the element shows its new content while the UI thread is busy.</summary>
    <Extension>
    Public Sub Refresh(element As UIElement)
        element.Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
                                                                             End Sub))
    End Sub

End Module
