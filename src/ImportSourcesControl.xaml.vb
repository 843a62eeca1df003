' Lets the user give each import source row a name and a valve type in a grid, pick scenarios,
' save or load an import set as XML, and confirm with OK. BindGrid must run once the grid has a
' field layout; it builds the combo editors for the name column (field 1) and the type column
' (field 2) and locks the other columns. EditModeEnded works out the name and type for the edited
' row and passes them, with the row index, to importSources.ChangeSourceAndType. CellActivated
' stores the cell's prior value in prevName, and EditModeEnded compares against it. LabelUpdate
' uses ExtensionMethods to repaint the progress label while the UI thread stays busy.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports FlarenetFramework
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Editors
Imports System.Globalization
Imports System.IO
Imports FnetResources
Imports System.Windows.Input
Imports System.Windows.Shapes


Partial Public Class ImportSourcesControl

#Region "Private Variables"

    ''' <summary>
    ''' Shared model behind the grid, the dialogs and the scenario list; it must be set before
    ''' BindGrid, any edit or either file dialog is used.
    ''' </summary>
    Public importSources As FlarenetFramework.ImportSourcesBase
    ''' <summary>
    ''' Name held by a cell when it was activated, so re-entering the same existing name still
    ''' passes the uniqueness check.
    ''' </summary>
    Dim prevName As String = String.Empty

    ''' <summary>
    ''' Starts True and only the OK click clears it, so every other way of closing reads as a
    ''' cancel.
    ''' </summary>
    Private m_closeFromCancel As Boolean = True

#End Region

#Region "Linkers"
    Public Event OKClickEvent(sender As Object, e As EventArgs)
#End Region

#Region "Fields"

    Friend ReadOnly Property CloseFromCancel() As Boolean
        Get
            Return m_closeFromCancel
        End Get
    End Property

#End Region

#Region "OK Button Click"

    Private Sub UltraButtonOK_Click(sender As Object, e As EventArgs) Handles UltraButtonOK.Click
        ' Cleared before raising the event so handlers that read CloseFromCancel already see
        ' False.
        Me.m_closeFromCancel = False
        RaiseEvent OKClickEvent(sender, e)
    End Sub

#End Region

#Region "XamDataGrid Edit"

    Private Sub XamDataGrid1_EditModeEnded(sender As Object, e As EditModeEndedEventArgs) Handles UltraGrid1.EditModeEnded

        Dim fieldIndex As Integer = e.Cell.Field.Index
        Dim recordIndex As Integer = e.Cell.Record.Index()
        Dim srcName As String = String.Empty
        Dim srcType As Integer

        Dim datarecord As DataRecord = CType(Me.UltraGrid1.Records(recordIndex), DataRecord)

        ' Takes the name list from the first setter of field 1's editor style, which BindGrid adds
        ' first; reordering those setters breaks this cast.
        Dim cProvider As ComboBoxItemsProvider = CType(Me.UltraGrid1.FieldLayouts(0).Fields(1).Settings.EditorStyle.Setters(0), Setter).Value
        Dim cNewProvider As New ComboBoxItemsProvider

        Dim isEditable As Boolean = True
        Dim style As Style = New Style(GetType(XamComboEditor))
        Dim item As ComboBoxDataItem

        ' Same fixed type list as BindGrid: value 0 is ControlValve, 1 is ReliefValve.
        item = New ComboBoxDataItem(0, "ControlValve")
        cNewProvider.Items.Add(item)
        item = New ComboBoxDataItem(1, "ReliefValve")
        cNewProvider.Items.Add(item)

        Dim allSources As Dictionary(Of String, Integer) = Me.importSources.GetAllSourceNames()

        If fieldIndex = 1 Then

            ' A case-insensitive match to a known source fixes the type from the dictionary and
            ' locks the type editor, e.g. typing "psv1" against key "PSV1" mapped to 1 sets the
            ' type cell to "1"; a new name leaves the type editable.
            For Each cItem As ComboBoxDataItem In cProvider.Items
                If String.Compare(cItem.DisplayText, e.Editor.Text, True) = 0 Then
                    isEditable = False
                    If allSources(cItem.DisplayText) = 1 Then
                        datarecord.Cells(fieldIndex + 1).Value = "1"
                    Else
                        datarecord.Cells(fieldIndex + 1).Value = "0"
                    End If
                    Exit For
                End If
            Next


            ' The type cell's style is rebuilt on each name edit, so its enabled state follows the
            ' latest name.
            style.Setters.Add(New Setter(XamComboEditor.ItemsProviderProperty, cNewProvider))
            style.Setters.Add(New Setter(XamComboEditor.IsEnabledProperty, isEditable))
            datarecord.Cells(fieldIndex + 1).EditorStyle = style

            srcName = e.Editor.Text
            ' The "1" or "0" text written above is converted to Integer here.
            srcType = datarecord.Cells(fieldIndex + 1).Value

            ' Clears a name already used elsewhere unless it equals prevName (case-sensitive),
            ' e.g. prevName "A" and typed "B" in use gives empty, typed "A" is kept.
            If (Not Me.importSources.IsUniqueSource(srcName) And String.Compare(Me.prevName, srcName) <> 0) Then
                datarecord.Cells(fieldIndex).Value = String.Empty
                srcName = String.Empty
            End If


        ElseIf fieldIndex = 2 Then
            ' An empty name cell holds DBNull, which is mapped to an empty string.
            If Not datarecord.Cells(fieldIndex - 1).Value Is DBNull.Value Then
                srcName = datarecord.Cells(fieldIndex - 1).Value
            Else
                srcName = String.Empty
            End If
            srcType = e.Editor.Value
        End If

        ' Edits in any other column reach here with an empty name and type 0.
        Me.importSources.ChangeSourceAndType(srcName, srcType, recordIndex)
    End Sub

    Private Sub UltraButtonSave_Click(sender As Object, e As EventArgs) Handles UltraButtonSave.Click
        Me.SaveImportSet()
    End Sub

    Private Sub UltraButtonLoad_Click(sender As Object, e As EventArgs) Handles UltraButtonLoad.Click
        Me.LoadImportSet()
    End Sub

    Public Sub BindGrid()
        ' With no field layout yet there are no columns to style.
        If UltraGrid1.FieldLayouts.Count <= 0 Then
            Return
        End If

        Dim items As ComboBoxItemsProvider = New ComboBoxItemsProvider()
        Dim item As ComboBoxDataItem
        Dim style As Style
        Dim setterItemsProvider, setterIsEditable As Setter

        For Each srcType As KeyValuePair(Of String, Integer) In Me.importSources.GetAllSourceNames()
            ' Value and display text are both the source name, so the name cell stores the plain
            ' text.
            item = New ComboBoxDataItem(srcType.Key, srcType.Key)
            items.Items.Add(item)
        Next

        style = New Style(GetType(XamComboEditor))
        setterItemsProvider = New Setter(XamComboEditor.ItemsProviderProperty, items)
        ' Editable combo lets the user type a name not in the list.
        setterIsEditable = New Setter(XamComboEditor.IsEditableProperty, True)
        style.Setters.Add(setterItemsProvider)
        style.Setters.Add(setterIsEditable)

        UltraGrid1.FieldLayouts(0).Fields(1).Settings.EditorStyle = style

        items = New ComboBoxItemsProvider()

        item = New ComboBoxDataItem(0, "ControlValve")
        items.Items.Add(item)
        item = New ComboBoxDataItem(1, "ReliefValve")
        items.Items.Add(item)
        style = New Style(GetType(XamComboEditor))
        setterItemsProvider = New Setter(XamComboEditor.ItemsProviderProperty, items)
        style.Setters.Add(setterItemsProvider)
        UltraGrid1.FieldLayouts(0).Fields(2).Settings.EditorStyle = style
        ' Keeps the first column pinned at the left while scrolling.
        UltraGrid1.FieldLayouts(0).Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge


        ' Every column but name and type is read-only, and all except the first are right-aligned.
        For Each fl As Field In UltraGrid1.FieldLayouts(0).Fields
            If fl.Index <> 1 AndAlso fl.Index <> 2 Then
                fl.Settings.AllowEdit = False
                If (fl.Index <> 0) Then
                    Dim columnValueStyle As New Style()
                    columnValueStyle.TargetType = GetType(XamTextEditor)
                    setterItemsProvider = New Setter(XamTextEditor.HorizontalContentAlignmentProperty, HorizontalAlignment.Right)
                    columnValueStyle.Setters.Add(setterItemsProvider)
                    setterItemsProvider = New Setter(XamTextEditor.TextAlignmentProperty, TextAlignment.Right)
                    columnValueStyle.Setters.Add(setterItemsProvider)
                    fl.Settings.EditorStyle = columnValueStyle
                End If
            End If
        Next

    End Sub

    Public Sub SetScenariosSelected()
        ' Appends to ScenarioSelected without clearing it first.
        For Each scenario As Scenario In UltraListViewScenarios.SelectedItems
            importSources.ScenarioSelected.Add(scenario)
        Next
    End Sub

    Private Sub SaveImportSet()
        Dim filter As String = String.Format(CultureInfo.InvariantCulture, "Import Set Files (*.xml)|*.xml")
        Dim title As String = FnetResources.Resources.ImportSource_FileNameForImportSet
        ' The two-argument overload shows a save dialog.
        Dim fileName As String = GetFileName(title, filter)
        If (Not String.IsNullOrEmpty(fileName)) Then
            Me.importSources.CreateXML(fileName, String.Empty)
        End If
    End Sub

    Private Sub LoadImportSet()
        Dim filter As String = String.Format(CultureInfo.InvariantCulture, "Import Set Files (*.xml)|*.xml")
        Dim title As String = FnetResources.Resources.ImportSource_FileNameForImportSet
        ' The three-argument overload with True shows an open dialog that requires an existing
        ' file.
        Dim fileName As String = GetFileName(title, filter, True)
        If (Not String.IsNullOrEmpty(fileName)) Then
            ' A False result means the file could not be read as an import set, so the user is
            ' warned.
            If (Not Me.importSources.AnalyzeXML(fileName)) Then
                MessageBox.Show(ResourcesMessage.Message_ImportHysys_InvalidFileFormat, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Open dialog starting in the folder of the model file.
    ''' </summary>
    Public Function GetFileName(ByVal strTitle As String, ByVal strFilter As String, ByVal bCheckFileExists As Boolean) As String
        Dim dlgOpen As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        dlgOpen.Title = strTitle
        dlgOpen.InitialDirectory = IO.Path.GetDirectoryName(Me.importSources.ModelFileName)
        dlgOpen.Filter = strFilter
        dlgOpen.RestoreDirectory = False
        dlgOpen.CheckFileExists = bCheckFileExists

        ' The DialogResult is converted to Boolean, which is True for any nonzero result, Cancel
        ' included; the FileName check is what yields an empty string when nothing was chosen.
        If dlgOpen.ShowDialog() Then
            If (Not String.IsNullOrEmpty(dlgOpen.FileName)) Then
                GetFileName = dlgOpen.FileName
            Else
                GetFileName = String.Empty
            End If
        Else
            GetFileName = String.Empty
        End If
    End Function


    ''' <summary>
    ''' Save dialog starting in the process's current directory.
    ''' </summary>
    Public Function GetFileName(ByVal strTitle As String, ByVal strFilter As String) As String
        Dim dlgOpen As System.Windows.Forms.SaveFileDialog = New System.Windows.Forms.SaveFileDialog()
        dlgOpen.Title = strTitle
        dlgOpen.InitialDirectory = Environment.CurrentDirectory
        dlgOpen.Filter = strFilter
        dlgOpen.RestoreDirectory = False

        If dlgOpen.ShowDialog() Then
            If (Not String.IsNullOrEmpty(dlgOpen.FileName)) Then
                GetFileName = dlgOpen.FileName
            Else
                GetFileName = String.Empty
            End If
        Else
            GetFileName = String.Empty
        End If
    End Function

#End Region

#Region "Label Update"

    ''' <summary>
    ''' Sets the label, forces a repaint, then blocks the calling thread for 50 ms so the text stays
    ''' visible.
    ''' </summary>
    Public Sub LabelUpdate(ByVal value As String)
        Me.UltraLabelProgress.Content = value
        ExtensionMethods.Refresh(Me.UltraLabelProgress)
        Thread.Sleep(50)
    End Sub

    Public Sub EnableSaveAndLoad(ByVal status As Boolean)
        Me.UltraButtonSave.IsEnabled = status
        Me.UltraButtonLoad.IsEnabled = status
    End Sub

    Public Sub EnableOK(ByVal status As Boolean)
        Me.UltraButtonOK.IsEnabled = status
    End Sub

#End Region

    Public Sub PopulateListViewScenarios()
        ' Fills the list only when an application instance and a current case exist; repeated
        ' calls add the scenarios again.
        If (Not FlarenetApplication.Instance Is Nothing) Then
            If (Not FlarenetApplication.Instance.CurrentCase Is Nothing) Then
                For Each scenario As Scenario In FlarenetApplication.Instance.GetScenarios()
                    Me.UltraListViewScenarios.Items.Add(scenario)
                Next
                If (Me.UltraListViewScenarios.Items.Count > 0) Then
                    ' Selects the first scenario by default.
                    Me.UltraListViewScenarios.SelectedIndex = 0
                End If
            End If
        End If
    End Sub


    Private Sub UltraGrid1_CellActivated(sender As Object, e As CellActivatedEventArgs)

        ' FromCell can return Nothing when the cell has no presenter, and then prevName is left as
        ' it was.
        Dim valuePresenter = CellValuePresenter.FromCell(e.Cell)
        If (Not valuePresenter Is Nothing) Then
            If TypeOf (valuePresenter.Editor.Value) Is DBNull Then
                prevName = String.Empty
            Else
                prevName = valuePresenter.Editor.Value
            End If
        End If

    End Sub

End Class

''' <summary>
''' Provides useful helper methods for use with WPF. 
''' </summary>
Friend Class ExtensionMethods
    ''' <summary>
    ''' No-op delegate used only to pump the dispatcher queue.
    ''' </summary>
    Private Delegate Sub EmptyFunDele()
    Private Shared EmptyDelegate As New EmptyFunDele(AddressOf EmptyFun)

    Public Shared Sub EmptyFun()
    End Sub

    ''' <summary>
    ''' Forces WPF to redraw the specified element. 
    ''' </summary>
    ''' <remarks>Should be used sparingly, if at all</remarks>
    Public Shared Sub Refresh(ByVal Element As UIElement)
        ' Invoke runs synchronously at Background priority, below Render, so pending layout and
        ' rendering are processed before the no-op runs and the call returns.
        Element.Dispatcher.Invoke(EmptyDelegate, DispatcherPriority.Background, Nothing)
    End Sub
End Class
