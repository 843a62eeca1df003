' STUB: stand-in for the value editors (text, masked, numeric) of the WPF editors library.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors.Events

Namespace Infragistics.Windows.Editors

    ''' <summary>
    ''' Base of the editors: holds a Value and its Text and keeps them in step. Edit mode starts when the
    ''' user works in the editor and ends when it loses the keyboard focus or EndEditMode is called.
    ''' </summary>
    Public MustInherit Class ValueEditor
        Inherits ContentControl

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(ValueEditor),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
        Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(ValueEditor),
            New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
        Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(ValueEditor))
        Public Shared ReadOnly ValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble,
            GetType(RoutedPropertyChangedEventHandler(Of Object)), GetType(ValueEditor))
        Public Shared ReadOnly TextChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("TextChanged", RoutingStrategy.Bubble,
            GetType(RoutedPropertyChangedEventHandler(Of String)), GetType(ValueEditor))

        ''' <summary>The cell presenter hosting this editor inside a grid; it hears edit mode ending.</summary>
        Friend Host As CellValuePresenter
        Private m_Original As Object
        Private m_Editing As Boolean
        Private m_Syncing As Boolean
        Private m_ErrorShown As Boolean
        ''' <summary>Set while EndEditMode runs, so handlers that move the focus do not end the edit twice.</summary>
        Private m_Ending As Boolean

        Shared Sub New()
            IsTabStopProperty.OverrideMetadata(GetType(ValueEditor), New FrameworkPropertyMetadata(False))
            BackgroundProperty.OverrideMetadata(GetType(ValueEditor), New FrameworkPropertyMetadata(Brushes.White))
            BorderBrushProperty.OverrideMetadata(GetType(ValueEditor), New FrameworkPropertyMetadata(Brushes.Gray))
            BorderThicknessProperty.OverrideMetadata(GetType(ValueEditor), New FrameworkPropertyMetadata(New Thickness(1)))
        End Sub

        Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Object)
            AddHandler(value As RoutedPropertyChangedEventHandler(Of Object))
                [AddHandler](ValueChangedEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Object))
                [RemoveHandler](ValueChangedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Public Custom Event TextChanged As RoutedPropertyChangedEventHandler(Of String)
            AddHandler(value As RoutedPropertyChangedEventHandler(Of String))
                [AddHandler](TextChangedEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedPropertyChangedEventHandler(Of String))
                [RemoveHandler](TextChangedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of String))
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Public Event EditModeEnded As EventHandler(Of EditModeEndedEventArgs)
        Public Event EditModeValidationError As EventHandler(Of EditModeValidationErrorEventArgs)

        Public Property Value As Object
            Get
                Return GetValue(ValueProperty)
            End Get
            Set(value As Object)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property Text As String
            Get
                Return CStr(GetValue(TextProperty))
            End Get
            Set(value As String)
                SetValue(TextProperty, value)
            End Set
        End Property

        Public Property IsReadOnly As Boolean
            Get
                Return CBool(GetValue(IsReadOnlyProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsReadOnlyProperty, value)
            End Set
        End Property

        ''' <summary>Type the text is converted to; Nothing keeps the text itself as the value.</summary>
        Public Property ValueType As Type

        ''' <summary>The value before the current (or last) edit; follows Value while not editing.</summary>
        Public ReadOnly Property OriginalValue As Object
            Get
                Return m_Original
            End Get
        End Property

        Public ReadOnly Property IsInEditMode As Boolean
            Get
                Return m_Editing
            End Get
        End Property

        Public ReadOnly Property HasValueChanged As Boolean
            Get
                Return m_Editing AndAlso Not Equals(Value, m_Original)
            End Get
        End Property

        ''' <summary>
        ''' Ends edit mode. Refused changes restore the original value; text that does not convert raises
        ''' EditModeValidationError and, unless forced, keeps the editor in edit mode.
        ''' </summary>
        Public Sub EndEditMode(acceptChanges As Boolean, force As Boolean)
            If Not m_Editing OrElse m_Ending Then Return
            m_Ending = True
            Try
                If Host IsNot Nothing Then acceptChanges = Host.OnEditorEnding(Me, acceptChanges)
                Dim parsed As Object = Nothing
                If acceptChanges AndAlso Not TryParse(Text, parsed) Then
                    Dim args As New EditModeValidationErrorEventArgs With {.ErrorMessage = "The value is not valid."}
                    RaiseEvent EditModeValidationError(Me, args)
                    ToolTip = args.ErrorMessage
                    m_ErrorShown = True
                    If Not force Then Return
                    acceptChanges = False
                End If
                If m_ErrorShown Then ClearValue(ToolTipProperty) : m_ErrorShown = False
                If Not acceptChanges Then
                    SetCurrentValue(ValueProperty, m_Original)
                    RefreshText()
                End If
                m_Editing = False
                RaiseEvent EditModeEnded(Me, New EditModeEndedEventArgs())
                If Host IsNot Nothing Then Host.OnEditorEnded(Me, acceptChanges)
            Finally
                m_Ending = False
            End Try
        End Sub

        ''' <summary>Shows the given control as the editor's face, passing on its colours, border and menu.</summary>
        Protected Sub Present(face As Control)
            Content = face
            For Each dp In {ForegroundProperty, BackgroundProperty, BorderBrushProperty, BorderThicknessProperty, ContextMenuProperty}
                Link(face, dp, dp)
            Next
        End Sub

        ''' <summary>Binds a property of the face one way to a property of this editor.</summary>
        Protected Sub Link(face As DependencyObject, target As DependencyProperty, source As DependencyProperty)
            BindingOperations.SetBinding(face, target, New Binding() With {.Source = Me, .Path = New PropertyPath(source)})
        End Sub

        ''' <summary>Binds a property of the face two way to a property of this editor, updating at once.</summary>
        Protected Sub Link2(face As DependencyObject, target As DependencyProperty, source As DependencyProperty)
            BindingOperations.SetBinding(face, target, New Binding() With {.Source = Me, .Path = New PropertyPath(source),
                .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
        End Sub

        ''' <summary>Starts edit mode when the user works in the editor.</summary>
        Protected Sub BeginEdit()
            If m_Editing OrElse IsReadOnly OrElse Not IsKeyboardFocusWithin Then Return
            m_Original = Value
            m_Editing = True
        End Sub

        ''' <summary>Takes a value picked in the face without rewriting the face's text.</summary>
        Protected Sub SetValueFromFace(value As Object)
            m_Syncing = True
            SetCurrentValue(ValueProperty, value)
            m_Syncing = False
        End Sub

        ''' <summary>True while the value being set comes from the face (typed text or a picked item).</summary>
        Protected ReadOnly Property IsSettingFromFace As Boolean
            Get
                Return m_Syncing
            End Get
        End Property

        Protected Sub RefreshText()
            m_Syncing = True
            SetCurrentValue(TextProperty, ValueToText(Value))
            m_Syncing = False
        End Sub

        Protected Overridable Function ValueToText(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return String.Empty
            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>Converts text to a value of ValueType; False when it does not convert.</summary>
        Protected Overridable Function TryParse(text As String, ByRef value As Object) As Boolean
            Dim t As Type = If(ValueType Is Nothing, Nothing, If(Nullable.GetUnderlyingType(ValueType), ValueType))
            If t Is Nothing OrElse t Is GetType(String) OrElse t Is GetType(Object) Then value = text : Return True
            If String.IsNullOrEmpty(text) Then value = Nothing : Return True
            Try
                value = If(t.IsEnum, [Enum].Parse(t, text, True), Convert.ChangeType(text, t, CultureInfo.CurrentCulture))
                Return True
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse
                                       TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
                Return False
            End Try
        End Function

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property Is ValueProperty Then
                If Not m_Editing Then m_Original = e.NewValue
                If Not m_Syncing Then RefreshText()
                If m_Editing AndAlso Host IsNot Nothing Then Host.OnEditorChanged()
                [RaiseEvent](New RoutedPropertyChangedEventArgs(Of Object)(e.OldValue, e.NewValue, ValueChangedEvent))
            ElseIf e.Property Is TextProperty Then
                Dim parsed As Object = Nothing
                If Not m_Syncing Then
                    BeginEdit()
                    If TryParse(CStr(e.NewValue), parsed) Then SetValueFromFace(parsed)
                End If
                [RaiseEvent](New RoutedPropertyChangedEventArgs(Of String)(CStr(e.OldValue), CStr(e.NewValue), TextChangedEvent))
            End If
        End Sub

        Protected Overrides Sub OnIsKeyboardFocusWithinChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnIsKeyboardFocusWithinChanged(e)
            If IsKeyboardFocusWithin Then BeginEdit() Else EndEditMode(True, False)
        End Sub

        ''' <summary>Focus given to the editor itself goes on to its face.</summary>
        Protected Overrides Sub OnGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnGotKeyboardFocus(e)
            If e.NewFocus Is Me AndAlso TypeOf Content Is UIElement Then DirectCast(Content, UIElement).Focus()
        End Sub
    End Class

    ''' <summary>Edits its value as text in a text box.</summary>
    Public Class XamTextEditor
        Inherits ValueEditor

        Public Shared ReadOnly TextAlignmentProperty As DependencyProperty = DependencyProperty.Register("TextAlignment", GetType(TextAlignment), GetType(XamTextEditor))

        Public Sub New()
            Dim box As New TextBox
            Present(box)
            Link2(box, TextBox.TextProperty, TextProperty)
            Link(box, TextBox.IsReadOnlyProperty, IsReadOnlyProperty)
            Link(box, TextBox.TextAlignmentProperty, TextAlignmentProperty)
        End Sub
    End Class

    ''' <summary>
    ''' Text editor whose text must fit its Mask: '#' is a digit, other characters stand for themselves;
    ''' a mask "{double:-n.d}" asks for a number shown with d decimals.
    ''' </summary>
    Public Class XamMaskedEditor
        Inherits XamTextEditor

        Public Shared ReadOnly MaskProperty As DependencyProperty = DependencyProperty.Register("Mask", GetType(String), GetType(XamMaskedEditor))

        Public Property Mask As String
            Get
                Return CStr(GetValue(MaskProperty))
            End Get
            Set(value As String)
                SetValue(MaskProperty, value)
            End Set
        End Property

        ''' <summary>The .NET number format used to show the value, if any.</summary>
        Protected Overridable Function NumberFormat() As String
            Return MaskFormat(Mask)
        End Function

        ''' <summary>The .NET format of a "{double:-n.d}" mask (d decimals), else Nothing.</summary>
        Protected Shared Function MaskFormat(mask As String) As String
            Dim m = Regex.Match(If(mask, String.Empty), "^\{double:-?\d*\.(\d+)\}$")
            Return If(m.Success, "F" & m.Groups(1).Value, Nothing)
        End Function

        Protected Overrides Function ValueToText(value As Object) As String
            Dim f = NumberFormat()
            If f IsNot Nothing AndAlso TypeOf value Is IFormattable Then Return DirectCast(value, IFormattable).ToString(f, CultureInfo.CurrentCulture)
            Return MyBase.ValueToText(value)
        End Function

        Protected Overrides Function TryParse(text As String, ByRef value As Object) As Boolean
            Dim m = If(Mask, String.Empty)
            If m.Length > 0 AndAlso Not m.StartsWith("{") AndAlso Not Regex.IsMatch(If(text, String.Empty), "^" & Regex.Escape(m).Replace("\#", "\d") & "$") Then Return False
            Return MyBase.TryParse(text, value)
        End Function

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property Is MaskProperty Then RefreshText()
        End Sub
    End Class

    ''' <summary>Masked editor holding a Double, shown with its Format (a .NET number format) when set.</summary>
    Public Class XamNumericEditor
        Inherits XamMaskedEditor

        Public Shared ReadOnly FormatProperty As DependencyProperty = DependencyProperty.Register("Format", GetType(String), GetType(XamNumericEditor))

        Public Sub New()
            ValueType = GetType(Double)
        End Sub

        Public Property Format As String
            Get
                Return CStr(GetValue(FormatProperty))
            End Get
            Set(value As String)
                SetValue(FormatProperty, value)
            End Set
        End Property

        Protected Overrides Function NumberFormat() As String
            Return If(String.IsNullOrEmpty(Format), MyBase.NumberFormat(), If(MaskFormat(Format), Format))
        End Function

        Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
            MyBase.OnPropertyChanged(e)
            If e.Property Is FormatProperty Then RefreshText()
        End Sub
    End Class

End Namespace
