''' <summary>
''' FlarenetFocusBehavior.IsEnabled="True" on an edit box: when the box itself takes the focus,
''' the focus moves on into its editor part.
''' </summary>
Public NotInheritable Class FlarenetFocusBehavior

    ''' <summary>
    ''' Defaults to False. Every change runs OnIsEnabledChanged, which attaches or detaches the
    ''' GotFocus handler.
    ''' </summary>
    Public Shared ReadOnly IsEnabledProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsEnabled", GetType(Boolean), GetType(FlarenetFocusBehavior), New PropertyMetadata(False, AddressOf OnIsEnabledChanged))

    Private Sub New()
    End Sub

    Public Shared Function GetIsEnabled(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(IsEnabledProperty))
    End Function

    Public Shared Sub SetIsEnabled(element As DependencyObject, value As Boolean)
        element.SetValue(IsEnabledProperty, value)
    End Sub

    Private Shared Sub OnIsEnabledChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim element = TryCast(d, UIElement)
        If element Is Nothing Then Return
        ' Removing first means setting True repeatedly still leaves one handler, and False leaves
        ' none.
        RemoveHandler element.GotFocus, AddressOf OnGotFocus
        If CBool(e.NewValue) Then AddHandler element.GotFocus, AddressOf OnGotFocus
    End Sub

    Private Shared Sub OnGotFocus(sender As Object, e As RoutedEventArgs)
        ' GotFocus bubbles up from children, so this acts only when the element itself took focus,
        ' and focus then moves to the first focusable element inside it.
        If e.OriginalSource Is sender Then DirectCast(sender, UIElement).MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
    End Sub

End Class
