Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports FlarenetFramework
Imports FnetResources
Imports Infragistics.Windows.Editors

''' <summary>
''' The editor part a box shows: text, combo, radio or check box.
''' </summary>
Public Enum Editor
    Label
    Combobox
    Radiobox
    CheckBox
End Enum

''' <summary>
''' Layout mode of the separator editors' connection boxes; no code reads it.
''' </summary>
Public Enum PropertyDiverticalPanelMode
    CsAndOutlet
    Outlet
End Enum

''' <summary>
''' How a box's value came about, shown by its look: entered by the user, calculated but editable,
''' or calculated and locked.
''' </summary>
Public Enum EditBoxValueStatus
    SpecifiedValue
    CalculatedValue
    ReadOnlyCalculatedValue
End Enum

Public Delegate Sub ValidatingEventHandler(sender As Object, e As ValidatingEventArgs)

''' <summary>
''' Edit box for one model property, named by PropertyName (a dotted path on the DataContext).
''' It shows the value in the editor part the property's type implies, raises ValueChanged for
''' user edits only, raises ValidatingEvent when an edit is committed and writes the value back
''' on SavePropertyValue.
''' </summary>
Public Class FlarenetEditBox
    Inherits Control

    Private m_TextBox As XamTextEditor
    Private m_ComboBox As XamComboEditor
    Private m_CheckBox As CheckBox
    Private m_Mark As Border
    ''' <summary>
    ''' True while the box itself writes to its parts or its Value, so those changes are not
    ''' taken for user edits.
    ''' </summary>
    Private m_Updating As Boolean
    ''' <summary>Type of the bound value; Nothing for an unbound box.</summary>
    Private m_ValueType As Type
    Private m_IsList As Boolean
    Private m_DataSource As Object
    Private m_DisplayMember As String
    Private m_ValueMember As String
    ''' <summary>The combo items' values, in list order.</summary>
    Private m_ItemValues As New List(Of Object)
    Private m_IsDirty As Boolean
    Private m_TempOldValue As String
    Private m_Message As String

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(FlarenetEditBox), New FrameworkPropertyMetadata(GetType(FlarenetEditBox)))
    End Sub

#Region "Dependency properties"

    Private Shared Function Register(name As String, type As Type, defaultValue As Object) As DependencyProperty
        Return DependencyProperty.Register(name, type, GetType(FlarenetEditBox), New PropertyMetadata(defaultValue))
    End Function

    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(FlarenetEditBox),
        New PropertyMetadata(Nothing, AddressOf OnValuePropertyChanged))

    ''' <summary>
    ''' The shown value: a formatted number text, a string, "" for no value, an enum, a Boolean,
    ''' a list item's value, or "*" in multiple edit until the user changes it.
    ''' </summary>
    Public Property Value() As Object
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As Object)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Private Shared Sub OnValuePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim box = CType(d, FlarenetEditBox)
        If box.m_Updating Then Return
        ' A value given by code (a looked-up size, a fittings sum) is saved like a user edit; the
        ' multiple-edit "*" is no edit, so a "*" box left by focus or Enter is not validated.
        box.m_IsDirty = Not "*".Equals(e.NewValue)
        ' An enum value given by code to a box with no list brings its enum's list.
        If box.m_DataSource Is Nothing AndAlso e.NewValue IsNot Nothing AndAlso e.NewValue.GetType().IsEnum AndAlso Not TypeOf e.NewValue Is Common.en_YesNo Then
            PopulateCombo(box, e.NewValue.GetType())
        End If
        box.RefreshEditor()
    End Sub

    ''' <summary>The model value itself, bound two-way, for a box with no PropertyName.</summary>
    Public Shared ReadOnly FlarenetPropertyProperty As DependencyProperty = DependencyProperty.Register("FlarenetProperty", GetType(Object), GetType(FlarenetEditBox),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Property FlarenetProperty() As Object
        Get
            Return GetValue(FlarenetPropertyProperty)
        End Get
        Set(value As Object)
            SetValue(FlarenetPropertyProperty, value)
        End Set
    End Property

    Private Shared ReadOnly EditorTypePropertyKey As DependencyPropertyKey = DependencyProperty.RegisterReadOnly("EditorType", GetType(Editor), GetType(FlarenetEditBox), New PropertyMetadata(Editor.Label))
    Public Shared ReadOnly EditorTypeProperty As DependencyProperty = EditorTypePropertyKey.DependencyProperty

    Public ReadOnly Property EditorType() As Editor
        Get
            Return CType(GetValue(EditorTypeProperty), Editor)
        End Get
    End Property

    Public Shared ReadOnly CaptionProperty As DependencyProperty = Register("Caption", GetType(String), Nothing)

    Public Property Caption() As String
        Get
            Return CStr(GetValue(CaptionProperty))
        End Get
        Set(value As String)
            SetValue(CaptionProperty, value)
        End Set
    End Property

    ''' <summary>When set, draws the caption instead of the plain Caption text.</summary>
    Public Shared ReadOnly CaptionTemplateProperty As DependencyProperty = Register("CaptionTemplate", GetType(DataTemplate), Nothing)

    Public Property CaptionTemplate() As DataTemplate
        Get
            Return CType(GetValue(CaptionTemplateProperty), DataTemplate)
        End Get
        Set(value As DataTemplate)
            SetValue(CaptionTemplateProperty, value)
        End Set
    End Property

    ''' <summary>The least width of the caption; a longer caption widens it.</summary>
    Public Shared ReadOnly LabelWidthProperty As DependencyProperty = Register("LabelWidth", GetType(Double), 0.0)

    Public Property LabelWidth() As Double
        Get
            Return CDbl(GetValue(LabelWidthProperty))
        End Get
        Set(value As Double)
            SetValue(LabelWidthProperty, value)
        End Set
    End Property

    Public Shared ReadOnly UnitProperty As DependencyProperty = Register("Unit", GetType(String), Nothing)

    Public Property Unit() As String
        Get
            Return CStr(GetValue(UnitProperty))
        End Get
        Set(value As String)
            SetValue(UnitProperty, value)
        End Set
    End Property

    ''' <summary>False hides the unit part.</summary>
    Public Shared ReadOnly UnitFieldEnabledProperty As DependencyProperty = Register("UnitFieldEnabled", GetType(Boolean), True)

    Public Property UnitFieldEnabled() As Boolean
        Get
            Return CBool(GetValue(UnitFieldEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(UnitFieldEnabledProperty, value)
        End Set
    End Property

    Public Shared ReadOnly EditableAreaHorizontalAlignmentProperty As DependencyProperty = Register("EditableAreaHorizontalAlignment", GetType(HorizontalAlignment), HorizontalAlignment.Stretch)

    Public Property EditableAreaHorizontalAlignment() As HorizontalAlignment
        Get
            Return CType(GetValue(EditableAreaHorizontalAlignmentProperty), HorizontalAlignment)
        End Get
        Set(value As HorizontalAlignment)
            SetValue(EditableAreaHorizontalAlignmentProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CheckBoxAlignProperty As DependencyProperty = Register("CheckBoxAlign", GetType(HorizontalAlignment), HorizontalAlignment.Left)

    Public Property CheckBoxAlign() As HorizontalAlignment
        Get
            Return CType(GetValue(CheckBoxAlignProperty), HorizontalAlignment)
        End Get
        Set(value As HorizontalAlignment)
            SetValue(CheckBoxAlignProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ValueStatusProperty As DependencyProperty = Register("ValueStatus", GetType(EditBoxValueStatus), EditBoxValueStatus.SpecifiedValue)

    Public Property ValueStatus() As EditBoxValueStatus
        Get
            Return CType(GetValue(ValueStatusProperty), EditBoxValueStatus)
        End Get
        Set(value As EditBoxValueStatus)
            SetValue(ValueStatusProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = Register("IsReadOnly", GetType(Boolean), False)

    Public Property IsReadOnly() As Boolean
        Get
            Return CBool(GetValue(IsReadOnlyProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsReadOnlyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The combo items bound from XAML (PipeEditor's nominal-size and schedule lists); each new
    ''' list becomes the DataSource.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(IEnumerable), GetType(FlarenetEditBox),
        New PropertyMetadata(Nothing, Sub(d, e) CType(d, FlarenetEditBox).DataSource = e.NewValue))

    Public Property ItemsSource() As IEnumerable
        Get
            Return CType(GetValue(ItemsSourceProperty), IEnumerable)
        End Get
        Set(value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

#End Region

#Region "Plain properties and XAML aliases"

    ''' <summary>Model property path on the DataContext, e.g. "PVT.VLEMethod".</summary>
    Public Property PropertyName As String

    Public Property FlarenetPropertyName() As String
        Get
            Return PropertyName
        End Get
        Set(value As String)
            PropertyName = value
        End Set
    End Property

    Public Property Header() As String
        Get
            Return Caption
        End Get
        Set(value As String)
            Caption = value
        End Set
    End Property

    Public Property LabelText() As String
        Get
            Return Caption
        End Get
        Set(value As String)
            Caption = value
        End Set
    End Property

    ''' <summary>Editor kind hints: IBoolean or "Boolean" give a check box; "Enum" and the
    ''' connection kinds give a combo.</summary>
    Public Property VariableType As Type
    Public Property FlarenetUnitType As String
    ''' <summary>True shows the box as a toggle (check box).</summary>
    Public Property ToggleButtonVisibility As Boolean
    ''' <summary>A tag key per option; no code reads it.</summary>
    Public Property TagElement As String
    Public Property PropertyDiverticalPanelMode As PropertyDiverticalPanelMode

    ''' <summary>Items of the combo; setting it, even to Nothing, makes the box a combo.</summary>
    Public Property DataSource() As Object
        Get
            Return m_DataSource
        End Get
        Set(value As Object)
            m_DataSource = value
            m_IsList = True
            RefreshItems()
        End Set
    End Property

    Public Property DisplayMember() As String
        Get
            Return m_DisplayMember
        End Get
        Set(value As String)
            m_DisplayMember = value
            RefreshItems()
        End Set
    End Property

    Public Property ValueMember() As String
        Get
            Return m_ValueMember
        End Get
        Set(value As String)
            m_ValueMember = value
            RefreshItems()
        End Set
    End Property

    Public Property ComboBoxDisplayMemberPath() As String
        Get
            Return DisplayMember
        End Get
        Set(value As String)
            DisplayMember = value
        End Set
    End Property

    Public Property ComboBoxSelectedValuePath() As String
        Get
            Return ValueMember
        End Get
        Set(value As String)
            ValueMember = value
        End Set
    End Property

    Public ReadOnly Property ValueString() As String
        Get
            Return Convert.ToString(Value)
        End Get
    End Property

    ''' <summary>True after a user edit or a value given by code (not the multiple-edit "*"), until the next load.</summary>
    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return m_IsDirty
        End Get
    End Property

    ''' <summary>The value text before the latest user edit.</summary>
    Public ReadOnly Property TempOldValue() As String
        Get
            Return m_TempOldValue
        End Get
    End Property

    ''' <summary>True while the box is marked with an error (a warning does not count).</summary>
    Public ReadOnly Property HasError() As Boolean
        Get
            Return Not String.IsNullOrEmpty(m_Message) AndAlso Not m_Message.StartsWith(BaseObject.WarningMessageLeadingString)
        End Get
    End Property

#End Region

#Region "Events"

    Public Shared ReadOnly ValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ValueChanged",
        RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(FlarenetEditBox))

    ''' <summary>Raised for user edits only.</summary>
    Public Custom Event ValueChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            Me.AddHandler(ValueChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            Me.RemoveHandler(ValueChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>Raised when an edit is committed; handlers set the ValidationResult.</summary>
    Public Shared ReadOnly ValidatingEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Validating",
        RoutingStrategy.Bubble, GetType(ValidatingEventHandler), GetType(FlarenetEditBox))

#End Region

#Region "Template and editor parts"

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        m_TextBox = CType(GetTemplateChild("textBox"), XamTextEditor)
        m_ComboBox = CType(GetTemplateChild("comboBox"), XamComboEditor)
        m_CheckBox = CType(GetTemplateChild("checkBox"), CheckBox)
        m_Mark = CType(GetTemplateChild("mark"), Border)
        AddHandler m_TextBox.ValueChanged, AddressOf OnEditorChanged
        AddHandler m_TextBox.IsKeyboardFocusWithinChanged, AddressOf OnTextBoxFocusChanged
        AddHandler m_TextBox.KeyUp, AddressOf OnTextBoxKeyUp
        AddHandler m_ComboBox.SelectedItemChanged, AddressOf OnEditorChanged
        AddHandler m_CheckBox.Click, AddressOf OnEditorChanged
        RefreshItems()
        MarkWithWarningOrError(m_Message)
    End Sub

    Private Sub UpdateEditorType()
        Dim hint As String = If(VariableType IsNot Nothing, VariableType.Name, If(FlarenetUnitType, ""))
        Dim type As Type = If(m_ValueType, If(BoundType(), If(Value Is Nothing, Nothing, Value.GetType())))
        Dim kind = Editor.Label
        If hint = "IBoolean" OrElse hint = "Boolean" OrElse ToggleButtonVisibility OrElse type Is GetType(Boolean) OrElse type Is GetType(Common.en_YesNo) Then
            kind = Editor.CheckBox
        ElseIf hint = "Enum" OrElse hint Like "ConnectionComboBox*" OrElse m_IsList OrElse (type IsNot Nothing AndAlso type.IsEnum) Then
            kind = Editor.Combobox
        End If
        SetValue(EditorTypePropertyKey, kind)
    End Sub

    ''' <summary>The bound property's value type (a sim var's value type), or Nothing when unbound.</summary>
    Private Function BoundType() As Type
        If String.IsNullOrEmpty(PropertyName) Then Return Nothing
        Dim owner As Object = Nothing
        Dim info = ResolveProperty(owner)
        Dim t = info?.PropertyType
        Do While t IsNot Nothing
            If t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(SimVarBase(Of )) Then Return t.GetGenericArguments()(0)
            t = t.BaseType
        Loop
        Return info?.PropertyType
    End Function

    ''' <summary>The editor kind follows the bound property as soon as the box has its object.</summary>
    Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        If e.Property Is DataContextProperty Then UpdateEditorType()
    End Sub

    ''' <summary>
    ''' XAML joins the box to its window before it sets PropertyName, so the editor kind and unit are
    ''' taken again here: multiple edit loads no values but reads EditorType and shows the unit.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        UpdateEditorType()
        Dim var = TryCast(EditedObject, BaseObject)?.PropertyByName(PropertyName)
        If var IsNot Nothing Then SetCurrentValue(UnitProperty, var.Unit)
    End Sub

    ''' <summary>Rebuilds the combo items from DataSource, DisplayMember and ValueMember.</summary>
    Private Sub RefreshItems()
        m_ItemValues.Clear()
        If m_ComboBox IsNot Nothing Then
            Dim provider As New ComboBoxItemsProvider()
            If m_DataSource IsNot Nothing Then
                For Each item In m_DataSource
                    Dim itemValue = MemberOf(item, m_ValueMember)
                    m_ItemValues.Add(itemValue)
                    provider.Items.Add(New ComboBoxDataItem(itemValue, Convert.ToString(MemberOf(item, m_DisplayMember))))
                Next
            End If
            m_Updating = True
            m_ComboBox.ItemsProvider = provider
            m_Updating = False
        End If
        RefreshEditor()
    End Sub

    ''' <summary>The item's named property, or the item itself when none is named or it has no such property.</summary>
    Private Shared Function MemberOf(item As Object, member As String) As Object
        Return If(String.IsNullOrEmpty(member) OrElse item?.GetType().GetProperty(member) Is Nothing, item, CallByName(item, member, CallType.Get))
    End Function

    ''' <summary>Shows Value in the editor part; "*" or no value shows as no selection.</summary>
    Private Sub RefreshEditor()
        UpdateEditorType()
        If m_TextBox Is Nothing Then Return
        m_Updating = True
        Select Case EditorType
            Case Editor.Combobox
                m_ComboBox.SelectedIndex = m_ItemValues.FindIndex(Function(v) Object.Equals(v, Value))
            Case Editor.CheckBox
                m_CheckBox.IsChecked = If(Value Is Nothing OrElse TypeOf Value Is String, CType(Nothing, Boolean?), CBool(Value))
            Case Else
                m_TextBox.Value = Value
        End Select
        m_Updating = False
    End Sub

    ''' <summary>A user edit in any part: keep the old text, take the new value, raise ValueChanged.</summary>
    Private Sub OnEditorChanged(sender As Object, e As EventArgs)
        If m_Updating Then Return
        Dim newValue As Object
        If sender Is m_ComboBox Then
            newValue = If(m_ComboBox.SelectedIndex < 0, Nothing, m_ItemValues(m_ComboBox.SelectedIndex))
        ElseIf sender Is m_CheckBox Then
            Dim isChecked = m_CheckBox.IsChecked.GetValueOrDefault()
            newValue = isChecked
            ' In multiple edit no load has set m_ValueType; a yes/no property still takes Yes/No.
            Dim valueType = If(m_ValueType, BoundType())
            If valueType IsNot Nothing AndAlso valueType.IsEnum Then newValue = [Enum].Parse(valueType, If(isChecked, "Yes", "No"))
        Else
            newValue = m_TextBox.Value
        End If
        m_TempOldValue = Convert.ToString(Value)
        m_Updating = True
        SetCurrentValue(ValueProperty, newValue)
        m_Updating = False
        m_IsDirty = True
        RaiseEvent ValueChanged(Me, New RoutedEventArgs(ValueChangedEvent, Me))
        If sender IsNot m_TextBox Then OnTextBoxValidating()
    End Sub

    Private Sub OnTextBoxFocusChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If Not m_TextBox.IsKeyboardFocusWithin AndAlso m_IsDirty Then OnTextBoxValidating()
    End Sub

    Private Sub OnTextBoxKeyUp(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then OnTextBoxValidating()
    End Sub

#End Region

#Region "Load, validate and save"

    ''' <summary>
    ''' The object the box edits: its DataContext, or the form's object where the view binds the
    ''' DataContext to something else (the window itself, say).
    ''' </summary>
    Private ReadOnly Property EditedObject As Object
        Get
            Dim form = TryCast(Window.GetWindow(Me), FormBase)
            If TypeOf DataContext Is BaseObject OrElse form Is Nothing Then Return DataContext
            Return form.EditedObject
        End Get
    End Property

    ''' <summary>
    ''' Walks the dotted PropertyName from the DataContext; gives the last segment's property and
    ''' its owner, or Nothing when the path does not resolve.
    ''' </summary>
    Private Function ResolveProperty(ByRef owner As Object) As PropertyInfo
        owner = EditedObject
        Dim names = PropertyName.Split("."c)
        For i = 0 To names.Length - 2
            owner = owner?.GetType().GetProperty(names(i))?.GetValue(owner, Nothing)
        Next
        Return owner?.GetType().GetProperty(names(names.Length - 1))
    End Function

    ''' <summary>
    ''' Reads the property into Value (numbers formatted, -32767 as "") without raising
    ''' ValueChanged and clears IsDirty. Returns False when the property holds no value; an
    ''' unbound box returns True and changes nothing.
    ''' </summary>
    Public Function LoadPropertyValue(Optional isOnInit As Boolean = False) As Boolean
        Dim raw As Object
        If Not String.IsNullOrEmpty(PropertyName) Then
            Dim owner As Object = Nothing
            Dim info = ResolveProperty(owner)
            If info Is Nothing Then Return True
            raw = info.GetValue(owner, Nothing)
            m_ValueType = info.PropertyType
        ElseIf BindingOperations.IsDataBound(Me, FlarenetPropertyProperty) Then
            raw = FlarenetProperty
            m_ValueType = If(raw Is Nothing, Nothing, raw.GetType())
        Else
            Return True
        End If

        Dim simVar = TryCast(raw, SimVarBase)
        Dim inner = If(simVar Is Nothing, raw, simVar.ValueAsObject)
        If simVar IsNot Nothing Then m_ValueType = If(inner Is Nothing, Nothing, inner.GetType())
        Dim context = TryCast(EditedObject, BaseObject)
        Dim isNumber = TypeOf inner Is Double OrElse TypeOf inner Is Single OrElse TypeOf inner Is Integer
        Dim shown = inner
        If context IsNot Nothing AndAlso Not String.IsNullOrEmpty(PropertyName) Then
            Dim var = context.PropertyByName(PropertyName)
            If var IsNot Nothing Then SetCurrentValue(UnitProperty, var.Unit)
            If isNumber Then shown = ProcessValue(context.FormatValue(PropertyName, raw))
        ElseIf isNumber Then
            shown = ProcessValue(inner)
        End If
        If m_DataSource Is Nothing AndAlso m_ValueType IsNot Nothing AndAlso m_ValueType.IsEnum AndAlso m_ValueType IsNot GetType(Common.en_YesNo) Then
            PopulateCombo(Me, m_ValueType)
        End If

        m_Updating = True
        SetCurrentValue(ValueProperty, shown)
        m_Updating = False
        RefreshEditor()
        m_IsDirty = False
        Return Not (inner Is Nothing OrElse (isNumber AndAlso CDbl(inner) = -32767))
    End Function

    ''' <summary>
    ''' Raises ValidatingEvent and marks the box with the result.
    ''' </summary>
    Public Sub OnTextBoxValidating()
        Dim args As New ValidatingEventArgs()
        Me.RaiseEvent(args)
        MarkWithWarningOrError(If(args.ValidationResult.IsValid, "", Convert.ToString(args.ValidationResult.ErrorContent)))
    End Sub

    ''' <summary>
    ''' Marks the box red for an error or orange for a warning, with the message as tooltip; ""
    ''' clears the mark.
    ''' </summary>
    Public Sub MarkWithWarningOrError(message As String)
        m_Message = message
        If m_Mark Is Nothing Then Return
        If String.IsNullOrEmpty(message) Then
            m_Mark.BorderBrush = Brushes.Transparent
            m_Mark.ToolTip = Nothing
        Else
            m_Mark.BorderBrush = If(HasError, Brushes.Red, Brushes.Orange)
            m_Mark.ToolTip = message
        End If
    End Sub

    ''' <summary>
    ''' Writes Value back through the owner's SetPropertyValue (or to FlarenetProperty); returns ""
    ''' or the error message.
    ''' </summary>
    Public Function SavePropertyValue() As String
        Try
            If String.IsNullOrEmpty(PropertyName) Then
                SetCurrentValue(FlarenetPropertyProperty, Value)
                Return String.Empty
            End If
            Dim owner As Object = Nothing
            Dim info = ResolveProperty(owner)
            CType(owner, BaseObject).SetPropertyValue(info.Name, Value)
            Return String.Empty
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

#End Region

#Region "Shared helpers"

    ''' <summary>The model's empty marker -32767 becomes ""; anything else is returned unchanged.</summary>
    Public Shared Function ProcessValue(value As Object) As Object
        If IsNumeric(value) AndAlso CDbl(value) = -32767 Then Return String.Empty
        Return value
    End Function

    ''' <summary>
    ''' The caption "display name (unit)" of a summary row; source is the object holding the
    ''' property (a Result, a SourceData) or Nothing.
    ''' </summary>
    Public Shared Function GetPropertyWithUnits(propertyName As String, source As Object) As String
        Dim text = ResourceHelper.GetString("Property_" & propertyName)
        If text = "Property_" & propertyName OrElse text = "" Then text = propertyName
        Dim simVar = If(TypeOf source Is BaseObject, CType(source, BaseObject).PropertyByName(propertyName), Nothing)
        If simVar IsNot Nothing AndAlso Not String.IsNullOrEmpty(simVar.Unit) Then text &= " (" & simVar.Unit & ")"
        Return text
    End Function

    ''' <summary>Fills the box's combo with the enum's members shown in editors.</summary>
    Public Shared Sub PopulateCombo(box As FlarenetEditBox, enumType As Type)
        box.DataSource = FormBase.GetEnumMemberPairs(enumType)
        box.DisplayMember = "Text"
        box.ValueMember = "Value"
    End Sub

#End Region

End Class
