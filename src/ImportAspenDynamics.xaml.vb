' Window that runs an import from a model file plus a matching properties file. The user picks
' both files, opens the model to list its snapshots, loads one snapshot into a grid, then
' confirms. All work goes through one importer object created at initialisation and shared with
' the embedded user control. The importer's events feed that control's progress label and this
' window's handlers. Controls are enabled step by step: Open needs both paths, Load Snapshot needs
' a successful read, and OK needs a loaded snapshot, while choosing a new file resets every later
' stage and clears the importer.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Infragistics.Windows.DataPresenter
Imports FlarenetFramework
Imports FnetUtilities
Imports FnetResources
Imports System.IO
Imports System.Globalization

Public Class ImportAspenDynamics

    Inherits ImportSourcesBase


    '#Region "Methods"

    Protected Overrides Sub OnInitialized(e As EventArgs)

        MyBase.OnInitialized(e)

        ' The importer is created once here; every other method uses or casts this instance, so it
        ' must exist before any click handler runs.
        Me.importSources = New FlarenetFramework.ImportAspenDynamics
        AddHandler Me.importSources.ProgressEvent, AddressOf Me.UCAspenDynamics.LabelUpdate
        AddHandler Me.importSources.AddUOToPFD, AddressOf Me.AddUOToPFDImport
        AddHandler Me.importSources.DeleteUOFromPFD, AddressOf Me.DeleteUOFromPFDImported
        AddHandler Me.importSources.UpdateStatus, AddressOf Me.RaiseUpdateStatusEvent
        AddHandler Me.importSources.UnrecognizedPureComponent, AddressOf Me.RaiseUnrecognizedPureComponentEvent

        ' The user control gets the same importer, so its grid, scenario list and OK handling work
        ' on the same data this window reads and clears.
        Me.UCAspenDynamics.importSources = Me.importSources

        'Populate the list with the default scenarios
        Me.UCAspenDynamics.PopulateListViewScenarios()
        'Disable browsing
        Me.UltraTextEditorBrowse.IsEnabled = False
        ' Both path boxes stay disabled, so paths only arrive through the browse dialogs, which
        ' also reset the later stages.
        Me.UltraTextEditorPropertiesBrowse.IsEnabled = False

        'disable open button, load snapshot button, save, open and ok
        Me.EnableLoadSnapshot(False)
        EnableOpenButton(False)
        Me.UCAspenDynamics.EnableSaveAndLoad(False)
        Me.UCAspenDynamics.EnableOK(False)
        ' Binding an initial table now makes the grid's DataSource a DataView before
        ' InitialiseControls casts it and clears its rows.
        Me.BindGrid()

    End Sub

    Private Sub UltraButtonModelBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonModelBrowse.Click

        ' The first filter entry accepts both model extensions, and the same two extensions are
        ' checked again when opening.
        Dim filter As String = String.Format(CultureInfo.InvariantCulture, "Aspen Dynamics Files (*.dynf,*.dynd)|*.dynf;*.dynd|Aspen Dynamics Files (*.dynf)|*.dynf|Aspen Dynamics Documents (*.dynd)|*.dynd")

        Dim sCaption As String = FnetResources.Resources.ImportAspenDynamcis_AspenDynamicsModelFile
        Dim fileName As String = Me.UCAspenDynamics.GetFileName(sCaption, filter, True)

        If (String.IsNullOrEmpty(fileName) = False) Then
            Me.UltraTextEditorBrowse.Text = fileName
            ' Guessing the properties file before InitialiseControls lets CheckOpenStatus enable
            ' Open at once when a match is found.
            Me.UpdatePropFileName()

            Me.InitialiseControls()
        End If

    End Sub

    Private Sub UltraButtonModelOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonModelOpen.Click

        ' Both class keys must be registered under the classes root before anything is read;
        ' otherwise only an error box is shown.
        If (Me.ClassKeyExists("Apwn.Document") And Me.ClassKeyExists("AD Application")) Then


            Try

                ' Each check below fails silently: a missing file or a wrong extension leaves the
                ' window unchanged with no message.
                If (String.IsNullOrEmpty(Me.UltraTextEditorBrowse.Text) = False AndAlso File.Exists(Me.UltraTextEditorBrowse.Text) = True) Then

                    If (Path.GetExtension(Me.UltraTextEditorBrowse.Text).ToLower = ".dynf" OrElse Path.GetExtension(Me.UltraTextEditorBrowse.Text).ToLower = ".dynd") Then

                        If (String.IsNullOrEmpty(Me.UltraTextEditorPropertiesBrowse.Text) = False AndAlso File.Exists(Me.UltraTextEditorPropertiesBrowse.Text) = True) Then
                            If (Path.GetExtension(Me.UltraTextEditorPropertiesBrowse.Text).ToLower = ".apw" OrElse Path.GetExtension(Me.UltraTextEditorPropertiesBrowse.Text).ToLower = ".bkp") Then

                                Me.Cursor = Cursors.AppStarting

                                ' The importer takes the file names and combo indices from the UI
                                ' right before reading.
                                Me.SetInitialValues()
                                If Me.importSources.ReadData = True Then
                                    ' On success the snapshot names fill the combo and Load
                                    ' Snapshot is enabled; a False result leaves that button
                                    ' disabled.
                                    Me.InitialSnapshot(DirectCast(Me.importSources, FlarenetFramework.ImportAspenDynamics).SnapShotList)
                                    Me.EnableLoadSnapshot(True)
                                End If

                            End If
                        End If
                    End If
                End If

            Catch aex As FlarenetFramework.Exceptions.ApplicationException

                ' Importer errors get a titled error box, while any other exception only shows its
                ' message.
                MessageBox.Show(aex.Message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As Exception

                MessageBox.Show(ex.Message)

            Finally

                ' This runs after success, failure or exception, so the progress text and busy
                ' cursor never stay behind.
                Me.UCAspenDynamics.UltraLabelProgress.Content = String.Empty
                Me.Cursor = Cursors.Arrow

            End Try

        Else


            MessageBox.Show(FnetResources.Resources.ADynNotInstalled, "Aspen Flare System Analyzer V12", MessageBoxButton.OK, MessageBoxImage.Error)

        End If
    End Sub

    ''' <summary>
    ''' Opens the key and disposes it at once; a key other than Nothing means the class is
    ''' registered.
    ''' </summary>
    Private Function ClassKeyExists(ByVal keyName As String) As Boolean
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(keyName)
            Return key IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' Looks for a properties file with the model's base name, first beside the model and then one
    ''' folder up, trying .bkp before .apw at each level. Example: C:\a\b\m.dynf tries C:\a\b\m.bkp,
    ''' C:\a\b\m.apw, C:\a\m.bkp, then C:\a\m.apw; if none exists the box stays empty.
    ''' </summary>
    Private Sub UpdatePropFileName()

        ' Cleared first so a match left over from an earlier model never survives.
        UltraTextEditorPropertiesBrowse.Text = String.Empty

        Dim propFileName As String = String.Empty
        Dim thisFileName As String = String.Empty
        Dim tempFileName As String = String.Empty

        thisFileName = UltraTextEditorBrowse.Text
        tempFileName = Path.GetFileName(UltraTextEditorBrowse.Text)

        ' There are at most two passes: 2 stands for the model's own folder and 1 for the level
        ' above.
        Dim skipTimes As Integer = 2

        While (skipTimes > 0)
            propFileName = Path.ChangeExtension(thisFileName, ".bkp")
            If (File.Exists(propFileName)) Then
                UltraTextEditorPropertiesBrowse.Text = propFileName
                Exit Sub
            End If
            propFileName = Path.ChangeExtension(thisFileName, ".apw")
            If (File.Exists(propFileName)) Then
                UltraTextEditorPropertiesBrowse.Text = propFileName
                Exit Sub
            End If

            ' After the second pass the loop ends.
            If (skipTimes = 1) Then
                skipTimes = 0
            Else
                ' A bare name without a backslash has no folder to climb to, so the search stops
                ' after the first pass.
                If (thisFileName.LastIndexOf("\") = -1) Then
                    skipTimes = 0
                Else
                    thisFileName = Path.GetDirectoryName(thisFileName)
                    ' GetDirectoryName gives the model's folder, and cutting at its last backslash
                    ' gives that folder's parent. The original file name is joined back onto it
                    ' before the extensions are swapped.
                    thisFileName = Path.Combine(thisFileName.Substring(0, thisFileName.LastIndexOf("\")), tempFileName)
                    skipTimes = 1
                End If
            End If

        End While

    End Sub

    Private Sub UltraButtonPropertiesBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonPropertiesBrowse.Click

        Dim filter As String = String.Format(CultureInfo.InvariantCulture, "Aspen Plus Files (*.apw,*.bkp)|*.apw;*.bkp|Aspen Plus Files (*.apw)|*.apw|Aspen Plus Backup Files (*.bkp)|*.bkp")
        Dim sCaption As String = FnetResources.Resources.ImportAspenDynamics_AspenPlusPropertiesFile
        Dim fileName As String = Me.UCAspenDynamics.GetFileName(sCaption, filter, True)

        If (String.IsNullOrEmpty(fileName) = False) Then
            ' A chosen properties file replaces any guessed one; unlike the model browse, no
            ' guessing runs here.
            Me.UltraTextEditorPropertiesBrowse.Text = fileName

            Me.InitialiseControls()
        End If

    End Sub

    ''' <summary>
    ''' Called whenever either path changes, because any snapshot list, grid rows or importer data
    ''' belong to the previous files.
    ''' </summary>
    Private Sub InitialiseControls()

        'Reset Open status
        Me.CheckOpenStatus()

        'Reset Snapshot status
        Me.EnableLoadSnapshot(False)
        'Reset Snapshot 
        Me.ClearSnapshotCombo()

        ' Empties the rows of the table behind the grid instead of replacing the view, so the
        ' grid's binding stays in place.
        CType(Me.UCAspenDynamics.UltraGrid1.DataSource, DataView).Table.Rows.Clear()

        ' Drops whatever the importer read from the earlier files.
        Me.importSources.Clear()
        Me.UCAspenDynamics.EnableOK(False)

    End Sub

    Private Sub ClearSnapshotCombo()
        Me.UltraComboEditorSnapshot.ItemsSource = Nothing
        Me.UltraComboEditorSnapshot.Text = String.Empty
    End Sub

    Private Sub UltraButtonLoadSnapshot_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonLoadSnapshot.Click

        Try

            Dim aspenDynamicsImport As FlarenetFramework.ImportAspenDynamics = CType(Me.importSources, FlarenetFramework.ImportAspenDynamics)

            ' With an empty snapshot list there is no selection, so the click does nothing.
            If UltraComboEditorSnapshot.SelectedIndex > -1 Then

                Me.Cursor = Cursors.AppStarting

                ' ReadSnapshot is called only after the selected snapshot and location indices are
                ' set on the importer.
                aspenDynamicsImport.SnapShotIndex = Me.UltraComboEditorSnapshot.SelectedIndex
                aspenDynamicsImport.LocationIndex = UltraComboEditorLocation.SelectedIndex
                If aspenDynamicsImport.ReadSnapshot() = True Then
                    ' Only a successful read rebinds the grid and enables save/load and OK, so in
                    ' this window OK cannot be pressed before a snapshot is loaded.
                    Me.UCAspenDynamics.BindGrid()

                    Me.UCAspenDynamics.EnableSaveAndLoad(True)
                    Me.UCAspenDynamics.EnableOK(True)

                End If
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally

            Me.UCAspenDynamics.UltraLabelProgress.Content = String.Empty
            Me.Cursor = Cursors.Arrow

        End Try

    End Sub

    Private Sub BindGrid()
        ' The grid's source is the default view of the table the importer builds for argument 0;
        ' the user control then applies its own binding.
        Me.UCAspenDynamics.UltraGrid1.DataSource = Me.importSources.ConstructTable(0).DefaultView
        Me.UCAspenDynamics.BindGrid()

    End Sub

    Private Sub SetInitialValues()
        ' Copies both paths and both combo selections into the importer; SelectedIndex is -1 when
        ' a combo has no selection.
        With DirectCast(Me.importSources, FlarenetFramework.ImportAspenDynamics)
            .ModelFileName = Me.UltraTextEditorBrowse.Text
            .PropertiesFileName = Me.UltraTextEditorPropertiesBrowse.Text
            .SnapShotIndex = Me.UltraComboEditorSnapshot.SelectedIndex
            .LocationIndex = Me.UltraComboEditorLocation.SelectedIndex
        End With
    End Sub

    Private Sub InitialSnapshot(ByVal snaplist As Generic.List(Of String))

        ' Resetting to Nothing first makes the combo rebind even if the same list object is passed
        ' again.
        Me.UltraComboEditorSnapshot.ItemsSource = Nothing

        Me.UltraComboEditorSnapshot.ItemsSource = snaplist

        ' Selecting the first snapshot lets Load Snapshot work without a manual pick; an empty
        ' list leaves no selection.
        If snaplist.Count > 0 Then
            Me.UltraComboEditorSnapshot.SelectedIndex = 0
        End If

    End Sub

    Private Sub EnableOpenButton(ByVal status As Boolean)
        Me.UltraButtonModelOpen.IsEnabled = status
    End Sub

    Private Sub EnableLoadSnapshot(ByVal status As Boolean)
        Me.UltraButtonLoadSnapshot.IsEnabled = status
    End Sub

    ''' <summary>
    ''' This only ever enables Open and never disables it, so the button stays enabled once both
    ''' boxes have been filled.
    ''' </summary>
    Private Sub CheckOpenStatus()
        'if both open&properties boxes are not empty the enable open button
        If (Not String.IsNullOrEmpty(Me.UltraTextEditorBrowse.Text) AndAlso Not String.IsNullOrEmpty(Me.UltraTextEditorPropertiesBrowse.Text)) Then
            Me.EnableOpenButton(True)
        End If
    End Sub

    Private Sub AspenDynamics_OkClick(ByVal sender As Object, ByVal e As EventArgs) Handles UCAspenDynamics.OKClickEvent
        'Close the window as OK was selected
        Me.DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs the actual import for the scenarios selected in the user control, and does nothing but
    ''' clear the importer when none are selected.
    ''' </summary>
    Public Overrides Sub ImportSourceData()

        'check if any scenario is selected
        If (Me.UCAspenDynamics.UltraListViewScenarios.SelectedItems.Count <> 0) Then

            ' Settings are refreshed from the UI and the selected scenarios are pushed to the
            ' importer before extraction.
            Me.SetInitialValues()
            Me.UCAspenDynamics.SetScenariosSelected()
            Dim bErrors As Boolean

            ' ExtractData returns True when errors occurred; the status event is raised either
            ' way, and the error box follows it.
            bErrors = Me.importSources.ExtractData()
            Me.importSources.RaiseUpdateStatusEvent()
            If bErrors Then

                MessageBox.Show(ResourcesMessage.Message_Import_SourceControl_Error, ResourcesMessage.Message_ImportError_Caption, MessageBoxButton.OK, MessageBoxImage.Error)

            End If

        End If
        ' The importer is cleared whether or not anything was imported, so its data never outlives
        ' one import call.
        Me.importSources.Clear()

    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Cleanup only happens when the window closes through Cancel; closing through OK leaves
        ' the importer's data in place.
        If (Me.UCAspenDynamics.CloseFromCancel = True) Then
            'Close from the Cancel button  
            Me.importSources.Clear()
            Me.DialogResult = False
        End If

    End Sub

    '#End Region

End Class
