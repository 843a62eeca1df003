' Loads relief valve data from a simulator case file into an import engine held in ImportSources.
' It shows each simulator valve in a grid, where the user maps the valve to a Flare source name
' and picks a simulator scenario for each Flarenet scenario in the list. Control runs from Browse
' to Load file, where the factory swaps the engine, events are re-hooked, the case is loaded and
' the grid rebuilt. Grid edits, menus and auto-map rules then write through SetPSVMap, always
' keyed by the selected scenario's text. The OK path closes with DialogResult True, and
' ImportSourceData or ImportCancel then extract or discard the data. Two counters,
' flareScenChanged and importSetChanged, decide when edits need confirming and when closing asks
' to save the import set.
Imports System.Runtime.InteropServices
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports System.Collections.ObjectModel
Imports Infragistics.Windows
Imports System.Windows.Controls
Imports Infragistics.Windows.Editors
Imports System.Xaml
Imports System.IO
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors.Events
Imports Infragistics.Windows.DataPresenter.Events
Imports FlarenetFramework.Exceptions
Imports AspenTech.Visualisation.CommonShell.Wpf
Imports System.Globalization
Imports FnetResources
Imports System.ComponentModel
Imports System.Windows
Imports System.Threading
Imports System.Windows.Input

''' <summary>
''' Interaction logic for Import Simulator Relief Valve Wizard
''' </summary>
Public Class ImportSimulatorReliefValve
  Inherits ImportSourcesBase
  Implements INotifyPropertyChanged

#Region "variables"
  ''' <summary>
  ''' Editor value of the cell most recently activated in the grid, written by
  ''' UltraGrid1_CellActivated; a DBNull cell stores an empty string.
  ''' </summary>
  Private prevName As String = String.Empty
  ''' <summary>
  ''' Counts scenario selection changes since the last successful load; LoadFile resets it to 0.
  ''' Only values above 1 make Flare name edits ask for confirmation, so after a load the user must
  ''' change the selection twice (0, 1, 2) before edits prompt.
  ''' </summary>
  Private flareScenChanged As Integer = 0
  ''' <summary>
  ''' Stays True unless OK was clicked; the Closing handler turns it into DialogResult False or
  ''' True.
  ''' </summary>
  Private closeFromCancel As Boolean = True
  ''' <summary>
  ''' Set by every grid edit and by updated auto-map rules, cleared after Save or Load; while True,
  ''' closing the window offers to save the import set.
  ''' </summary>
  Private importSetChanged As Boolean = False
  ''' <summary>
  ''' Scenarios this dialog created in the current case, kept so ClearAddedFntScenarios can remove
  ''' them again when the import is cancelled.
  ''' </summary>
  Private addedFntScens As List(Of FlarenetFramework.Scenario) = New List(Of FlarenetFramework.Scenario)
  'The function of this delegate object is to provide a servie for adding a scenario instance to the flare application base on passed in string .
  Private AddImportSetScenDelegate As AddImportSetScenario = Sub(a) Call AddScenarioFromImportSet(a)

  Private SimCaseFile As ImportPSVFactory
  ''' <summary>
  ''' Backing fields for the two header menu properties; their setters raise PropertyChanged so
  ''' bound menu items follow them.
  ''' </summary>
  Private _headerRenameEnable As Boolean
  Private _headerIgnoreConflictEnable As Boolean

#End Region

#Region "Constructor"
  ''' <summary>
  ''' Constructor
  ''' </summary>
  Public Sub New()
    InitializeComponent()
  End Sub

  ''' <summary>
  ''' Initialize the instance of subclass type of import source class with its necessary delegate object.
  ''' </summary>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
    ' ImportSources starts as an ImportHysysPSV that holds the scenario delegate, so events can be
    ' hooked and the grid built before any file is chosen; LoadFile later replaces it with the
    ' engine for the chosen file.
    MyBase.OnInitialized(e)
    'Initialize the instance of subclass type of import source class with its necessary delegate object.
    ImportSources = New ImportHysysPSV(AddImportSetScenDelegate)

    ' This order matters: ReInitializeComponents hooks ImportSources' events and builds the grid
    ' from its ConstructTable, so ImportSources must already be assigned.
    ReInitializeComponents()
    'Re-initialize Component Index Visibility
    ReInitializeCompIndexVisibility()
    ' Fills the scenario list last; its selected item's text is the scenario key for every later
    ' mapping call.
    PopulateListViewScenarios()
  End Sub

#End Region

#Region "Methods"

  ''' <summary>
  ''' Re-initialize Components
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub ReInitializeComponents()

    'hook into public events
    AddHandler ImportSources.ProgressEvent, AddressOf LabelUpdate
    ' Engine events are relayed to base-class handlers for diagrams, status and unknown
    ' components. This method runs again after each file load, so the handlers attach to whichever
    ' engine instance ImportSources then holds.
    AddHandler ImportSources.AddUOToPFD, AddressOf AddUOToPFDImport
    AddHandler ImportSources.DeleteUOFromPFD, AddressOf DeleteUOFromPFDImported
    AddHandler ImportSources.UpdateStatus, AddressOf RaiseUpdateStatusEvent
    AddHandler ImportSources.UnrecognizedPureComponent, AddressOf RaiseUnrecognizedPureComponentEvent

    ' The path box is read-only for the user, so the file path can only come from the Browse
    ' dialog.
    UltraTextEditorBrowse.IsEnabled = False

    ' All data buttons stay disabled until RefreshGrid finds source buffer data; Load file is
    ' enabled only after a file is browsed.
    UltraButtonSave.IsEnabled = False
    UltraButtonLoad.IsEnabled = False
    UltraButtonOK.IsEnabled = False
    UltraButtonLoadFile.IsEnabled = False
    UltraButtonAutoMapRules.IsEnabled = False
    InitializeGrid()

  End Sub

  ''' <summary>
  ''' Re-initialize Component Index Visibility
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub ReInitializeCompIndexVisibility()

    'Component index only appears when HYSYS is selected
    UltraLabelComponent.Visibility = Visibility.Hidden
    ' Both component controls are hidden first and shown again only when the path in the text box
    ' is classified as SimulatorType.Hysys. At start-up the box is empty, so they stay hidden
    ' until such a file is browsed.
    UltraComboEditorComponent.Visibility = Visibility.Hidden

    If ImportPSVFactory.TypeBySimCase(UltraTextEditorBrowse.Text) = ImportPSVFactory.SimulatorType.Hysys Then
      UltraLabelComponent.Visibility = Visibility.Visible
      UltraComboEditorComponent.Visibility = Visibility.Visible
    End If
  End Sub

  Private Sub UltraButtonBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonBrowse.Click
    ' The filter covers every simulator extension; which engine is used is decided later by
    ' ImportPSVFactory.TypeBySimCase from the chosen path.
    Dim strFilter As String = String.Format(CultureInfo.InvariantCulture, "Simulator Files(*.hsc;*.hscz;*.bkp;*.apw;*.apwz)|*.hsc;*.hscz;*.bkp;*.apw;*.apwz")
    Dim strTitle As String = FnetResources.Resources.ImportPSV_SimulatorFileForSourceData
    ' True makes the dialog refuse a file that does not exist.
    Dim strSimCaseFile As String = GetFileName(strTitle, strFilter, True)
    If Not String.IsNullOrEmpty(strSimCaseFile) Then
      UltraTextEditorBrowse.Text = strSimCaseFile
      ' A new file discards rows and engine data of the previous one, and Save, Load and AutoMap
      ' stay off until Load file reads the new case.
      ClearTableRows()
      ImportSources.Clear()
      UltraButtonLoadFile.IsEnabled = True

      UltraButtonSave.IsEnabled = False
      UltraButtonLoad.IsEnabled = False
      UltraButtonAutoMapRules.IsEnabled = False
    End If
    'Re-initialize Component Index Visibility
    ReInitializeCompIndexVisibility()
  End Sub

  ''' <summary>
  ''' Clear all items and set grid data source to a table of required columns
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub InitializeGrid()
    ' The data source is set to Nothing and the layouts cleared before the new table is bound, so
    ' the grid builds its fields from that table's columns. In the shown code, field 0 is the
    ' simulator valve name, 1 the Flare source name, 3 the simulator scenario and 4 to 6 flow,
    ' pressure and temperature.
    UltraGrid1.DataSource = Nothing
    UltraGrid1.FieldLayouts.Clear()
    UltraGrid1.DataSource = ImportSources.ConstructTable(0).DefaultView
    UltraGrid1.FieldLayoutSettings.AllowDelete = False
    ' BindGrid does nothing until the grid has a field layout; True asks it to auto-match
    ' simulator names with Flare source names.
    BindGrid(True)

  End Sub

  Public Sub PopulateListViewScenarios()
    ' Nothing is added without an application instance and a current case. Items are appended
    ' without clearing, and the current scenario is selected only when at least one exists.
    If Not (FlarenetApplication.Instance Is Nothing) AndAlso Not (FlarenetApplication.Instance.CurrentCase Is Nothing) Then
      For Each s As Scenario In FlarenetApplication.Instance.GetScenarios
        UltraListViewScenarios.Items.Add(s)
      Next
      If UltraListViewScenarios.Items.Count > 0 Then
        UltraListViewScenarios.SelectedItem = FlarenetApplication.Instance.CurrentCase.CurrentScenario
      End If
    End If
  End Sub

  ''' <summary>
  ''' Loads in PSV data from the simulator case, and displays the names in the table
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub UltraButtonLoadFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonLoadFile.Click

    ' Before the engine is swapped, the registry must contain the class key for the simulator type
    ' of the chosen file. A missing key, or a path of neither type, shows an error and leaves the
    ' current engine untouched.
    ClearTableRows()
    If ImportPSVFactory.TypeBySimCase(UltraTextEditorBrowse.Text) = ImportPSVFactory.SimulatorType.Hysys Then
      Using hysysKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("HYSYS.Application")
        If hysysKey Is Nothing Then
          MessageBox.Show(FnetResources.Resources.HysysNotInstalled, "Flare System Analyzer V12", MessageBoxButton.OK, MessageBoxImage.Error)
          Return
        End If
      End Using
    ElseIf ImportPSVFactory.TypeBySimCase(UltraTextEditorBrowse.Text) = ImportPSVFactory.SimulatorType.Aplus Then
      Using aplusKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Apwn.Document")
        If aplusKey Is Nothing Then
          MessageBox.Show(FnetResources.Resources.AplusNotInstalled, "Flare System Analyzer V12", MessageBoxButton.OK, MessageBoxImage.Error)
          Return
        End If
      End Using
    Else
      MessageBox.Show(FnetResources.Resources.InvalidPSVFormat, "Flare System Analyzer V12", MessageBoxButton.OK, MessageBoxImage.Error)
      Return
    End If

    Dim strSimCaseFile As String = UltraTextEditorBrowse.Text
    ' The factory builds the engine that matches the file and passes it the scenario delegate; the
    ' next two calls must follow so the new engine gets the event handlers, the grid, the path and
    ' the component index.
    ImportPSVFactory.GetIImportPSV(strSimCaseFile, ImportSources, AddImportSetScenDelegate)
    'Re-initialize components again after change the reference of ImportSources.
    ReInitializeComponents()

    'Set all the relevant data to ImportSources
    SetInitialValues()

    ' Only a successful load resets the scenario change counter and reads the grid. The Load file
    ' button is off while RefreshGrid runs and is turned back on afterwards.
    If LoadPSVData() Then
      flareScenChanged = 0
      UltraButtonLoadFile.IsEnabled = False
      RefreshGrid()

      UltraButtonLoadFile.IsEnabled = True
    End If
  End Sub

  ''' <summary>
  ''' Handler for ProgressEvent; each message is written to the label and redrawn, then blocks the
  ''' calling thread for 50 ms.
  ''' </summary>
  Public Sub LabelUpdate(ByVal value As String)
    UltraLabelProgress.Content = value
    UltraLabelProgress.Refresh()
    System.Threading.Thread.Sleep(50)
  End Sub

  Private Sub ClearTableRows()
    If UltraGrid1.DataSource IsNot Nothing Then
      ' Rows are removed from the DataTable behind the view, so the grid keeps its columns and
      ' layout.
      CType(UltraGrid1.DataSource, DataView).Table.Rows.Clear()
    End If
  End Sub

  ''' <summary>
  ''' With hasSourceObject False nothing is read, but the label and cursor are still reset.
  ''' </summary>
  Private Sub RefreshGrid(Optional ByVal hasSourceObject As Boolean = True)
    Try
      Me.Cursor = Cursors.AppStarting
      ' RefreshMapping runs only after ReadData succeeds and passes True, so BindGrid auto-matches
      ' names on this first read. Each data button is enabled only when the engine holds source
      ' buffer data.
      If hasSourceObject AndAlso ImportSources.ReadData() Then
        RefreshMapping(UltraListViewScenarios.SelectedItem.ToString(), True)
        UltraButtonSave.IsEnabled = ImportSources.HasSourceBufferData()
        UltraButtonLoad.IsEnabled = ImportSources.HasSourceBufferData()
        UltraButtonOK.IsEnabled = ImportSources.HasSourceBufferData()
        UltraButtonAutoMapRules.IsEnabled = ImportSources.HasSourceBufferData()
      End If
    Catch ex As FlarenetFramework.Exceptions.ApplicationException
      ' Framework exceptions get the wizard caption; any other exception shows only its message;
      ' the Finally block clears the progress text and restores the cursor in every case.
      MessageBox.Show(ex.Message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
    Catch ex As Exception
      MessageBox.Show(ex.Message)
    Finally
      UltraLabelProgress.Content = String.Empty
      Me.Cursor = Cursors.Arrow
    End Try
  End Sub

  ''' <summary>
  ''' Changes all the properties to what has been taken into the dialog.
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub SetInitialValues()
    With DirectCast(ImportSources, IImportPSV)
      ' The path is trimmed before being handed over; with no component chosen, SelectedIndex
      ' gives -1.
      .ModelFileName = UltraTextEditorBrowse.Text.Trim
      .ComponentDataIndex = UltraComboEditorComponent.SelectedIndex
    End With
  End Sub

  Public Function GetFileName(ByVal strTitle As String, ByVal strFilter As String, ByVal bCheckFileExists As Boolean) As String
    Dim ofd As New System.Windows.Forms.OpenFileDialog
    ofd.Title = strTitle
    ' The dialog opens in the folder of the model file already set on the engine, if there is one.
    If Not String.IsNullOrEmpty(ImportSources.ModelFileName) Then
      ofd.InitialDirectory = System.IO.Path.GetDirectoryName(ImportSources.ModelFileName)
    End If

    ofd.Filter = strFilter
    ofd.RestoreDirectory = False
    ofd.CheckFileExists = bCheckFileExists

    ' A cancelled dialog leaves FileName empty, since none is preset here, so the caller gets an
    ' empty string and does nothing.
    If ofd.ShowDialog() <> System.Windows.Forms.DialogResult.None AndAlso Not String.IsNullOrEmpty(ofd.FileName) Then
      Return ofd.FileName
    Else
      Return String.Empty
    End If
  End Function

  Private Function LoadPSVData() As Boolean

    Dim importStatus As PSVImportStatus

    ' The loader is picked by exact runtime type, so only these two engine classes can load a
    ' safety case here.
    If ImportSources.GetType().Equals(GetType(ImportHysysPSV)) Then
      'this is a hysys simulation case
      importStatus = CType(ImportSources, ImportHysysPSV).LoadSafetyCase()
    ElseIf ImportSources.GetType().Equals(GetType(ImportAspenPlusPSV)) Then
      importStatus = CType(ImportSources, ImportAspenPlusPSV).LoadSafetyCase()
    End If

    ' Each failure status shows its own error message; any status without a case here gets the
    ' generic failure text. Only OK returns True, and only then does LoadFile read the grid.
    If importStatus = PSVImportStatus.OK Then
      Return True
    ElseIf importStatus = PSVImportStatus.MDB_NOT_FOUND Then
      MessageBox.Show(FnetResources.Resources.Message_MissingMDBFile, FnetResources.Resources.Title_Open_File, MessageBoxButton.OK, MessageBoxImage.Error)
      Return False
    ElseIf importStatus = PSVImportStatus.INACTIVE_CASE Then
      MessageBox.Show(FnetResources.Resources.Title_HysysCaseNotConverted, FnetResources.Resources.Title_Open_File, MessageBoxButton.OK, MessageBoxImage.Error)
      Return False
    ElseIf importStatus = PSVImportStatus.SOURCE_NOT_CONVERTED Then
      MessageBox.Show(FnetResources.Resources.Title_AplusCaseNotConverted, FnetResources.Resources.Title_Open_File, MessageBoxButton.OK, MessageBoxImage.Error)
      Return False
    Else
      MessageBox.Show(FnetResources.Resources.UnableLoadSafetyData, FnetResources.Resources.Title_Open_File, MessageBoxButton.OK, MessageBoxImage.Error)
      Return False
    End If

  End Function

  Private Sub addSceButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    ' Hides the Add New item and shows the inline name editor in its place.
    item_AddNew.Visibility = System.Windows.Visibility.Collapsed
    item_EditorScenario.Visibility = System.Windows.Visibility.Visible
    ' Focus is queued at Render priority so the editor is shown and laid out before it receives
    ' keyboard focus.
    Me.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Render, New Action(Sub() Keyboard.Focus(addSceEditor)))
  End Sub

  Private Sub addSceEditor_EditModeEnded(ByVal sender As Object, ByVal e As Infragistics.Windows.Editors.Events.EditModeEndedEventArgs)
    Dim ImportPSVImpl = CType(ImportSources, IImportPSV)

    ' The Add New item comes back whatever the outcome; empty text simply ends the edit without
    ' creating anything.
    item_AddNew.Visibility = System.Windows.Visibility.Visible
    item_EditorScenario.Visibility = System.Windows.Visibility.Collapsed

    'Get the text in editor
    If Not String.IsNullOrEmpty(addSceEditor.Text) Then
      ' Validate rejects names that clash with unit operations, scenarios or components, so the
      ' call below always creates a new scenario, which is also recorded for rollback on cancel.
      Dim strError As String = Validate(addSceEditor.Text, CultureInfo.CurrentCulture)
      If Not String.IsNullOrEmpty(strError) Then
        MessageBox.Show(strError, FnetResources.ResourcesMessage.Message_NameErrorTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
        addSceEditor.Text = String.Empty
        Exit Sub
      End If

      Dim newScen As Scenario = Nothing
      AddScenarioIfRequired(addSceEditor.Text, newScen)
      ' The new scenario is appended and selected, which rebinds the grid for it.
      UltraListViewScenarios.Items.Add(newScen)
      UltraListViewScenarios.SelectedIndex = UltraListViewScenarios.Items.Count - 1
    End If
    addSceEditor.Text = String.Empty
  End Sub

  Private Sub UltraButtonOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonOK.Click
    'import executes
    closeFromCancel = False
    ' With closeFromCancel False, the Closing handler sets DialogResult True unless the save
    ' prompt is cancelled.
    Me.Close()
  End Sub

  ''' <summary>
  ''' Clears input and output of importsources
  ''' </summary>
  ''' <remarks></remarks>
  Public Overrides Sub ImportCancel()
    With DirectCast(ImportSources, IImportPSV)
      ' Rolls back everything the wizard created: scenarios it added to the case, temporary files
      ' and relief valves it added, then the engine's own data.
      ClearAddedFntScenarios()
      .ClearTemporaryFiles()
      .ClearMyAddedFntPSVs()
      .Clear()
    End With
  End Sub

  Public Overrides Sub ImportSourceData()
    With DirectCast(ImportSources, IImportPSV)
      If UltraListViewScenarios.SelectedItems.Count <> 0 Then
        ' Extraction runs only with a scenario selected. The component index is read again in case
        ' it changed after loading, and status is raised before any error is shown.
        .ComponentDataIndex = UltraComboEditorComponent.SelectedIndex
        Dim bResults As Boolean = .ExtractData()
        ImportSources.RaiseUpdateStatusEvent()
        If Not bResults Then
          MessageBox.Show(FnetResources.ResourcesMessage.Message_Import_SourceControl_Error, FnetResources.ResourcesMessage.Message_ImportError_Caption, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
      End If
      'but it is safe to call since we know the data is no longer needed and will be deleted.
      .ClearTemporaryFiles()
      ' Temporary files and engine data are cleared whether or not extraction ran or succeeded.
      .Clear()
    End With
  End Sub

  ''' <summary>
  ''' Re-binds the Grid according to current changes in the Dictionary
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub BindGrid(ByVal firstLoad As Boolean)

    ' The Flare column combo starts with a blank item so a mapping can be cleared, then lists
    ' every source name the engine knows.
    If UltraGrid1.FieldLayouts.Count > 0 Then
      Dim SourceComboEditor As New Infragistics.Windows.Editors.ComboBoxItemsProvider
      Dim SourceDict As Dictionary(Of String, Integer) = ImportSources.GetAllSourceNames()
      Dim cbi As Infragistics.Windows.Editors.ComboBoxDataItem

      cbi = New Infragistics.Windows.Editors.ComboBoxDataItem(String.Empty, String.Empty)
      SourceComboEditor.Items.Add(cbi)
      For Each keyPair As KeyValuePair(Of String, Integer) In ImportSources.GetAllSourceNames()
        cbi = New Infragistics.Windows.Editors.ComboBoxDataItem(keyPair.Key, keyPair.Key)
        SourceComboEditor.Items.Add(cbi)
      Next
      'otherwise combobox are not editing.
      Dim style As Style = New Style(GetType(Infragistics.Windows.Editors.XamComboEditor))
      ' The items provider must stay the first setter: XamDataGrid1_EditModeEnded reads Setters(0)
      ' of this style to find the combo items. IsEditable lets the user type a name that is not in
      ' the list.
      Dim ProSet As System.Windows.Setter = New System.Windows.Setter(Infragistics.Windows.Editors.XamComboEditor.ItemsProviderProperty, SourceComboEditor)
      Dim IsEditableSetter As System.Windows.Setter = New System.Windows.Setter(Infragistics.Windows.Editors.XamComboEditor.IsEditableProperty, True)
      style.Setters.Add(ProSet)
      style.Setters.Add(IsEditableSetter)
      ' A right-click on a Flare source cell opens the one-row menu for that row's record.
      style.Setters.Add(New Setter(ContextMenuProperty, Me.Resources("importSourceSelContextMenu")))
      ' Field 1 gets this combo editor style for all its cells.
      UltraGrid1.FieldLayouts(0).Fields(1).Settings.EditorStyle = style
      UltraGrid1.FieldLayouts(0).Fields(1).Settings.EditorType = GetType(Infragistics.Windows.Editors.XamComboEditor)

      'Check if Flare name is available in the source
      'only first load will be calling this, subsequent refresh will be getting from Importsources
      If firstLoad Then
        'Flare name
        For Each row As Record In UltraGrid1.Records
          ' On the first load each simulator name is compared with every combo item, trimmed and
          ' case-insensitively. For example, a valve named "psv-100 " matches the source
          ' "PSV-100", which is then written into the Flare cell and mapped for the selected
          ' scenario.
          Dim drw As Infragistics.Windows.DataPresenter.DataRecord = CType(row, Infragistics.Windows.DataPresenter.DataRecord)
          'Flare Name
          For Each Source As Infragistics.Windows.Editors.ComboBoxDataItem In SourceComboEditor.Items
            If drw.Cells(0).Value.ToString.Trim.ToUpper = Source.Value.ToString.Trim.ToUpper Then
              'In the future, if you want to get the name of PSV from import sources through the mapping from simulator PSV to Flare source;
              'In this case, instead of getting first element of GetPSVMap().SimulatorPsvScenarioMaps collection, our team need guarantee all the maps has same name. 
              'Because this table won't show the map of scenario, but simulator names and flare source name. 
              'So need make sure in loadPsvData/ExtractPsvData method to guarantee this condition since this time.
              CType(ImportSources, IImportPSV).SetPSVMap(drw.Cells(0).Value.ToString(), drw.Cells(3).Value.ToString(), CStr(Source.Value), Me.UltraListViewScenarios.SelectedItem.ToString())
              drw.Cells(1).Value = Source.Value
            End If
          Next
        Next
      End If

      Dim ImportPSV As IImportPSV = CType(ImportSources, IImportPSV)
      Dim PSVScenCombo As Infragistics.Windows.Editors.ComboBoxItemsProvider

      'Populate fntscenariocombo list
      For Each drw As Record In UltraGrid1.Records
        ' Each row gets its own scenario combo built from its valve's mapping; rows without a
        ' mapping keep the default editor.
        Dim drwList = DirectCast(drw, Infragistics.Windows.DataPresenter.DataRecord)
        PSVScenCombo = New Infragistics.Windows.Editors.ComboBoxItemsProvider
        Dim mapping As SimulatorFntPSVMap = ImportPSV.GetPSVMap(drwList.Cells(0).Value.ToString())
        If mapping IsNot Nothing Then
          ' The tag marks rows whose valve has an auto-scenario conflict for the selected
          ' scenario; every rebind recomputes it.
          If mapping.HasAutoScenarioConflict(Me.UltraListViewScenarios.SelectedItem.ToString()) Then
            drwList.Tag = "AutoSceConflict"
          Else
            drwList.Tag = Nothing
          End If

          PSVScenCombo.Items.Add(New Infragistics.Windows.Editors.ComboBoxDataItem("", ""))
          For Each scenMap In mapping.ScenarioMaps
            Dim comboBoxDisplayedText As String = Nothing
            ' Sizing cases are shown with a leading plus, so a sizing scenario "S1" of type "Fire"
            ' reads "+S1 - Fire". The item value stays the bare name "S1", which is what lands in
            ' the cell.
            If scenMap.SimulatorSizingCase Then
              comboBoxDisplayedText = String.Format("+{0} - {1}", scenMap.SimulatorScenarioName, scenMap.SimulatorScenarioType)
            Else
              comboBoxDisplayedText = scenMap.SimulatorScenarioName & " - " & scenMap.SimulatorScenarioType
            End If

            Dim PSVScenComboSub As Infragistics.Windows.Editors.ComboBoxDataItem = New Infragistics.Windows.Editors.ComboBoxDataItem(scenMap.SimulatorScenarioName, comboBoxDisplayedText)
            PSVScenCombo.Items.Add(PSVScenComboSub)
          Next

          Dim style_comboBox_HysysSce As New Style(GetType(Infragistics.Windows.Editors.XamComboEditor))
          ' The per-row style builds on the ComboBoxStyle resource and adds a menu to remove the
          ' scenario choice.
          style_comboBox_HysysSce.BasedOn = CType(Me.Resources("ComboBoxStyle"), Style)

          Dim PSVScenComboSetter As System.Windows.Setter = New System.Windows.Setter(Infragistics.Windows.Editors.XamComboEditor.ItemsProviderProperty, PSVScenCombo)
          style_comboBox_HysysSce.Setters.Add(PSVScenComboSetter)

          Dim menuSetter = New Setter(ContextMenuProperty, Me.Resources("removerHysysSceContextMenu"))
          style_comboBox_HysysSce.Setters.Add(menuSetter)

          drwList.Cells(3).EditorStyle = style_comboBox_HysysSce
        End If
      Next

      ' The scenario column is widened to 220 so the name and type text fits.
      UltraGrid1.FieldLayouts(0).Fields(3).Settings.Width = New FieldLength(220)

      'Freeze Column 0
      UltraGrid1.FieldLayouts(0).Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge

      For Each col As Field In UltraGrid1.FieldLayouts(0).Fields
        ' Only fields 1 and 3 stay editable, and both keep their combo editors. Every other field
        ' except 0 gets a right-aligned text editor style.
        If (col.Index <> 1) AndAlso (col.Index <> 3) Then
          col.Settings.AllowEdit = False
          'Finally set alignment for all cells except FLARE header.
          'FLARE header column has been set to Right Align in the xaml file, but have no idea why it can not work well.
          If col.Index <> 0 Then
            Dim RightTextEditorStyle As New System.Windows.Style
            RightTextEditorStyle.TargetType = GetType(Infragistics.Windows.Editors.XamTextEditor)

            Dim RightHorizontalAlignmentSetter As System.Windows.Setter = New System.Windows.Setter( _
                                                                          System.Windows.Controls.TextBox.HorizontalContentAlignmentProperty, _
                                                                          System.Windows.HorizontalAlignment.Right)
            RightTextEditorStyle.Setters.Add(RightHorizontalAlignmentSetter)

            Dim RightTextAlignmentSetter As System.Windows.Setter = New System.Windows.Setter( _
                                                                    Infragistics.Windows.Editors.XamTextEditor.TextAlignmentProperty, _
                                                                    System.Windows.TextAlignment.Right)
            RightTextEditorStyle.Setters.Add(RightTextAlignmentSetter)

            col.Settings.EditorStyle = RightTextEditorStyle
          End If
        End If
      Next

      ' Both header menu flags are recomputed after each rebind.
      EnableRenameOnHeader()
      EnableIgnoreConflictOnHeader()
    End If

  End Sub

  ''' <summary>
  ''' Clear any Flarenet scenario items that were added 
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub ClearAddedFntScenarios()
    ' Scenarios are removed only when a case exists, but the list is always emptied, so a second
    ' call removes nothing.
    If FlarenetApplication.Instance.IsCaseExists Then
      For Each scen As Scenario In addedFntScens
        FlarenetApplication.Instance.RemoveScenario(scen)
      Next
    End If
    addedFntScens.Clear()
  End Sub

  Private Function AddScenarioIfRequired(ByVal fntScenName As String, Optional ByRef Scen As Scenario = Nothing) As Boolean
    Dim cs = fntScenName
    Dim fntCase As FlarenetFramework.FlarenetCase = FlarenetFramework.FlarenetApplication.Instance.CurrentCase
    Dim scenDidNotExist As Boolean = False

    ' Existing names are trimmed and compared case-insensitively with the given name, which is not
    ' trimmed. SingleOrDefault throws when more than one scenario matches.
    Dim SceSingleOrDef = fntCase.GetScenarios().SingleOrDefault(Function(scn As Scenario) String.Compare(scn.Name.Trim(), cs, True) = 0)
    If SceSingleOrDef Is Nothing Then
      SceSingleOrDef = fntCase.ScenManager.CreateScenario(cs, False)
      fntCase.ScenManager.AddScenario(SceSingleOrDef)
      ' Only newly created scenarios are tracked for rollback. The function returns True in that
      ' case; the ByRef scenario is set either way.
      addedFntScens.Add(SceSingleOrDef)
      scenDidNotExist = True
    End If
    Scen = SceSingleOrDef
    Return scenDidNotExist
  End Function

  ''' <summary>
  ''' Delegate of Type AddImportSetScenario.
  ''' </summary>
  ''' <param name="fntScenName"></param>
  ''' <param name="Scen"></param>
  ''' <remarks></remarks>
  Private Sub AddScenarioFromImportSet(ByVal fntScenName As String, Optional ByRef Scen As Scenario = Nothing)
    ' Called by the engine through AddImportSetScenDelegate when an import set names a scenario;
    ' only a newly created one is added to the list and selected.
    Dim SceSingleOrDef As Scenario = Nothing
    If AddScenarioIfRequired(fntScenName, SceSingleOrDef) Then
      UltraListViewScenarios.Items.Add(SceSingleOrDef)
      UltraListViewScenarios.SelectedIndex = UltraListViewScenarios.Items.Count - 1
    End If
  End Sub

  Private Sub ListBoxItemClone_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    Dim ImportPSVImpl = CType(ImportSources, IImportPSV)
    Dim CurrentScen As Scenario = CType(UltraListViewScenarios.SelectedItem, Scenario)
    Dim NewScen As Scenario = Nothing

    ' An empty name is passed, so the name of the new scenario comes from CreateScenario.
    AddScenarioIfRequired(String.Empty, NewScen)

    ' The dirty flag is suppressed only for the copy and then put back to its earlier value rather
    ' than to False.
    Dim suppress As Boolean = FlarenetApplication.Instance.CurrentCase.ScenManager.SuppressDirtyFlag
    FlarenetApplication.Instance.CurrentCase.ScenManager.SuppressDirtyFlag = True
    NewScen.CopyFrom(CurrentScen)
    FlarenetApplication.Instance.CurrentCase.ScenManager.SuppressDirtyFlag = suppress

    ' Copied source data entries are renamed so each one refers to the new scenario.
    For Each scendata As SourceData In NewScen.SourceData
      scendata.ScenarioName = NewScen.Name
    Next

    UltraListViewScenarios.Items.Add(NewScen)
    UltraListViewScenarios.SelectedIndex = UltraListViewScenarios.Items.Count - 1

  End Sub

  Private Sub UltraButtonAutoMapRules_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Dim dvm As AutoMapDialogViewModel = New AutoMapDialogViewModel(CType(ImportSources, IImportPSV))
    Dim mapDialog As AutoMapDialog = New AutoMapDialog(dvm)
    mapDialog.Owner = Me
    mapDialog.ShowDialog()

    ' The grid is remapped without auto-matching, and the set marked changed, only when the rule
    ' dialog reports updated rules.
    If dvm.IsRulesUpdated Then
      RefreshMapping(UltraListViewScenarios.SelectedItem.ToString(), False)
      importSetChanged = True
    End If
  End Sub

  Private Sub UltraGrid1_CellActivated(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.CellActivatedEventArgs) Handles UltraGrid1.CellActivated
    ' The value before editing is captured here when a cell becomes active.
    Dim activeCellPresenter As CellValuePresenter = Infragistics.Windows.DataPresenter.CellValuePresenter.FromCell(e.Cell)

    If activeCellPresenter IsNot Nothing Then
      If activeCellPresenter.Editor.Value Is DBNull.Value Then
        prevName = String.Empty
      Else
        prevName = CStr(activeCellPresenter.Editor.Value)
      End If
    End If
  End Sub

  Private Sub XamDataGrid1_EditModeEnded(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.EditModeEndedEventArgs) Handles UltraGrid1.EditModeEnded
    ' fieldIndex holds the field (column) index and recordIndex the record (row) index. Field 1
    ' is the Flare source column and field 3 is the simulator scenario column.
    Dim fieldIndex As Integer = e.Cell.Field.Index
    ' Both indexes come from the edited cell; the record is fetched back from the grid by index,
    ' and cmb is the Flare column's items provider placed first in its style by BindGrid.
    Dim recordIndex As Integer = e.Cell.Record.Index
    Dim hasSameStringPair As Boolean = True

    Dim ImportPSVImpl = CType(ImportSources, IImportPSV)

    Dim drw As DataRecord = CType(UltraGrid1.Records(recordIndex), DataRecord)
    Dim cmb As ComboBoxItemsProvider = CType(CType(UltraGrid1.FieldLayouts(0).Fields(1).Settings.EditorStyle.Setters(0), System.Windows.Setter).Value, ComboBoxItemsProvider)
    Dim SourceDict As Dictionary(Of String, Integer) = ImportPSVImpl.GetAllSourceNames()
    If fieldIndex = 1 Then
      'Flare PSV Name
      Dim simFntPsv As SimulatorFntPSVMap = ImportPSVImpl.GetPSVMap(drw.Cells(0).Value.ToString())
      ' The typed Flare name is trimmed before any comparison.
      e.Editor.Text = e.Editor.Text.Trim

      If Not String.IsNullOrEmpty(e.Editor.Text) Then
        Dim SameName As Boolean = False
        ' A Flare name already used by another simulator valve (exact match after trimming) is
        ' refused, and the cell reverts to the name this valve is mapped to.
        For Each psvmap As SimulatorFntPSVMap In ImportPSVImpl.PSVMaps
          If psvmap.SimulatorPSVName <> drw.Cells(0).Value.ToString() AndAlso _
             psvmap.FntPsvName.Trim() = e.Editor.Text.Trim() Then
            SameName = True
            Exit For
          End If
        Next
        If SameName Then
          MessageBox.Show(e.Editor.Text & ResourcesXaml.Message_PSVLinkedConflict, FnetResources.Resources.Caption_PSVLinkConflict)
          drw.Cells(1).Value = simFntPsv.FntPsvName
        Else
          'Compare against the source name in the simulator, instead of Fnt name
          For Each keyPair As ComboBoxDataItem In cmb.Items
            ' hasSameStringPair stays True only when no combo item matches the typed name
            ' case-insensitively, that is, when the name is new and must be created and added to
            ' the list.
            If String.Compare(keyPair.DisplayText, e.Editor.Text, True) = 0 Then
              hasSameStringPair = False
              Exit For
            End If
          Next

          ' After this change, the only case which make optional parameter flareScenChange >b1 is when this case file was already carried out to import sources.
          ' and also this part of code was only impacted by un-comment following code part. Since inevitably, when we import an un-carried out case. we may still changing the value of cell of "Flare", 
          ' and the flareScenChanged variable is part of condition of pop-up. None the less, once loading a value from case that has been carried out.
          ' we should care about this popup is necessary or not. otherwise it will confuse user, think why he only lose one scenario, but repaid by a pop-up again for the same question. 
          If flareScenChanged > 1 And Not e.Editor.Text.Trim.ToLower.Equals(simFntPsv.FntPsvName.Trim.ToLower) Then
            'Pop up confirmation dialog
            Dim confirmDialogResult As MessageBoxResult = MessageBox.Show(ResourcesMessage.Message_PSVLinkChanged, FnetResources.Resources.Caption_PSVLinkChange, _
                                                              MessageBoxButton.OKCancel, MessageBoxImage.Exclamation)
            ' The confirmation above appears only when the counter is above 1 and the new name
            ' differs case-insensitively from the mapped one. For example, typing "psv-1" over
            ' "PSV-1" skips it. OK applies the name and Cancel reverts the cell.
            If confirmDialogResult = MessageBoxResult.OK Then
              If Not String.IsNullOrEmpty(e.Editor.Text) And hasSameStringPair Then
                ImportPSVImpl.AddPSVIfRequired(e.Editor.Text, Nothing)
                Dim cbi As ComboBoxDataItem = New ComboBoxDataItem(e.Editor.Text, e.Editor.Text)
                cmb.Items.Add(cbi)
              End If
              ImportPSVImpl.SetPSVMap(drw.Cells(0).Value.ToString(), drw.Cells(3).Value.ToString(), drw.Cells(1).Value.ToString(), Me.UltraListViewScenarios.SelectedItem.ToString())
            Else
              drw.Cells(1).Value = simFntPsv.FntPsvName
            End If
          Else
            ' Without confirmation a new name is created and listed, and the mapping is set with
            ' the trimmed cell value.
            If Not String.IsNullOrEmpty(e.Editor.Text) And hasSameStringPair Then
              ImportPSVImpl.AddPSVIfRequired(e.Editor.Text, Nothing)
              Dim cbi As ComboBoxDataItem = New ComboBoxDataItem(e.Editor.Text, e.Editor.Text)
              cmb.Items.Add(cbi)
            End If
            ImportPSVImpl.SetPSVMap(drw.Cells(0).Value.ToString(), drw.Cells(3).Value.ToString(), drw.Cells(1).Value.ToString().Trim, Me.UltraListViewScenarios.SelectedItem.ToString())
          End If
        End If
      Else
        'user empty the text
        If flareScenChanged > 1 Then
          ' Emptying the cell asks for confirmation only when the counter is above 1 and a Flare
          ' name was mapped; otherwise the empty value is mapped directly.
          If Not String.IsNullOrEmpty(simFntPsv.FntPsvName) Then
            Dim confirmDialogResult As MessageBoxResult = MessageBox.Show(ResourcesMessage.Message_PSVLinkChanged, FnetResources.Resources.Caption_PSVLinkChange, _
                                                            MessageBoxButton.OKCancel, MessageBoxImage.Exclamation)
            If confirmDialogResult = MessageBoxResult.OK Then
              ImportPSVImpl.SetPSVMap(drw.Cells(0).Value.ToString(), drw.Cells(3).Value.ToString(), drw.Cells(1).Value.ToString(), Me.UltraListViewScenarios.SelectedItem.ToString())
            Else
              drw.Cells(1).Value = simFntPsv.FntPsvName
            End If
          End If
        Else
          ImportPSVImpl.SetPSVMap(drw.Cells(0).Value.ToString(), drw.Cells(3).Value.ToString(), drw.Cells(1).Value.ToString().Trim, Me.UltraListViewScenarios.SelectedItem.ToString())
        End If
      End If

      ' The header Rename option depends on whether any valve is mapped to a name different from
      ' its simulator name.
      EnableRenameOnHeader()
    ElseIf fieldIndex = 3 Then
      ' Scenario cells are acted on only when their value really changed.
      If e.Cell.IsDataChanged Then
        Dim newdata As String = e.Editor.Value.ToString()
        'We have to first clear all occurences of current flare scenario name in case a simulator case is mapped to multiple sces
        'And update UI accordingly as well.
        Dim simFntPsv As SimulatorFntPSVMap = ImportPSVImpl.GetPSVMap(drw.Cells(0).Value.ToString())
        ' The valve's auto-assigned names for the selected scenario are removed from all its
        ' scenario maps, so the manual choice replaces a name that may sit on several simulator
        ' scenarios.
        For Each scenmap As SimulatorFntPSVScenarioMap In simFntPsv.ScenarioMaps
          scenmap.RemoveAutoScenarioName(Me.UltraListViewScenarios.SelectedItem.ToString())
        Next

        drw.Tag = Nothing  'Important to clear the tag assigned (for AutoSceConflict), otherwise rules will not be applied properly

        ' Flow, pressure and temperature are shown in the case's current unit set.
        Dim units As en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()
        Dim sFntScenMap As SimulatorFntPSVScenarioMap = simFntPsv.GetPSVScenarioMap(newdata)
        If sFntScenMap IsNot Nothing Then
          drw.Cells(4).Value = sFntScenMap.GetSimulatorMassFlowTextValue(units)
          drw.Cells(5).Value = sFntScenMap.GetSimulatorRelievingPressureTextValue(units)
          drw.Cells(6).Value = sFntScenMap.GetSimulatorRelievingTemperatureTextValue(units)
        Else
          ' A value matching no scenario map, such as the blank item, clears the scenario and its
          ' three result cells.
          drw.Cells(3).Value = String.Empty
          drw.Cells(4).Value = String.Empty
          drw.Cells(5).Value = String.Empty
          drw.Cells(6).Value = String.Empty
        End If

        ' The mapping is stored with the cell values as they stand after the updates above.
        ImportPSVImpl.SetPSVMap(drw.Cells(0).Value.ToString(), drw.Cells(3).Value.ToString(), drw.Cells(1).Value.ToString(), Me.UltraListViewScenarios.SelectedItem.ToString())
      End If
    End If
    ' Any finished edit marks the set as changed, even one that changed nothing.
    importSetChanged = True
  End Sub

  Private Sub comboBoxSelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
    ' Ending edit mode with acceptance as soon as a combo selection changes fires EditModeEnded at
    ' once, so a pick is mapped without leaving the cell.
    CType(sender, XamComboEditor).EndEditMode(True, False)
  End Sub

#End Region

#Region "Menu Manipulation Methods"

  ''' <summary>
  ''' Clear simulator ScenarioName on particular cell and clear Auto Scenario Name Conflict for import set
  ''' </summary>
  Private Sub RemoveSimulatorScenario_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    ' The menu item's data context is the row's record, provided by the cell's context menu.
    Dim row As DataRecord = CType(CType(sender, System.Windows.Controls.MenuItem).DataContext, DataRecord)
    row.Tag = Nothing 'Important to clear the tag assigned (for AutoSceConflict), otherwise rules will not be applied properly
    row.Cells(3).Value = String.Empty
    row.Cells(4).Value = String.Empty
    row.Cells(5).Value = String.Empty
    row.Cells(6).Value = String.Empty

    'Clear Auto Scenario Name Conflict as well for import set
    Dim fntpsvMap As SimulatorFntPSVMap = CType(ImportSources, IImportPSV).GetPSVMap(row.Cells(0).Value.ToString())
    ' Both the auto-assigned and the Flarenet scenario names for the selected scenario are removed
    ' from every scenario map of this valve; no SetPSVMap call follows.
    For Each scenMap As SimulatorFntPSVScenarioMap In fntpsvMap.ScenarioMaps
      scenMap.RemoveAutoScenarioName(Me.UltraListViewScenarios.SelectedItem.ToString())
      scenMap.RemoveFntScenarioName(Me.UltraListViewScenarios.SelectedItem.ToString())
    Next
  End Sub

  Private Sub SetToSizingCase_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Dim ImportPSVImpl = CType(ImportSources, IImportPSV)
    Dim row As DataRecord = CType(CType(sender, System.Windows.Controls.MenuItem).DataContext, DataRecord)

    row.Tag = Nothing  'Important to clear the tag assigned (for AutoSceConflict), otherwise rules will not be applied properly

    Dim units As en_Units = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()
    Dim fntpsvMap As SimulatorFntPSVMap = ImportPSVImpl.GetPSVMap(row.Cells(0).Value.ToString())
    ' Fills the row from the valve's sizing case in current units, drops auto-assigned names for
    ' the selected scenario and stores the mapping; valves without a sizing case only get a
    ' warning.
    If fntpsvMap.HasSizingCase() Then
      Dim sizingSFntMap As SimulatorFntPSVScenarioMap = fntpsvMap.SizingCase()

      row.Cells(3).Value = sizingSFntMap.SimulatorScenarioName
      row.Cells(4).Value = sizingSFntMap.GetSimulatorMassFlowTextValue(units)
      row.Cells(5).Value = sizingSFntMap.GetSimulatorRelievingPressureTextValue(units)
      row.Cells(6).Value = sizingSFntMap.GetSimulatorRelievingTemperatureTextValue(units)

      'Clear Auto Scenario Name Conflict as well for import set
      For Each scenMap As SimulatorFntPSVScenarioMap In fntpsvMap.ScenarioMaps
        scenMap.RemoveAutoScenarioName(Me.UltraListViewScenarios.SelectedItem.ToString())
      Next

      ImportPSVImpl.SetPSVMap(row.Cells(0).Value.ToString(), row.Cells(3).Value.ToString(), row.Cells(1).Value.ToString(), Me.UltraListViewScenarios.SelectedItem.ToString())
    Else
      MessageBox.Show(FnetResources.ResourcesMessage.Message_NoSizingCase, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Warning)
    End If

  End Sub
#End Region

#Region "Load/Save Import Set"
  ''' <summary>
  ''' Save ImportSources when user click UltraButtonSave
  ''' </summary>
  Private Sub SaveImportSet()
    With DirectCast(ImportSources, IImportPSV)
      Dim expectingRetVal As XMLStatus
      Dim strFilter As String = String.Format(CultureInfo.InvariantCulture, "Import Set Files (*.xml)|*.xml")
      Dim strTitle As String = FnetResources.Resources.ImportSource_FileNameForImportSet
      ' The two-argument overload opens the save dialog with a suggested file name.
      Dim strFileName As String = GetFileName(strTitle, strFilter)
      If Not String.IsNullOrEmpty(strFileName) Then
        expectingRetVal = .SaveXML(strFileName)
      End If
      ' Only a FAILED status is reported to the user.
      If expectingRetVal = XMLStatus.FAILED Then
        MessageBox.Show(ResourcesMessage.Message_ImportPsv_FailedSaving, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Warning)
      End If

    End With
  End Sub

  ''' <summary>
  ''' Load ImportSources when user click UltraButtonLoad
  ''' </summary>
  Private Sub LoadImportSet()
    With DirectCast(ImportSources, IImportPSV)
      Dim expectingRetVal As XMLStatus
      Dim strFilter As String = String.Format(CultureInfo.InvariantCulture, "Import Set Files (*.xml)|*.xml")
      Dim strTitle As String = FnetResources.Resources.ImportSource_FileNameForImportSet
      Dim strFileName As String = GetFileName(strTitle, strFilter, True)

      If Not String.IsNullOrEmpty(strFileName) Then
        expectingRetVal = .LoadXML(strFileName)
      End If
      If expectingRetVal = XMLStatus.FAILED Then
        MessageBox.Show(ResourcesMessage.Message_ImportPsv_FailedLoading, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Warning)
      End If
    End With
    ' The grid is remapped for the selected scenario whether or not a file was loaded.
    RefreshMapping(Me.UltraListViewScenarios.SelectedItem.ToString(), False)

  End Sub

  Private Sub RefreshMapping(ByVal fntScenName As String, Optional ByVal firstLoad As Boolean = False)
    ' The engine switches to the scenario's mappings before the grid is rebound, so BindGrid reads
    ' mappings of that scenario.
    DirectCast(ImportSources, IImportPSV).UpdateBinding(fntScenName)
    BindGrid(firstLoad)
  End Sub

  Public Function GetFileName(ByVal strTitle As String, ByVal strFilter As String) As String
    Dim sfd As New System.Windows.Forms.SaveFileDialog
    sfd.Title = strTitle
    sfd.InitialDirectory = System.IO.Path.GetDirectoryName(ImportSources.ModelFileName)
    sfd.Filter = strFilter
    sfd.RestoreDirectory = False
    ' The suggested name is built from the model file name without extension; for a model
    ' "unit1.hsc" it reads "FlareImport - reliefvalve - unit1".
    sfd.FileName = "FlareImport" & " - reliefvalve" & " - " & System.IO.Path.GetFileNameWithoutExtension(ImportSources.ModelFileName)

    ' Only an OK result with a non-empty name returns it; anything else returns an empty string.
    If sfd.ShowDialog() = System.Windows.Forms.DialogResult.OK AndAlso Not String.IsNullOrEmpty(sfd.FileName) Then
      Return sfd.FileName
    Else
      Return String.Empty
    End If
  End Function

  Private Sub UltraButtonSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonSave.Click
    SaveImportSet()
    ' The changed flag is cleared once the save step returns, whatever the dialog outcome.
    importSetChanged = False
  End Sub

  Private Sub UltraButtonLoad_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonLoad.Click
    LoadImportSet()
    importSetChanged = False
  End Sub

#End Region

#Region "Scenario Changed"
  Private Sub UltraListViewScenarios_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
    ' Rebinds for the newly selected scenario without auto-matching and counts the change used by
    ' the confirmation rule.
    RefreshMapping(Me.UltraListViewScenarios.SelectedItem.ToString(), False)
    flareScenChanged = flareScenChanged + 1
  End Sub
#End Region

#Region "Rename and Ignore Menu Options"

  Private Sub UltraGrid1_ContextMenuOpening(ByVal sender As Object, ByVal e As ContextMenuEventArgs) Handles UltraGrid1.ContextMenuOpening
    ' A cell gives the menu it opens its record; the all-rows menu binds its items to this dialog.
    UltraGrid1.ContextMenu.DataContext = Me
  End Sub

  Private Sub RenameFlareSourceFromHeader_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Dim ImportPSVImpl = CType(ImportSources, IImportPSV)
    Dim updatedUOs As List(Of UnitOperationBase)
    If ImportPSVImpl.PSVMaps.Count > 0 Then
      updatedUOs = New List(Of UnitOperationBase)
      Dim existingSimulatorNames As Dictionary(Of String, Integer) = ImportPSVImpl.GetAllSourceNames()

      For Each psvmap As SimulatorFntPSVMap In ImportPSVImpl.PSVMaps
        ' Each mapped valve whose Flare name differs from its simulator name is renamed back to
        ' the simulator name. If that name is already a source name (trimmed key), a warning is
        ' shown per valve instead. For example, "RV-7" mapped from "PSV-1" becomes "PSV-1" when no
        ' source already has that name.
        If Not String.IsNullOrEmpty(psvmap.FntPsvName) And Not String.Equals(psvmap.FntPsvName, psvmap.SimulatorPSVName) Then

          If existingSimulatorNames.ContainsKey(psvmap.SimulatorPSVName.Trim) Then
            MessageBox.Show(String.Format(ResourcesMessage.Message_RenameConflictContent, psvmap.FntPsvName, psvmap.SimulatorPSVName), _
                            ResourcesMessage.Message_RenameConflictTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
          Else
            Dim importedFntPSV As ReliefValve = ImportPSVImpl.GetMyFlarenetPsv(psvmap.FntPsvName)
            importedFntPSV.Name = psvmap.SimulatorPSVName
            psvmap.FntPsvName = psvmap.SimulatorPSVName
            updatedUOs.Add(importedFntPSV)
          End If

        End If
      Next
      ' Grid refresh and the unit operation update run only when at least one valve was renamed.
      If updatedUOs.Count > 0 Then
        RefreshMapping(Me.UltraListViewScenarios.SelectedItem.ToString())
        UpdateUOFromImport(Me, updatedUOs)
      End If
    End If
  End Sub

  Private Sub RenameFlareSourceFromRow_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Dim row As DataRecord = CType(CType(sender, System.Windows.Controls.MenuItem).DataContext, DataRecord)
    Dim ImportPSVImpl = CType(ImportSources, IImportPSV)
    Dim psvmap As SimulatorFntPSVMap = ImportPSVImpl.GetPSVMap(row.Cells(0).Value.ToString())
    If Not String.IsNullOrEmpty(psvmap.FntPsvName) And Not String.Equals(psvmap.FntPsvName, psvmap.SimulatorPSVName) Then
      Dim updatedUOs As New List(Of UnitOperationBase)
      ' Same rename rule as the header option, applied to the clicked row's valve only.
      If ImportPSVImpl.GetAllSourceNames.ContainsKey(psvmap.SimulatorPSVName.Trim) Then
        MessageBox.Show(String.Format(ResourcesMessage.Message_RenameConflictContent, psvmap.FntPsvName, psvmap.SimulatorPSVName), _
                        ResourcesMessage.Message_RenameConflictTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
      Else
        Dim importedFntPSV As ReliefValve = ImportPSVImpl.GetMyFlarenetPsv(psvmap.FntPsvName)
        importedFntPSV.Name = psvmap.SimulatorPSVName
        psvmap.FntPsvName = psvmap.SimulatorPSVName
        updatedUOs.Add(importedFntPSV)
        RefreshMapping(Me.UltraListViewScenarios.SelectedItem.ToString())
        UpdateUOFromImport(Me, updatedUOs)
      End If
    End If
  End Sub

  Private Sub IgnoreAutomapConflictFromHeader_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    If UltraGrid1.FieldLayouts.Count > 0 Then
      ' All row tags are cleared, and every auto-assigned name is removed from every scenario map
      ' of every valve, not only for the selected scenario.
      For Each row As Record In UltraGrid1.Records
        CType(row, DataRecord).Tag = Nothing
      Next

      Dim ImportPSVImpl = CType(ImportSources, IImportPSV)
      For Each psvmap As SimulatorFntPSVMap In ImportPSVImpl.PSVMaps
        For Each scenmap As SimulatorFntPSVScenarioMap In psvmap.ScenarioMaps
          scenmap.ClearAutoScenarioNames()
        Next
      Next
    End If
    ' With no conflicts left, the header option is switched off directly.
    Me.HeaderIgnoreConflictEnable = False
  End Sub

  Private Sub IgnoreAutomapConflictFromRow_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
    Dim row As DataRecord = CType(CType(sender, System.Windows.Controls.MenuItem).DataContext, DataRecord)
    ' Clears the conflict for this row's valve only, then recomputes whether any conflict remains
    ' for the header option.
    row.Tag = Nothing

    Dim psvmap As SimulatorFntPSVMap = CType(ImportSources, IImportPSV).GetPSVMap(row.Cells(0).Value.ToString())
    For Each scenmap As SimulatorFntPSVScenarioMap In psvmap.ScenarioMaps
      scenmap.ClearAutoScenarioNames()
    Next
    EnableIgnoreConflictOnHeader()
  End Sub

#End Region

#Region "Closing and Validation"
  Private Sub ImportSimulatorReliefValve_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    ' Yes saves and then closes; No closes without saving; Cancel keeps the window open and sets
    ' closeFromCancel True, so OK must be clicked again for the import to proceed.
    If importSetChanged Then
      Dim dialogResult As MessageBoxResult = MessageBox.Show(ResourcesMessage.Message_SavingImportSet, FnetResources.Resources.Caption_SavingImportSet, MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)

      If dialogResult = MessageBoxResult.Yes Then
        SaveImportSet()
      ElseIf dialogResult = MessageBoxResult.No Then

      ElseIf dialogResult = MessageBoxResult.Cancel Then
        closeFromCancel = True
        e.Cancel = True
      End If
    End If

    ' DialogResult is set only when the close goes ahead.
    If Not e.Cancel Then
      If closeFromCancel Then
        Me.DialogResult = False
      Else
        Me.DialogResult = True
      End If
    End If
  End Sub

  Public Function Validate(value As Object, culture As System.Globalization.CultureInfo) As String
    Dim strError As String = String.Empty

    Dim newname As String = CType(value, String)

    ' Checks run in order: empty, leading or trailing space, more than 28 characters, then
    ' case-insensitive clashes. For example "ab " fails on the trailing space before any clash
    ' check.
    If String.IsNullOrEmpty(newname) Then
      strError = FnetResources.Resources.Editor_NameCannotBeEmpty
    ElseIf newname.StartsWith(Space(1), True, culture) OrElse _
       newname.EndsWith(Space(1), True, culture) Then
      strError = FnetResources.Resources.Editor_NameCannotHaveHeadOrTailSpaces
    ElseIf newname.Length > 28 Then
      strError = FnetResources.Resources.Editor_Name_InvalidLength
    Else
      ' Every list is scanned to its end and each match overwrites the message, so a component
      ' clash is reported over a scenario clash, and a scenario clash over a unit operation clash.
      For Each uo As UnitOperationBase In FlarenetApplication.Instance.GetUnitOps
        If String.Compare(uo.Name, newname, True, culture) = 0 Then
          Dim unitopType As String = uo.GetTypeDisplayName()
          strError = String.Format(ResourcesMessage.Message_NameErrorContent, unitopType, newname)
        End If
      Next

      For Each s As Scenario In FlarenetApplication.Instance.GetScenarios
        If String.Compare(s.Name, newname, True, culture) = 0 Then
          strError = String.Format(ResourcesMessage.Message_NameErrorContent, "scenario", newname)
        End If
      Next

      For Each comp As FlarenetFramework.Component In FlarenetApplication.Instance.GetComponents()
        If String.Compare(comp.Name, newname, True, culture) = 0 Then
          strError = String.Format(ResourcesMessage.Message_NameErrorContent, "component", newname)
        End If
      Next
    End If
    Return strError
  End Function
#End Region

#Region "Enable Rename and Ignore Menu Options"

  Private Sub EnableRenameOnHeader()
    Dim countOfMapsWithDifferentNames As Integer = 0
    ' Counts valves with a Flare mapping that HasFntPSVMapping reports; a count above zero enables
    ' the header Rename option.
    For Each simFntPsv As SimulatorFntPSVMap In CType(ImportSources, IImportPSV).PSVMaps
      If simFntPsv.HasFntPSVMapping() Then
        countOfMapsWithDifferentNames = countOfMapsWithDifferentNames + 1
      End If
    Next
    If countOfMapsWithDifferentNames > 0 Then
      HeaderRenameEnable = True
    Else
      HeaderRenameEnable = False
    End If
  End Sub

  Private Sub EnableIgnoreConflictOnHeader()
    Dim countOfMapsWithAutoSceConflict As Integer = 0
    ' Counts valves with an auto-scenario conflict for the selected scenario; any count above zero
    ' enables the header Ignore option.
    For Each simFntPsv As SimulatorFntPSVMap In CType(ImportSources, IImportPSV).PSVMaps
      If simFntPsv.HasAutoScenarioConflict(Me.UltraListViewScenarios.SelectedItem.ToString()) Then
        countOfMapsWithAutoSceConflict = countOfMapsWithAutoSceConflict + 1
      End If
    Next
    If countOfMapsWithAutoSceConflict > 0 Then
      HeaderIgnoreConflictEnable = True
    Else
      HeaderIgnoreConflictEnable = False
    End If
  End Sub

  ''' <summary>
  ''' Raised by the two header properties so bindings to them refresh.
  ''' </summary>
  Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
  Protected Sub NotifyPropertyChanged(ByVal propname As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
  End Sub

  Public Property HeaderRenameEnable As Boolean
    Get
      Return _headerRenameEnable
    End Get
    Set(value As Boolean)
      ' The event is raised on every assignment, even when the value is unchanged.
      _headerRenameEnable = value
      NotifyPropertyChanged("HeaderRenameEnable")
    End Set
  End Property

  Public Property HeaderIgnoreConflictEnable As Boolean
    Get
      Return _headerIgnoreConflictEnable
    End Get
    Set(value As Boolean)
      _headerIgnoreConflictEnable = value
      NotifyPropertyChanged("HeaderIgnoreConflictEnable")
    End Set
  End Property

#End Region

End Class
