' Dialog window that edits one Preference object and writes it back only when validation succeeds.
' The constructor stores the preference and takes a snapshot of its unit set. Initialization
' builds three DataTables of file paths and binds them to grids; any import/export definition file
' that does not exist is replaced with a default path first. Each browse button writes the chosen
' path into the text box next to it and pushes it through the binding into the grid row. OK and
' Set Default both run SaveData, which validates, copies grid paths back by row index and converts
' logged history when the unit set changed; Set Default then also stores the result as the
' application defaults.
Imports BelneLia.Visualisation.CommonShell

Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Data
Imports System.IO
Imports System.Windows.Interop
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports System.Windows.Threading


Imports FlarenetFramework.CommonExtension
Imports FnetResources

Imports FnetUtilities

Imports FlarenetInfrastructure


Partial Public Class PreferenceEditor
    Inherits FormBase

    ''' <summary>
    ''' The object being edited. Grids are read from it and written back to it, but PopulateGrids
    ''' also overwrites missing import/export paths on it directly, before any save.
    ''' </summary>
    Private _preference As Preference
    ''' <summary>
    ''' Captured in the constructor, before any edit, and renewed once logged values are converted. On
    ''' save it is both the test for a unit change and the source unit set for converting logged values.
    ''' </summary>
    Private oldUnits As en_Units
    Private _hasCase As Boolean

    ''' <summary>
    ''' Shell window whose EventAggregator SaveData uses after a unit change, so it must not be
    ''' Nothing when units are changed and saved.
    ''' </summary>
    Private m_MainWindow As CommonShellWindow = Nothing

    Public Property MainWindow As CommonShellWindow
        Get
            Return m_MainWindow
        End Get
        Set(value As CommonShellWindow)
            m_MainWindow = value
        End Set
    End Property

    ''' <summary>
    ''' The preference is assigned before InitializeComponent because OnInitialized, which reads it,
    ''' runs while the XAML loads. A Nothing preference is rejected with ArgumentNullException.
    ''' </summary>
    Public Sub New(editedPreference As Preference, hasCase As Boolean, ByVal shellWindow As CommonShellWindow)
        MyBase.New(editedPreference)
        m_MainWindow = shellWindow
        If editedPreference Is Nothing Then Throw New ArgumentNullException("Preference")
        _preference = editedPreference
        _hasCase = hasCase
        Me.InitializeComponent()
       oldUnits = _preference.Units
    End Sub

    ''' <summary>
    ''' Fills the controls and grids, then sets the slider from Priority.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)

        InitializeControls()
        Me.PopulateGrids()
        ' We assign this after OnInitialized, as we bind to a variable here that only gets created after InitializeComponent is invoked.
        Me.s1.Value = CType(_preference.Priority, Integer)

        ' The handler is attached only after the initial value is set, so loading the slider does
        ' not write Priority back.
        AddHandler Me.s1.ValueChanged, AddressOf s1_ValueChanged
    End Sub

    ''' <summary>
    ''' Row order in each table is a contract with SaveData and SaveDefaultPreferencesSettings,
    ''' which read column 1 by fixed row index. Databases are 0 components, 1 schedules, 2 fittings;
    ''' import/export rows 0–2 are Access, Excel, XML imports and 3–5 the matching exports. Adding
    ''' or reordering rows requires changing both readers.
    ''' </summary>
    Private Sub PopulateGrids()
        ' databases grid
        Dim settingsTable As New DataTable()
        ' Column 0 holds a localized label; column 1 holds the path that the grid edits.
        settingsTable.Columns.Add("Database", GetType(System.String))
        settingsTable.Columns.Add("File", GetType(System.String))
        Dim row As DataRow = settingsTable.NewRow()
        row(0) = FnetResources.Resources.Preference_DatabaseComponents
        row(1) = _preference.DatabaseComponents
        settingsTable.Rows.Add(row)
        row = settingsTable.NewRow()
        row(0) = FnetResources.Resources.Preference_DatabaseSchedules
        row(1) = _preference.DatabaseSchedules
        settingsTable.Rows.Add(row)
        row = settingsTable.NewRow()
        row(0) = FnetResources.Resources.Preference_DatabaseFittings
        row(1) = _preference.DatabaseFittings
        settingsTable.Rows.Add(row)
        databasesGrid.DataSource = settingsTable.DefaultView

        ' reports grid
        settingsTable = New DataTable()
        settingsTable.Columns.Add("Report", GetType(System.String))
        settingsTable.Columns.Add("File", GetType(System.String))
        row = settingsTable.NewRow()
        row(0) = FnetResources.Resources.Preference_ReportFormatFile
        row(1) = _preference.ReportFormatFile
        settingsTable.Rows.Add(row)
        reportsGrid.DataSource = settingsTable.DefaultView


        ' import/export grid
        settingsTable = New DataTable()
        settingsTable.Columns.Add("Definition", GetType(System.String))
        settingsTable.Columns.Add("File", GetType(System.String))
        ' True on the three import rows and False on the three export rows.
        settingsTable.Columns.Add("IsImport", GetType(Boolean))
        row = settingsTable.NewRow()
        row(0) = FnetResources.Resources.Preference_ImportDefAccess
        ' File.Exists is False for an empty, Nothing or unreachable path, so any of those is
        ' replaced by the default definition file.
        If Not FileExists(_preference.ImportDefAccess) Then _preference.ImportDefAccess = FnetResources.ResourceHelper.DefaultDefinitionFileForAccessImport
        row(1) = _preference.ImportDefAccess
        row(2) = True
        settingsTable.Rows.Add(row)
        row = settingsTable.NewRow()
        row(0) = FnetResources.Resources.Preference_ImportDefExcel
        If Not FileExists(_preference.ImportDefExcel) Then _preference.ImportDefExcel = FnetResources.ResourceHelper.DefaultDefinitionFileForExcelImport
        row(1) = _preference.ImportDefExcel
        row(2) = True
        settingsTable.Rows.Add(row)
        row = settingsTable.NewRow()
        row(0) = FnetResources.Resources.Preference_ImportDefXML
        If Not FileExists(_preference.ImportDefXML) Then _preference.ImportDefXML = FnetResources.ResourceHelper.DefaultDefinitionFileForXMLImport
        row(1) = _preference.ImportDefXML
        row(2) = True
        settingsTable.Rows.Add(row)

        row = settingsTable.NewRow()
        row(0) = FnetResources.Resources.Preference_ExportDefAccess
        If Not FileExists(_preference.ExportDefAccess) Then _preference.ExportDefAccess = FnetResources.ResourceHelper.DefaultDefinitionFileForAccessExport
        row(1) = _preference.ExportDefAccess
        row(2) = False
        settingsTable.Rows.Add(row)
        row = settingsTable.NewRow()
        row(0) = FnetResources.Resources.Preference_ExportDefExcel
        If Not FileExists(_preference.ExportDefExcel) Then _preference.ExportDefExcel = FnetResources.ResourceHelper.DefaultDefinitionFileForExcelExport
        row(1) = _preference.ExportDefExcel
        row(2) = False
        settingsTable.Rows.Add(row)
        row = settingsTable.NewRow()
        row(0) = FnetResources.Resources.Preference_ExportDefXML
        If Not FileExists(_preference.ExportDefXML) Then _preference.ExportDefXML = FnetResources.ResourceHelper.DefaultDefinitionFileForXMLExport
        row(1) = _preference.ExportDefXML
        row(2) = False
        settingsTable.Rows.Add(row)
        importExportGrid.DataSource = settingsTable.DefaultView
    End Sub

    ''' <summary>
    ''' Closes only when saving succeeds, but the backup timer is refreshed in either case.
    ''' </summary>
    Private Sub OK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Me.SaveData Then Me.Close()
        FlarenetApplication.Instance.RefreshBackupTimer()
    End Sub

    ''' <summary>
    ''' Returns False and leaves the preference's paths untouched when validation or SaveValues
    ''' fails. Otherwise each path is read as DataView(row)(column); for example,
    ''' settingsTable(2)(1) on the databases view is the fittings file.
    ''' </summary>
    Private Function SaveData() As Boolean

        If Me.ValidateAndSaveValues Then
            Dim settingsTable As DataView

            ' databases grid
            settingsTable = DirectCast(Me.databasesGrid.DataSource, DataView)
            _preference.DatabaseComponents = CType(settingsTable(0)(1), String)
            _preference.DatabaseSchedules = CType(settingsTable(1)(1), String)
            _preference.DatabaseFittings = CType(settingsTable(2)(1), String)

            ' reports grid
            settingsTable = DirectCast(Me.reportsGrid.DataSource, DataView)
            _preference.ReportFormatFile = CType(settingsTable(0)(1), String)

            ' import/export grid
            settingsTable = DirectCast(Me.importExportGrid.DataSource, DataView)
            _preference.ImportDefAccess = CType(settingsTable(0)(1), String)
            _preference.ImportDefExcel = CType(settingsTable(1)(1), String)
            _preference.ImportDefXML = CType(settingsTable(2)(1), String)
            _preference.ExportDefAccess = CType(settingsTable(3)(1), String)
            _preference.ExportDefExcel = CType(settingsTable(4)(1), String)
            _preference.ExportDefXML = CType(settingsTable(5)(1), String)

            ' The conversion must run while oldUnits still holds the source set. oldUnits is
            ' replaced afterwards, so saving again in the same dialog with the same box value
            ' finds the two equal and does not convert the history a second time.
            If oldUnits <> UnitsFlareNetEditBox.Value Then
                UpdateDynamicData()
                oldUnits = CType(UnitsFlareNetEditBox.Value, en_Units)
                ' Published after conversion, so data-logger views refresh with values already in
                ' the new unit set.
                Me.MainWindow.EventAggregator.GetEvent(Of UpdateDataLoggerUIEvent)().Publish(New EventArgs())
            End If

            Return True
        End If
        Return False
    End Function

    ' changing the units from SI to ENGLISH in the case of dataloggers with options Save to file and Save to variable 
    ' is done in the RecordEvent method - but RecordEvent is called only if there is an active event - or when the simulation
    ' is done - So, if we save a non active case we need to change the datalogger units - However - once the events in a case are
    ' deleted - we already lost the old units - and if the user saves the case with no events the PerformChageDataLogger will never be called 
    ' So - as a solution - the preference editor will change immediately the datalogger units and its values so if there are no events the data will be
    ' correct on save
    Private Sub UpdateDynamicData()
        ' Nothing is converted when no case exists. Each history list is rebuilt in the same
        ' order, converting every value by its variable's unit type from oldUnits to the unit set
        ' chosen in the edit box.
        If (FlarenetApplication.Instance.IsCaseExists) Then
            Dim dataLoggers As ObservableCollection(Of FlarenetFramework.DataLoggerObject) = FlarenetApplication.Instance.GetSolver().Dynamic.ListDataLoggerObjects
            For Each currentDataLogger As FlarenetFramework.DataLoggerObject In dataLoggers
                For Each varHistory In currentDataLogger.VariableHistoryList
                    Dim unitType As FlarenetFramework.Common.en_UnitEnum = varHistory.VariableReference.UnitType
                    Dim convertedList As New FlarenetFramework.myListOfDouble
                    For Each datum As Double In varHistory.Histrory
                        convertedList.Add(FlarenetFramework.UnitConversion.ConvertValueBetweenTwoUnitSets(datum, unitType, oldUnits, CType(UnitsFlareNetEditBox.Value, en_Units)))
                    Next
                    ' The converted list replaces the old one instead of changing values in place.
                    varHistory.Histrory = convertedList
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Saves into the edited preference first; the defaults are written only if that save succeeds.
    ''' </summary>
    Private Sub SetDefault_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim errorMessage As String = String.Empty

        If Me.SaveData() Then
            FlarenetApplication.Instance.RefreshBackupTimer()
            Me.SaveDefaultPreferencesSettings()
        End If
    End Sub

    ''' <summary>
    ''' Overwrites the application's default preferences with the edited values, persists them and
    ''' confirms with a message box.
    ''' </summary>
    Private Sub SaveDefaultPreferencesSettings()
        Dim defaultPreferencesSettings As Preference = FlarenetApplication.Instance.DefaultPreferences

        'Copying all the preference values 
        defaultPreferencesSettings.CopyFrom(_preference)

        ' databases grid
        Dim settingsTable As DataView = DirectCast(Me.databasesGrid.DataSource, DataView)
        ' The grid paths are assigned explicitly after CopyFrom, so the defaults receive the grid
        ' values whatever CopyFrom copies. The row indices are the same as in SaveData.
        defaultPreferencesSettings.DatabaseComponents = CType(settingsTable(0)(1), String)
        defaultPreferencesSettings.DatabaseSchedules = CType(settingsTable(1)(1), String)
        defaultPreferencesSettings.DatabaseFittings = CType(settingsTable(2)(1), String)

        ' reports grid
        settingsTable = DirectCast(reportsGrid.DataSource, DataView)
        defaultPreferencesSettings.ReportFormatFile = CType(settingsTable(0)(1), String)

        ' import/export grid
        settingsTable = DirectCast(importExportGrid.DataSource, DataView)
        defaultPreferencesSettings.ImportDefAccess = CType(settingsTable(0)(1), String)
        defaultPreferencesSettings.ImportDefExcel = CType(settingsTable(1)(1), String)
        defaultPreferencesSettings.ImportDefXML = CType(settingsTable(2)(1), String)
        defaultPreferencesSettings.ExportDefAccess = CType(settingsTable(3)(1), String)
        defaultPreferencesSettings.ExportDefExcel = CType(settingsTable(4)(1), String)
        defaultPreferencesSettings.ExportDefXML = CType(settingsTable(5)(1), String)

        'Copying the preference setting
        defaultPreferencesSettings.SaveSettings()
        ' Runs after SaveSettings, using the same default preference object.
        XmlUtility.UpdateVariableFormatFile(defaultPreferencesSettings)
        Dim message As String = ResourcesMessage.Message_Preference_Saved
        MessageBox.Show(message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer)
    End Sub

    ''' <summary>
    ''' Validation runs first. If it yields any text, this returns False without showing a box here.
    ''' Only messages from SaveValues are shown, as an error box. Both checks depend on AppendLine
    ''' updating message.
    ''' </summary>
    Private Function ValidateAndSaveValues() As Boolean
        Dim message As String = String.Empty
        'Validate all the edit boxes 
        AppendLine(message, Me.ValidateData(_preference, Me.GetAllEditBoxes()))
        If Not String.IsNullOrEmpty(message) Then
            Return False
        End If
        AppendLine(message, Me.SaveValues())
        If String.IsNullOrEmpty(message) Then
            Return True
        End If
        MessageBox.Show(message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
        Return False
    End Function
   

    ''' <summary>
    ''' The font dialog starts from the current PFD font. Size is converted to Integer with VB
    ''' rounding, so 10.5 becomes 10 (half to even).
    ''' </summary>
    Private Sub ChangeFont_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim aFontDialog As New Forms.FontDialog
        aFontDialog.Font = New System.Drawing.Font(_preference.PfdFontName, _preference.PfdFontSize, _preference.PfdFontStyle)
        aFontDialog.Color = _preference.PfdFontColor
        aFontDialog.ShowColor = True
        If aFontDialog.ShowDialog() = Forms.DialogResult.OK Then
            _preference.PfdFontName = aFontDialog.Font.Name
            _preference.PfdFontStyle = aFontDialog.Font.Style
            _preference.PfdFontSize = CType(aFontDialog.Font.Size, Integer)
            ' Red is reserved, so choosing it asks for confirmation, with Cancel as the default
            ' button. Other colours are accepted directly. Name, style and size are kept even when
            ' red is declined.
            If aFontDialog.Color <> System.Drawing.Color.Red OrElse
             Forms.MessageBox.Show(ResourcesMessage.Message_Reserved_Color, "Contoso Flare System Analyzer V12", Forms.MessageBoxButtons.OKCancel, Forms.MessageBoxIcon.Question, Forms.MessageBoxDefaultButton.Button2) = Forms.DialogResult.OK Then
                _preference.PfdFontColor = aFontDialog.Color
            End If
        End If
    End Sub

   ''' <summary>
   ''' Opens a modal formats dialog whose view model edits the same preference and can close the
   ''' dialog through CloseWindowRequested. After it returns, a results-format change is announced
   ''' through the preference.
   ''' </summary>
   Private Sub EditFormats_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim dialog As New VariableFormatsDialog()
        Dim viewModel As New VariableFormatsDialogViewModel(dialog, _preference)
        AddHandler viewModel.CloseWindowRequested, AddressOf dialog.Close
        dialog.DataContext = viewModel
        dialog.Owner = Me
        dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        dialog.ShowInTaskbar = False
        dialog.ShowDialog()
        If viewModel.IsrResultFormatChanged Then
            _preference.RaiseResultsFormatChanged()
       End If

    End Sub

    Private Sub DatabaseBrowse_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' Takes the first TextBox in the same Panel as the clicked button; the button's parent
        ' must be a Panel or the cast throws.
        Dim foundTextBox As TextBox = DirectCast(DirectCast(sender, FrameworkElement).Parent, Panel).Children.OfType(Of TextBox)().FirstOrDefault()
            If foundTextBox IsNot Nothing Then
                Dim openDialog As Forms.OpenFileDialog = New Forms.OpenFileDialog
                openDialog.Title = "Select file"
                openDialog.InitialDirectory = AppDomain.CurrentDomain.BaseDirectory
            openDialog.Filter = "Database File(*.mdb)|*.mdb"
            openDialog.RestoreDirectory = True
                Dim result As Forms.DialogResult = openDialog.ShowDialog
                If result = Forms.DialogResult.OK Then
                foundTextBox.Text = openDialog.FileName
                ' TextBox.Text bindings update on lost focus by default, so the source is pushed
                ' explicitly to put the path into the grid row at once. This requires a binding on
                ' Text.
                foundTextBox.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                End If
            End If
    End Sub

    Private Sub ReportBrowse_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim foundTextBox As TextBox = DirectCast(DirectCast(sender, FrameworkElement).Parent, Panel).Children.OfType(Of TextBox)().FirstOrDefault()
        If foundTextBox IsNot Nothing Then
            Dim openDialog As Forms.OpenFileDialog = New Forms.OpenFileDialog
            openDialog.Title = "Select file"
            openDialog.InitialDirectory = AppDomain.CurrentDomain.BaseDirectory
            openDialog.Filter = "Report Format File(*.xml)|*.xml"
            openDialog.RestoreDirectory = True
            Dim result As Forms.DialogResult = openDialog.ShowDialog
            If result = Forms.DialogResult.OK Then
                foundTextBox.Text = openDialog.FileName
                foundTextBox.GetBindingExpression(TextBox.TextProperty).UpdateSource()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same lookup as the other browse handlers. The button's Tag chooses the file filter.
    ''' </summary>
    Private Sub ImportExportBrowse_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim senderButton As FrameworkElement = DirectCast(sender, FrameworkElement)
        Dim foundTextBox As TextBox = DirectCast(senderButton.Parent, Panel).Children.OfType(Of TextBox)().FirstOrDefault()
        If foundTextBox IsNot Nothing Then
            Dim openDialog As Forms.OpenFileDialog = New Forms.OpenFileDialog
            openDialog.Title = "Select file"
            openDialog.InitialDirectory = AppDomain.CurrentDomain.BaseDirectory
            ' A Tag of True gives the import filter (.fni); False or Nothing gives the export
            ' filter (.fne).
            If senderButton.Tag = True Then
                openDialog.Filter = "Report Format File(*.fni)|*.fni"
            Else
                openDialog.Filter = "Report Format File(*.fne)|*.fne"
            End If
            openDialog.RestoreDirectory = True
            Dim result As Forms.DialogResult = openDialog.ShowDialog
            If result = Forms.DialogResult.OK Then
                foundTextBox.Text = openDialog.FileName
                foundTextBox.GetBindingExpression(TextBox.TextProperty).UpdateSource()
            End If
        End If
    End Sub

    ''' <summary>
    ''' False for a Nothing, empty or inaccessible path as well as a missing file.
    ''' </summary>
    Private Function FileExists(path As String) As Boolean
        If File.Exists(path) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' The slider value is rounded half to even (4.5 becomes 4) and cast to DispatcherPriority
    ''' without a range check.
    ''' </summary>
    Private Sub s1_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        Dim priority As Integer = CInt(Me.s1.Value)
        Me._preference.Priority = CType(priority, DispatcherPriority)
    End Sub
End Class
