' Base for dialogs that edit one BaseObject, or a list of them with the first as the bound object,
' through FlarenetEditBox controls found in the window's logical tree. The constructors bind
' DataContext. OnInitialized groups boxes whose properties the object declares as coupled.
' OnContentRendered sets the OK button's starting state and starts listening to the boxes' change
' and validation events. Validation goes through BaseObject.Validate and records failing property
' names, which decide whether OK is enabled and what its tooltip lists. Saving validates every box
' first and then writes back only the dirty boxes, or, in multiple edit, the boxes not left at
' "*".
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports FlarenetFramework
Imports FnetResources
Imports FnetUtilities
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors

Public MustInherit Class FormBase
    Inherits DialogBase

    Private Shared nameValidationRule As New NameValidationRule()
    ''' <summary>
    ''' Cached result of GetAllEditBoxes, built on first use; the tree is read at that moment, so
    ''' edit boxes added later are not included.
    ''' </summary>
    Private editBoxCollection As IEnumerable(Of FlarenetEditBox)
    ''' <summary>
    ''' Property names, or coupled-group keys, currently failing validation; MarkPropertyAsValid
    ''' enables OK exactly when this list is empty.
    ''' </summary>
    Private invalidPropertyNames As IList(Of String)

    ''' <summary>
    ''' Every object in a multiple edit; the single-edit constructor leaves it unset.
    ''' </summary>
    Protected m_Nodes As List(Of BaseObject)
    Protected m_Object As BaseObject

    ''' <summary>The object this form edits (the first one in multiple edit).</summary>
    Friend ReadOnly Property EditedObject As BaseObject
        Get
            Return m_Object
        End Get
    End Property
    ''' <summary>
    ''' Maps each coupled-property key from BaseObject.CoupledProperties to the edit boxes for that
    ''' group's properties, in the group's order; filled once in OnInitialized.
    ''' </summary>
    Protected coupledEditBoxGroups As IDictionary(Of String, IList(Of FlarenetEditBox))
    Public Event NodeUpdated(sender As Object, node As BaseObject)
    ''' <summary>
    ''' Enabled state given to the OK button when content is first rendered.
    ''' </summary>
    Public EnableOkWhenInit As Boolean = False

    Protected Sub OnNodeUpdated(node As BaseObject)
        RaiseEvent NodeUpdated(Me, node)
    End Sub

    ' Constructor for Single Edit
    Public Sub New(node As BaseObject)

        Me.DataContext = node
        m_Object = node
        invalidPropertyNames = New List(Of String)()
        coupledEditBoxGroups = New Dictionary(Of String, IList(Of FlarenetEditBox))
    End Sub

    Public Sub New(p_Nodes As List(Of BaseObject))
        invalidPropertyNames = New List(Of String)()
        coupledEditBoxGroups = New Dictionary(Of String, IList(Of FlarenetEditBox))

        m_Nodes = New List(Of BaseObject)
        m_Nodes = p_Nodes
        m_Object = p_Nodes(0)
        If p_Nodes.Count >= 1 Then
            Me.DataContext = m_Object
        End If

    End Sub

    ''' <summary>
    ''' Passes True for IsOnInit so each box knows this is the initial load.
    ''' </summary>
    Protected Overridable Sub InitializeControls()
        LoadValues(True)
    End Sub

    Public ReadOnly Property IsMultipleEdit() As Boolean
        Get
            Return m_Nodes.Count > 1
        End Get
    End Property

    Protected Sub CustomizeGrid(grid As XamDataGrid)
        grid.AutoFit = True
        grid.FieldSettings.LabelTextAlignment = TextAlignment.Center
        grid.FieldSettings.DataValueChangedNotificationsActive = True
        grid.FieldLayoutSettings.HighlightAlternateRecords = True
        grid.FieldLayoutSettings.RecordSelectorLocation = Infragistics.Windows.DataPresenter.RecordSelectorLocation.Default
        grid.FieldSettings.CellClickAction = Infragistics.Windows.DataPresenter.CellClickAction.EnterEditModeIfAllowed
        ' Flags combine to allow cut and paste only; copy is not included.
        grid.FieldLayoutSettings.AllowClipboardOperations = AllowClipboardOperations.Cut Or AllowClipboardOperations.Paste

    End Sub

    ''' <summary>
    ''' Returns a new style targeting XamTextEditor whose single setter sets Foreground to the given
    ''' brush.
    ''' </summary>
    Protected Function SetupTextColorStyle(Color As SolidColorBrush) As Style
        Dim m_Style As New Style
        m_Style.TargetType = GetType(XamTextEditor)
        Dim foregroundSetter As New Setter()
        foregroundSetter.Property = System.Windows.Controls.Control.ForegroundProperty
        foregroundSetter.Value = Color
        m_Style.Setters.Add(foregroundSetter)
        Return m_Style
    End Function

    Protected Overridable Function GetAllEditBoxes() As IEnumerable(Of FlarenetEditBox)
        If editBoxCollection Is Nothing Then
            editBoxCollection = GetAllElements(Of FlarenetEditBox)(Me)
        End If
        Return editBoxCollection
    End Function

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        ' Where the view rebinds the DataContext (CalculationOptionsEditor), the edited object is used.
        Dim baseObject = If(TryCast(DataContext, BaseObject), m_Object)
        If baseObject IsNot Nothing Then
            ' A group is registered only if every one of its properties has an edit box: lookup
            ' stops at the first missing box and the count check then drops the group.
            ' SingleOrDefault throws if two boxes share one PropertyName.
            For Each kvp In baseObject.CoupledProperties
                Dim edtList = New List(Of FlarenetEditBox)()
                For Each propName In kvp.Value
                    Dim pName = propName
                    Dim edtBox = GetAllEditBoxes().SingleOrDefault(Function(eb) eb.PropertyName = pName)
                    If edtBox Is Nothing Then
                        Exit For
                    Else
                        edtList.Add(edtBox)
                    End If
                Next
                If kvp.Value.Count = edtList.Count Then
                    coupledEditBoxGroups.Add(kvp.Key, edtList)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Combines results with And rather than AndAlso, so every box is still loaded after one fails;
    ''' results True, False, True give False with all three boxes loaded.
    ''' </summary>
    Public Overridable Function LoadValues(Optional IsOnInit As Boolean = False) As Boolean
        Dim allLoaded As Boolean = True
        For Each edtBox In GetAllEditBoxes()
            allLoaded = allLoaded And edtBox.LoadPropertyValue(IsOnInit)
        Next
        Return allLoaded
    End Function

    ''' <summary>
    ''' Validates all boxes against m_Object, falling back to the DataContext object, and writes
    ''' back dirty boxes only when that produced no message. A non-empty result is prefixed with
    ''' Message_DataInvalid and a line break; an empty string means success.
    ''' </summary>
    Public Overridable Function SaveValues() As String

        Dim errorMessage As String = String.Empty
        errorMessage = ValidateData(If(m_Object, TryCast(DataContext, BaseObject)), GetAllEditBoxes())

        If String.IsNullOrEmpty(errorMessage) Then
            For Each edtBox In GetAllEditBoxes()
                If edtBox.IsDirty Then
                    errorMessage.AppendLine(edtBox.SavePropertyValue())
                End If
            Next
        End If

        Return CStr(IIf(String.IsNullOrEmpty(errorMessage), String.Empty, ResourcesMessage.Message_DataInvalid & vbCrLf & errorMessage))

    End Function

    ''' <summary>
    ''' Handlers are attached on the window itself, so routed ValueChanged and Validating events
    ''' from boxes anywhere inside the form reach it.
    ''' </summary>
    Protected Overrides Sub OnContentRendered(e As EventArgs)
        MyBase.OnContentRendered(e)
        EnableOkButton(EnableOkWhenInit)
        Me.AddHandler(FlarenetEditBox.ValueChangedEvent, New RoutedEventHandler(AddressOf OnFlarenetEditBoxValueChanged))
        Me.AddHandler(FlarenetEditBox.ValidatingEvent, New ValidatingEventHandler(AddressOf OnFlarenetEditBoxValidating))
    End Sub
    ''' <summary>
    ''' Looked up by the element name UltraButtonOK; Nothing if no such element exists or it is not
    ''' a Button. Derived forms can override this to supply a different button.
    ''' </summary>
    Protected Overridable ReadOnly Property OkButton() As Button
        Get
            Return TryCast(FindName("UltraButtonOK"), Button)
        End Get
    End Property

    Private Sub EnableOkButton(status As Boolean)
        If OkButton IsNot Nothing Then
            OkButton.IsEnabled = status
        End If
    End Sub

    ''' <summary>
    ''' An empty name or "*" sets OK directly to status and leaves the invalid list untouched.
    ''' Otherwise True removes the name and False adds it once; the tooltip then lists the remaining
    ''' names. Example: marking A and B invalid, then A valid, leaves the tooltip "Invalid
    ''' properties:" plus B, and OK disabled.
    ''' </summary>
    Protected Sub MarkPropertyAsValid(propertyName As String, Optional status As Boolean = True)
        If String.IsNullOrEmpty(propertyName) OrElse propertyName = "*" Then
            EnableOkButton(status)
            Return
        End If
        If status Then
            If invalidPropertyNames.Contains(propertyName) Then
                invalidPropertyNames.Remove(propertyName)
            End If
        ElseIf Not invalidPropertyNames.Contains(propertyName) Then
            invalidPropertyNames.Add(propertyName)
        End If
        If OkButton IsNot Nothing Then
            Dim msg As String = String.Empty
            If invalidPropertyNames.Count > 0 Then
                msg = "Invalid properties:"
                For Each propertyName In invalidPropertyNames
                    msg &= vbCrLf & propertyName
                Next
                OkButton.ToolTip = msg
            Else
                OkButton.ToolTip = Nothing
            End If
        End If
        EnableOkButton(invalidPropertyNames.Count = 0)
    End Sub

    ''' <summary>
    ''' A change re-enables OK when nothing is invalid, and always when it comes from a Label box;
    ''' the box's italic/normal style is then refreshed.
    ''' </summary>
    Protected Overridable Sub OnFlarenetEditBoxValueChanged(sender As Object, e As RoutedEventArgs)
        Dim edtBox = TryCast(e.Source, FlarenetEditBox)
        If edtBox IsNot Nothing Then
            If invalidPropertyNames.Count = 0 OrElse edtBox.EditorType = Editor.Label Then
                EnableOkButton(True)
            End If
            SetEditBoxFontStyle(edtBox)
        End If
    End Sub

    ''' <summary>
    ''' Shows a box's text, combo, radio and check template parts in italics when the value equals
    ''' its class default from DefaultValue.DefaultValueDictionary, and in normal style otherwise.
    ''' </summary>
    Private Sub SetEditBoxFontStyle(editBox As FlarenetEditBox)

        Dim mTextBox As XamTextEditor = TryCast(editBox.Template.FindName("textBox", editBox), XamTextEditor)
        Dim mComboBox As XamComboEditor = TryCast(editBox.Template.FindName("comboBox", editBox), XamComboEditor)
        Dim mRadioBox As RadioBox = TryCast(editBox.Template.FindName("radioBox", editBox), RadioBox)
        Dim mBox As CheckBox = TryCast(editBox.Template.FindName("checkBox", editBox), CheckBox)

        Dim baseObject = TryCast(Me.DataContext, BaseObject)

        Dim propertyname As String = editBox.PropertyName

        Dim m_simVar As SimVarBase = Nothing
        If baseObject IsNot Nothing Then
            m_simVar = baseObject.PropertyByName(propertyname)
        End If

        If m_simVar IsNot Nothing Then
            If editBox.Value IsNot Nothing Then

                Dim defaultProps = DefaultValue.DefaultValueDictionary
                ' Proceeds only when defaults exist for the SimVar's class; that class's entry is
                ' then indexed by property name directly, so a missing name throws
                ' KeyNotFoundException.
                If defaultProps.TryGetValue(m_simVar.ClassName, New Dictionary(Of String, String)) Then

                    Dim defaultPropValue As String = DefaultValue.DefaultValueDictionary(m_simVar.ClassName)(m_simVar.PropertyName)

                    Dim m_type = m_simVar.GetType

                    ' Numeric SimVars compare as numbers, so a default of "1.0" matches a value of
                    ' 1; all other types compare by string.
                    If m_type.Name = "DoubleSimVar" Or m_type.Name = "IntegerSimVar" Then

                        If IsNumeric(editBox.Value) Then

                            Dim m_doubleValue As Double

                            ' The default is parsed with the invariant culture and only a decimal
                            ' point allowed, so text such as "-5" fails to parse and -32767 is
                            ' compared instead.
                            m_doubleValue = CDbl(IIf(Double.TryParse(defaultPropValue, System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, m_doubleValue), m_doubleValue, -32767))

                            If editBox.Value = m_doubleValue Then
                                mTextBox.FontStyle = FontStyles.Italic
                                mComboBox.FontStyle = FontStyles.Italic
                                mRadioBox.FontStyle = FontStyles.Italic
                                mBox.FontStyle = FontStyles.Italic

                            Else
                                mTextBox.FontStyle = FontStyles.Normal
                                mComboBox.FontStyle = FontStyles.Normal
                                mRadioBox.FontStyle = FontStyles.Normal
                                mBox.FontStyle = FontStyles.Normal

                            End If
                        End If
                    Else
                        If editBox.Value.ToString() = defaultPropValue Then
                            mTextBox.FontStyle = FontStyles.Italic
                            mComboBox.FontStyle = FontStyles.Italic
                            mRadioBox.FontStyle = FontStyles.Italic
                            mBox.FontStyle = FontStyles.Italic


                        Else
                            mTextBox.FontStyle = FontStyles.Normal
                            mComboBox.FontStyle = FontStyles.Normal
                            mRadioBox.FontStyle = FontStyles.Normal
                            mBox.FontStyle = FontStyles.Normal

                        End If

                    End If

                End If

            End If

        End If

    End Sub


    ''' <summary>
    ''' Reports ValidateData's message for the box raising the event; an empty message means valid.
    ''' </summary>
    Protected Overridable Sub OnFlarenetEditBoxValidating(sender As Object, e As ValidatingEventArgs)
        Dim baseObject As BaseObject = If(TryCast(DataContext, BaseObject), m_Object)
        If baseObject IsNot Nothing Then
            Dim editBox As FlarenetEditBox = DirectCast(e.Source, FlarenetEditBox)
            Dim msg As String = ValidateData(baseObject, editBox)
            Dim isValid As Boolean = String.IsNullOrEmpty(msg)
            e.ValidationResult = New ValidationResult(isValid, msg)
        End If
    End Sub

    ''' <summary>
    ''' Clean boxes and boxes without a property name pass unchecked. A box outside every coupled
    ''' group is validated alone, and its property is marked valid or invalid. A box in one or more
    ''' groups has each whole group validated together under the group key; every member box is
    ''' marked with its own output, and only this box's messages are returned.
    ''' </summary>
    Protected Overridable Function ValidateData(baseObject As BaseObject, editBox As FlarenetEditBox) As String
        If Not editBox.IsDirty Then Return String.Empty
        If String.IsNullOrEmpty(editBox.PropertyName) Then Return String.Empty

        Dim coupledEditBoxes = coupledEditBoxGroups.Where(Function(p) p.Value.Contains(editBox))
        If coupledEditBoxes.Count = 0 Then
            If baseObject IsNot Nothing Then
                Dim errorMessage As String = baseObject.Validate(editBox.PropertyName, editBox.Value, 0)
                MarkPropertyAsValid(editBox.PropertyName, String.IsNullOrEmpty(errorMessage))
                Return errorMessage
            End If
            Return Nothing
        End If

        Dim message As String = String.Empty
        For Each kvp In coupledEditBoxes
            Dim outputs = New String(kvp.Value.Count - 1) {}
            Dim inputValues = New Object(kvp.Value.Count - 1) {}
            For index = 0 To kvp.Value.Count - 1
                inputValues(index) = kvp.Value(index).Value
            Next
            ' The Validate result is copied into an array sized to the group, so it must hold at
            ' most one entry per box, in box order.
            baseObject.Validate(kvp.Key, inputValues, 0).CopyTo(outputs, 0)

            ' The key is cleared first and then marked invalid again for any failing box, so a
            ' group that now passes leaves the invalid list.
            MarkPropertyAsValid(kvp.Key, True)
            For index = 0 To kvp.Value.Count - 1
                If Not String.IsNullOrEmpty(outputs(index)) Then
                    MarkPropertyAsValid(kvp.Key, False)
                End If
                kvp.Value(index).MarkWithWarningOrError(outputs(index))
                If kvp.Value(index) Is editBox Then
                    message.AppendLine(outputs(index))
                End If
            Next
        Next
        Return message
    End Function

    ''' <summary>
    ''' Validates each box in turn with the single-box overload and collects their messages.
    ''' </summary>
    Protected Function ValidateData(baseObject As BaseObject, editBoxes As IEnumerable(Of FlarenetEditBox)) As String
        Dim message As String = String.Empty
        For Each edtBox In editBoxes
            message.AppendLine(ValidateData(baseObject, edtBox))
        Next
        Return message
    End Function

    ''' <summary>
    ''' Walks the logical tree depth-first: this level's children of type T come first, then each
    ''' child's subtree in order. Only logical children are visited, so elements created inside
    ''' control templates are not found.
    ''' </summary>
    Private Function GetAllElements(Of T)(target As DependencyObject) As IEnumerable(Of T)
        Dim children = LogicalTreeHelper.GetChildren(target).OfType(Of DependencyObject)().ToArray()
        Dim all = children.OfType(Of T)()
        For Each child In children
            all = all.Concat(GetAllElements(Of T)(child))
        Next
        Return all
    End Function

    ''' <summary>
    ''' Turns an enum's declared members into display text/value pairs, skipping members marked
    ''' NotShownInEditor; a non-enum type raises ArgumentException. The special-name filter drops
    ''' the enum's value__ backing field.
    ''' </summary>
    Friend Shared Function GetEnumMemberPairs(enumType As Type) As IList(Of TextValuePair)
        If Not enumType.IsEnum Then
            Throw New ArgumentException("enumType")
        End If

        Dim pairs As IList(Of TextValuePair) = New List(Of TextValuePair)
        Dim fields = enumType.GetFields()
        For Each info In fields.Where(Function(f) Not f.IsSpecialName)
            If info.GetCustomAttributes(GetType(NotShownInEditorAttribute), False).GetLength(0) <= 0 Then
                Dim pair = New TextValuePair(Common.EnumToString([Enum].Parse(enumType, info.Name)), info.GetValue(Nothing))
                pairs.Add(pair)
            End If
        Next
        Return pairs
    End Function

    ''' <summary>
    ''' Puts "*" into each visible, bound combo, radio, check and label box. Enum-backed combo and
    ''' radio boxes get the enum's members plus a "*" item, found by reflection on m_Object's type,
    ''' so "*" can be shown and selected.
    ''' </summary>
    Protected Overridable Sub InitializeControlsWhenMultipleEdit(editBoxes As IEnumerable(Of FlarenetEditBox))
        For Each editBox In editBoxes
            If editBox.Visibility = Visibility.Visible AndAlso Not String.IsNullOrEmpty(editBox.PropertyName) Then
                If editBox.EditorType = Editor.Combobox OrElse editBox.EditorType = Editor.Radiobox Then
                    Dim propertyInfo = m_Object.GetType().GetProperty(editBox.PropertyName)
                    If propertyInfo IsNot Nothing AndAlso propertyInfo.PropertyType.IsEnum Then
                        Dim items = GetEnumMemberPairs(propertyInfo.PropertyType)
                        items.Add(New TextValuePair("*", "*"))
                        editBox.DataSource = items
                        editBox.DisplayMember = "Text"
                        editBox.ValueMember = "Value"
                    End If
                    editBox.Value = "*"
                ElseIf editBox.EditorType = Editor.CheckBox Then
                    editBox.Value = "*"
                ElseIf editBox.EditorType = Editor.Label Then
                    editBox.Value = "*"
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Points DataContext at the object being saved before writing, and prefixes any errors with
    ''' "Invalid Data:".
    ''' </summary>
    Public Function SaveWhenMultipleEdit(baseClass As BaseObject, editBoxes As IEnumerable(Of FlarenetEditBox)) As String
        Dim errorMessage As String = String.Empty
        Me.DataContext = baseClass
        errorMessage = SaveValidWhenMultipleEdit(baseClass, editBoxes)
        Return CStr(IIf(String.IsNullOrEmpty(errorMessage), errorMessage, "Invalid Data:" & vbCrLf & errorMessage))
    End Function

    ''' <summary>
    ''' Skips boxes that are hidden, unbound, clean, Nothing or still "*", so a field left at "*"
    ''' keeps each object's own value. Messages are joined by line breaks with no leading break.
    ''' </summary>
    Protected Function SaveValidWhenMultipleEdit(baseClass As BaseObject, editBoxes As IEnumerable(Of FlarenetEditBox)) As String
        Dim errorMessage As String = String.Empty
        For Each editBox In editBoxes
            If editBox.Visibility = Visibility.Visible AndAlso Not String.IsNullOrEmpty(editBox.PropertyName) AndAlso editBox.IsDirty AndAlso editBox.Value IsNot Nothing AndAlso Not editBox.Value.Equals("*") Then
                Dim msg As String = editBox.SavePropertyValue()
                If Not String.IsNullOrEmpty(msg) Then
                    errorMessage &= CStr(IIf(String.IsNullOrEmpty(errorMessage), msg, vbCrLf & msg))
                End If
            End If
        Next
        Return errorMessage
    End Function


End Class
