Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls

''' <summary>
''' Attached properties whose values are resource keys; the text found through
''' <see cref="ResourceHelper.GetString"/> goes to the matching property of the element.
''' </summary>
Public Class Properties

    ''' <summary>
    ''' Each of the five keyed properties defaults to Nothing and has a change callback. WPF runs
    ''' the callback only when the stored key actually changes, so setting the same key again does
    ''' not look the text up again. A text changed later through ResourceHelper.AddString reaches an
    ''' element only when its key is set anew.
    ''' </summary>
    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.RegisterAttached("Title", GetType(String), GetType(Properties), New PropertyMetadata(Nothing, AddressOf OnTitleChanged))
    Public Shared ReadOnly ContentProperty As DependencyProperty = DependencyProperty.RegisterAttached("Content", GetType(String), GetType(Properties), New PropertyMetadata(Nothing, AddressOf OnContentChanged))
    Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.RegisterAttached("Label", GetType(String), GetType(Properties), New PropertyMetadata(Nothing, AddressOf OnLabelChanged))
    Public Shared ReadOnly HintProperty As DependencyProperty = DependencyProperty.RegisterAttached("Hint", GetType(String), GetType(Properties), New PropertyMetadata(Nothing, AddressOf OnHintChanged))
    Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.RegisterAttached("Text", GetType(String), GetType(Properties), New PropertyMetadata(Nothing, AddressOf OnTextChanged))
    ''' <summary>A help/navigation id; only stored.</summary>
    Public Shared ReadOnly NavMap_IdProperty As DependencyProperty = DependencyProperty.RegisterAttached("NavMap_Id", GetType(String), GetType(Properties))

    ''' <summary>
    ''' These Get/Set pairs follow the attached-property accessor pattern so XAML can write
    ''' Properties.Title="key". An unset property reads back as Nothing.
    ''' </summary>
    Public Shared Function GetTitle(element As DependencyObject) As String
        Return CStr(element.GetValue(TitleProperty))
    End Function
    Public Shared Sub SetTitle(element As DependencyObject, value As String)
        element.SetValue(TitleProperty, value)
    End Sub
    Public Shared Function GetContent(element As DependencyObject) As String
        Return CStr(element.GetValue(ContentProperty))
    End Function
    Public Shared Sub SetContent(element As DependencyObject, value As String)
        element.SetValue(ContentProperty, value)
    End Sub
    Public Shared Function GetLabel(element As DependencyObject) As String
        Return CStr(element.GetValue(LabelProperty))
    End Function
    Public Shared Sub SetLabel(element As DependencyObject, value As String)
        element.SetValue(LabelProperty, value)
    End Sub
    Public Shared Function GetHint(element As DependencyObject) As String
        Return CStr(element.GetValue(HintProperty))
    End Function
    Public Shared Sub SetHint(element As DependencyObject, value As String)
        element.SetValue(HintProperty, value)
    End Sub
    Public Shared Function GetText(element As DependencyObject) As String
        Return CStr(element.GetValue(TextProperty))
    End Function
    Public Shared Sub SetText(element As DependencyObject, value As String)
        element.SetValue(TextProperty, value)
    End Sub
    Public Shared Function GetNavMap_Id(element As DependencyObject) As String
        Return CStr(element.GetValue(NavMap_IdProperty))
    End Function
    Public Shared Sub SetNavMap_Id(element As DependencyObject, value As String)
        element.SetValue(NavMap_IdProperty, value)
    End Sub

    ''' <summary>
    ''' Only a Window shows the text; on any other element the key is stored but nothing is
    ''' displayed. Clearing the key gives GetString Nothing, which returns String.Empty, so the
    ''' title becomes empty.
    ''' </summary>
    Private Shared Sub OnTitleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim window = TryCast(d, Window)
        If window IsNot Nothing Then window.Title = ResourceHelper.GetString(CStr(e.NewValue))
    End Sub

    ''' <summary>
    ''' This replaces whatever content the control already has. OnLabelChanged, by contrast, fills a
    ''' button only when its content is empty.
    ''' </summary>
    Private Shared Sub OnContentChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, ContentControl)
        If control IsNot Nothing Then control.Content = ResourceHelper.GetString(CStr(e.NewValue))
    End Sub

    ''' <summary>The label names the element for accessibility, and is the content of a button that has none.</summary>
    Private Shared Sub OnLabelChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' The accessibility name is set on any DependencyObject, not just controls. For example,
        ' "Label_OK" yields "OK", while a key with no entry such as "Foo" yields "Foo" itself.
        Dim text = ResourceHelper.GetString(CStr(e.NewValue))
        AutomationProperties.SetName(d, text)
        Dim button = TryCast(d, Button)
        ' If Properties.Content or plain Content gave the button content before the label was set,
        ' that content stays. So the order in which a button's Content and Label are set decides
        ' what it shows.
        If button IsNot Nothing AndAlso button.Content Is Nothing Then button.Content = text
    End Sub

    Private Shared Sub OnHintChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim element = TryCast(d, FrameworkElement)
        ' Any FrameworkElement takes the text as its tooltip, and a later key replaces the earlier
        ' tooltip.
        If element IsNot Nothing Then element.ToolTip = ResourceHelper.GetString(CStr(e.NewValue))
    End Sub

    Private Shared Sub OnTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim block = TryCast(d, TextBlock)
        ' Only a TextBlock receives the text; a TextBox or other text element is left unchanged.
        If block IsNot Nothing Then block.Text = ResourceHelper.GetString(CStr(e.NewValue))
    End Sub

End Class
