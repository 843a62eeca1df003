Option Strict On
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Public Class ClickSelectTextBox
    Inherits TextBox

    Public Sub New()
        MyBase.New()

        ' When the TextBox is clicked, IL forces focus and it selects all the text automatically.
        ' To override the select behaviour we don’t want to happen when a TextBox is clicked,
        ' add a class handler to the class for the PreviewMouseDonwEvent. This will pick up the 
        ' event before it gets to the OnMouseDown method. Here we can selectively ignore the event.

        ' Select the text in a the Text Box when it receives focus
        Me.AddHandler(PreviewMouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf SelectivelyIgnoreMouseButton), True)

        ' Registered with handledEventsToo True, so the whole text is selected on focus and on
        ' double-click even if another handler already marked the event handled.
        Me.AddHandler(GotKeyboardFocusEvent, New RoutedEventHandler(AddressOf SelectAllText), True)

        ' Select the text when double clicked
        Me.AddHandler(MouseDoubleClickEvent, New RoutedEventHandler(AddressOf SelectAllText), True)
    End Sub

    Private Shared Sub SelectAllText(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Only selects when the event came from the TextBox itself. If it came from an inner
        ' element, the cast fails and nothing is selected.
        Dim tb As TextBox = TryCast(e.OriginalSource, TextBox)

        If tb IsNot Nothing Then
            tb.SelectAll()
        End If
    End Sub

    ' Initially when the focus is not on the TextBox and the user clicks on it to select some text 
    ' you will have no text selected as the Click event occurs after the System.Windows.Control.GotFocus event, which has already selected all the text. 
    ' Deselecting the text on click of the control gets confusing with the text being fully selected on mouse down, 
    ' finally to resolve this ‘selection on double click’ issues we need to add yet another event handler.
    Private Shared Sub SelectivelyIgnoreMouseButton(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Find the TextBox
        Dim parent As DependencyObject = TryCast(e.OriginalSource, UIElement)

        ' A click's OriginalSource is usually an element inside the TextBox template, so walk up
        ' the visual tree to the box. If the source is not a UIElement, parent starts as Nothing
        ' and the click passes through untouched.
        While parent IsNot Nothing AndAlso Not TypeOf parent Is TextBox
            parent = VisualTreeHelper.GetParent(parent)
        End While

        If parent IsNot Nothing Then

            Dim textBox As TextBox = DirectCast(parent, TextBox)
            If Not textBox.IsKeyboardFocusWithin Then
                ' If the text box is not yet focused, give it the focus and
                ' stop further processing of this click event.
                textBox.Focus()
                ' This only happens on the first click into an unfocused box. Marking it handled
                ' stops the TextBox from placing the caret, which would clear the select-all done
                ' on focus.
                e.Handled = True
            End If
        End If
    End Sub
End Class
