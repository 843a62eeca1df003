' Lets the user view and change number formats for each object type and variable, held in the
' preference's nested format dictionary. Selecting an object rebuilds a display list with one
' entry per variable, using a display name where a lookup exists. The show-format command opens a
' modal editor for the selected entry. An accepted change updates the displayed value at once but
' is only queued as a pending edit. The close command writes the pending edits into the shared
' dictionary, flags any change to Result formats, and raises an event so the view can close the
' window.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports System.Windows.Input

Imports FlarenetFramework
Imports FnetUtilities

Public Class VariableFormatsDialogViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' formatDictionary must be assigned before SelectedObject, because the SelectedObject setter
    ''' calls UpdateVariableFormatList, which reads it. If the dictionary is empty, FirstOrDefault
    ''' gives Nothing, which equals the initial field value, so no list is built.
    ''' </summary>
    Public Sub New(targetWindow As Window, preference As Preference)
        ' Only the reference is kept, so edits applied on close change the preference's own
        ' dictionary.
        formatDictionary = preference.FormatDictionary
        Me.Objects = Me.formatDictionary.Keys.ToList()
        If Me.Objects IsNot Nothing Then
            Me.SelectedObject = Me.Objects.FirstOrDefault()
        End If
        Me.TargetWindow = targetWindow
        Me._EditedVariablesList = New List(Of EditedFormat)
    End Sub

    ''' <summary>
    ''' The outer key is an object type name. The inner dictionary maps each variable name to a
    ''' format string such as "f2" or "e3".
    ''' </summary>
    Private formatDictionary As Dictionary(Of String, Dictionary(Of String, String))

    Private _Objects As IList(Of String)
    Public Property Objects As IList(Of String)
        Get
            Return Me._Objects
        End Get
        Set(value As IList(Of String))
            ' This is a reference comparison, so assigning the same list instance again raises no
            ' notification.
            If value IsNot Me._Objects Then
                Me._Objects = value
                Me.NotifyPropertyChanged("Objects")
            End If
        End Set
    End Property

    Private _IsResultFormatChanged As Boolean
    ''' <summary>
    ''' Set only by OnCloseWindow and never notified, so callers read it after the dialog has
    ''' closed.
    ''' </summary>
    Public Property IsrResultFormatChanged As Boolean
        Get
            Return Me._IsResultFormatChanged
        End Get
        Set(value As Boolean)
            Me._IsResultFormatChanged = value
        End Set
    End Property

    Private _SelectedObject As String
    Public Property SelectedObject As String
        Get
            Return Me._SelectedObject
        End Get
        Set(value As String)
            ' IsNot compares string references, so an equal string held in a different instance
            ' still triggers a rebuild.
            If value IsNot Me._SelectedObject Then
                Me._SelectedObject = value
                Me.UpdateVariableFormatList()
                Me.NotifyPropertyChanged("SelectedObject")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Pending edits, at most one per class and variable pair. They reach formatDictionary only
    ''' when the window is closed through the close command.
    ''' </summary>
    Private _EditedVariablesList As List(Of EditedFormat)

    ''' <summary>
    ''' Entries follow the enumeration order of the selected inner dictionary. Popup relies on this
    ''' to map a list index back to a variable name.
    ''' </summary>
    Private _VariableFormatList As ObservableCollection(Of UpdatableKeyValuePair(Of String, String)) = New ObservableCollection(Of UpdatableKeyValuePair(Of String, String))()
    Public Property VariableFormatList As IList(Of UpdatableKeyValuePair(Of String, String))
        Get
            Return Me._VariableFormatList
        End Get
        Set(value As IList(Of UpdatableKeyValuePair(Of String, String)))
            If value IsNot Me._VariableFormatList Then
                ' DirectCast throws if the assigned list is not an ObservableCollection.
                Me._VariableFormatList = DirectCast(value, ObservableCollection(Of UpdatableKeyValuePair(Of String, String)))
                Me.NotifyPropertyChanged("VariableFormatList")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The UI data elements for the format details of the selected variable.
    ''' </summary>
    Private _SelectedVariableFormatIndex As Integer
    ''' <summary>
    ''' A value of -1 means nothing is selected. Any other value indexes both VariableFormatList and
    ''' the same position in the selected inner dictionary.
    ''' </summary>
    Public Property SelectedVariableFormatIndex As Integer
        Get
            Return Me._SelectedVariableFormatIndex
        End Get
        Set(value As Integer)
            If value <> Me._SelectedVariableFormatIndex Then
                Me._SelectedVariableFormatIndex = value
                Me.NotifyPropertyChanged("SelectedVariableFormatIndex")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The window to be closed.
    ''' </summary>
    Public Property TargetWindow As Windows.Window

    Private _ShowFormatCommand As ICommand
    Public ReadOnly Property ShowFormatCommand As ICommand
        Get
            If Me._ShowFormatCommand Is Nothing Then
                ' Created on first access and reused afterwards, so bindings always get the same
                ' command instance.
                Me._ShowFormatCommand = New RelayCommand(AddressOf Popup)
            End If
            Return Me._ShowFormatCommand
        End Get
    End Property

    ''' <summary>
    ''' Close command.
    ''' </summary>
    Private _CloseCommand As ICommand
    Public ReadOnly Property CloseCommand As ICommand
        Get
            If Me._CloseCommand Is Nothing Then
                Me._CloseCommand = New RelayCommand(AddressOf OnCloseWindow)
            End If
            Return Me._CloseCommand
        End Get
    End Property

    ''' <summary>
    ''' Cancel command.
    ''' </summary>
    Private _CancelCommand As ICommand

    Public Event CloseWindowRequested As CloseWindowRequestedEventHandler
    ''' <summary>
    ''' Raised by OnCloseWindow only after the pending edits have been written back.
    ''' </summary>
    Public Delegate Sub CloseWindowRequestedEventHandler()

    ''' <summary>
    ''' The list is cleared first. If the selected object has no entry in the dictionary, the list
    ''' stays empty and the selected index keeps its previous value.
    ''' </summary>
    Private Sub UpdateVariableFormatList()
        Me.VariableFormatList.Clear()
        If formatDictionary.ContainsKey(SelectedObject) Then
            Dim dic As IDictionary(Of String, String) = GetPropertyDisplayNameDictionary(Me.SelectedObject)
            For Each kvp In formatDictionary(Me.SelectedObject)
                Dim dispName As String
                ' When the type has no display-name lookup, or no entry for this variable, the raw
                ' variable name is shown instead.
                If (dic IsNot Nothing) AndAlso (dic.Keys.Contains(kvp.Key)) Then
                    dispName = dic.Item(kvp.Key)
                Else
                    dispName = kvp.Key
                End If
                Me.VariableFormatList.Add(New UpdatableKeyValuePair(Of String, String)(dispName, kvp.Value))
            Next
            ' For example, three variables select index 0, and an object with an empty inner
            ' dictionary gives -1.
            If Me.VariableFormatList.Count > 0 Then
                Me.SelectedVariableFormatIndex = 0
            Else
                Me.SelectedVariableFormatIndex = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches the name against each type's short name, so "Pipe" returns Pipe's lookup. Any
    ''' unlisted name returns Nothing, and callers fall back to raw names.
    ''' </summary>
    Private Function GetPropertyDisplayNameDictionary(name As String) As IDictionary(Of String, String)

        'try to specify the dictionary with a switch alternative because If.. il yao
        Select Case name
            Case GetType(FlarenetFramework.Component).Name
                Return FlarenetFramework.Component.PropertyDisplayNameDictionaryOne()
            Case GetType(Connector).Name
                Return Connector.PropertyDisplayNameDictionaryOne()
            Case GetType(ControlValve).Name
                Return ControlValve.PropertyDisplayNameDictionaryOne()
            Case GetType(DpCurve).Name
                Return DpCurve.PropertyDisplayNameDictionaryOne()
            Case GetType(DpCurvePt).Name
                Return DpCurvePt.PropertyDisplayNameDictionaryOne()
            Case GetType(Fitting).Name
                Return Fitting.PropertyDisplayNameDictionaryOne()
            Case GetType(FlareTip).Name
                Return FlareTip.PropertyDisplayNameDictionaryOne()
            Case GetType(FlowBleed).Name
                Return FlowBleed.PropertyDisplayNameDictionaryOne()
            Case GetType(HorizontalSeparator).Name
                Return HorizontalSeparator.PropertyDisplayNameDictionaryOne()
            Case GetType(OrificePlate).Name
                Return OrificePlate.PropertyDisplayNameDictionaryOne()
            Case GetType(Phase).Name
                Return Phase.PropertyDisplayNameDictionaryOne()
            Case GetType(Pipe).Name
                Return Pipe.PropertyDisplayNameDictionaryOne()
            Case GetType(ReliefValve).Name
                Return ReliefValve.PropertyDisplayNameDictionaryOne()
            Case GetType(Result).Name
                Return Result.PropertyDisplayNameDictionaryOne()
            Case GetType(Scenario).Name
                Return Scenario.PropertyDisplayNameDictionaryOne()
            Case GetType(SourceData).Name
                Return SourceData.PropertyDisplayNameDictionaryOne()
            Case GetType(Tee).Name
                Return Tee.PropertyDisplayNameDictionaryOne()
            Case GetType(VerticalSeparator).Name
                Return VerticalSeparator.PropertyDisplayNameDictionaryOne()
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' With no valid selection, the editor opens with the defaults False and 0. ShowDialog blocks
    ''' until the editor's view model asks it to close.
    ''' </summary>
    Private Sub Popup(obj As Object)
        Dim editor As FormatEditor = New FormatEditor()
        Dim isFixedPoint As Boolean
        Dim digits As Integer
        If ((Me.SelectedVariableFormatIndex <> -1) AndAlso (Me.SelectedVariableFormatIndex < Me.VariableFormatList.Count)) Then
            GetFormatInfo(Me.VariableFormatList.Item(Me.SelectedVariableFormatIndex).Value, isFixedPoint, digits)
        End If
        Dim formatEditorVM As FormatEditorViewModel = New FormatEditorViewModel(isFixedPoint, digits)
        AddHandler formatEditorVM.CloseWindowRequested, AddressOf editor.Close
        editor.DataContext = formatEditorVM
        editor.ShowInTaskbar = False
        editor.Owner = Me.TargetWindow
        editor.WindowStartupLocation = WindowStartupLocation.CenterOwner
        editor.ShowDialog()
        ' Only a true Result with a valid selection is applied. The index is checked again because
        ' the list may have changed since the editor opened.
        If formatEditorVM.Result AndAlso (Me.SelectedVariableFormatIndex <> -1) AndAlso (Me.SelectedVariableFormatIndex < Me.VariableFormatList.Count) Then
            Dim updatedFormat As String = GetUpdatedFormat(formatEditorVM.IsFixedPoint, formatEditorVM.Digits)
            Me.VariableFormatList.Item(Me.SelectedVariableFormatIndex).Value = updatedFormat

            ' ElementAt assumes the inner dictionary still enumerates in the same order used when
            ' VariableFormatList was built.
            Dim _dic = Me.formatDictionary(Me.SelectedObject)
            Dim _name As String = _dic.Keys.ElementAt(Me.SelectedVariableFormatIndex)
            Dim _val = _dic(_name)
            Dim selectedClass As String = Me.SelectedObject
            ' Any earlier pending edit for this variable is dropped before a new one is
            ' considered. For example, if "f2" is changed to "e3" and then back to "f2", no
            ' pending edit remains.
            Me._EditedVariablesList.RemoveAll(Function(ef) ef.ClassName = selectedClass AndAlso ef.VariableName = _name)
            ' The new format is compared with the value still stored in the dictionary. An edit
            ' that matches it leaves nothing to apply.
            If _val <> updatedFormat Then
                Me._EditedVariablesList.Add(New EditedFormat(Me.SelectedObject, _name, updatedFormat))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Each pending edit overwrites the stored format. Any edit whose class is Result also sets
    ''' IsrResultFormatChanged.
    ''' </summary>
    Private Sub OnCloseWindow()
        For Each re In Me._EditedVariablesList
            formatDictionary.Item(re.ClassName).Item(re.VariableName) = re.Format
            ' シミュレーション結果が変更された場合
            If re.ClassName = GetType(Result).Name Then
                Me.IsrResultFormatChanged = True
            End If
        Next
        RaiseEvent CloseWindowRequested()
    End Sub

    ''' <summary>
    ''' Only the first two characters are read. "f3" gives fixed point with 3 digits, "x5" gives
    ''' False with 5 digits, and "e12" gives 1 digit. A null or empty format leaves both outputs
    ''' unchanged.
    ''' </summary>
    Private Sub GetFormatInfo(format As String, ByRef isFixedPoint As Boolean, ByRef digits As Integer)
        If (Not String.IsNullOrEmpty(format)) Then
            Dim formatStr As String = format.Substring(0, 1)
            If formatStr = "f" Then
                isFixedPoint = True
            Else
                isFixedPoint = False
            End If
            If format.Length >= 2 Then
                ' If the second character is not a digit, TryParse sets digits to 0.
                Integer.TryParse(format.Substring(1, 1), NumberStyles.Any, CultureInfo.InvariantCulture, digits)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the letter-plus-count form that GetFormatInfo reads. For example, True and 4 give
    ''' "f4", and False and 2 give "e2".
    ''' </summary>
    Private Function GetUpdatedFormat(isFixedPoint As Boolean, digits As Integer) As String
        Dim formatString As String
        If isFixedPoint Then
            formatString = "f"
        Else
            formatString = "e"
        End If
        Return String.Format(CultureInfo.InvariantCulture, "{0}{1}", formatString, digits)
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(propertyName As String)
        ' Copying the handler to a local means a subscriber removed between the check and the call
        ' cannot cause a null invocation.
        Dim handler As PropertyChangedEventHandler = Me.PropertyChangedEvent
        If handler IsNot Nothing Then
            handler(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    ''' <summary>
    ''' Records one pending change, naming the object type, the variable and the new format string.
    ''' </summary>
    Private Class EditedFormat
        Public Sub New(className As String, variableName As String, format As String)
            _ClassName = className
            _VariableName = variableName
            _Format = format
        End Sub

        Private _ClassName As String
        Public Property ClassName As String
            Get
                Return _ClassName
            End Get
            Set(value As String)
                _ClassName = value
            End Set
        End Property

        Private _Format As String
        Public Property Format As String
            Get
                Return _Format
            End Get
            Set(value As String)
                _Format = value
            End Set
        End Property

        Private _VariableName As String
        Public Property VariableName As String
            Get
                Return _VariableName
            End Get
            Set(value As String)
                _VariableName = value
            End Set
        End Property
    End Class
End Class
