' Imports System.ComponentModel is the first line of a dialog that picks a model file, reads it
' through a FlarenetFramework.ImportAspenPlus importer and shows the importer's table in the grid
' of the embedded UCAspenPlus control before importing. The dialog and UCAspenPlus share one
' importer: SetInitialValues copies the form's choices into it, ReadData fills it, and ExtractData
' pushes the selected scenarios out. Browse resets the grid and the importer. Open checks the
' registry and then calls RefreshGrid. Switching the option set rebuilds the table for the other
' mode. ImportSourceData is called from outside once OK has closed the dialog.
Imports System.ComponentModel
Imports System.Globalization
Imports Infragistics.Windows.Editors
Imports FlarenetFramework.Utilities
Imports FlarenetFramework.Exceptions
Imports Microsoft.Win32
Imports FnetResources
Imports System.Windows.Input
Imports System.Windows
Imports System.Data
Imports System.IO

''' <summary>
''' Interaction logic for ImportAspenPlus.xaml
''' </summary>
Public Class ImportAspenPlus
    Inherits ImportSourcesBase

    Public Sub New()
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Creates the importer and routes its progress to the control's label. Its other callbacks go
    ''' to base-class relays, which re-raise them to the owner. Browse, Open, Save/Load and OK all
    ''' start disabled, so a path must be chosen and opened first.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As System.EventArgs)
        MyBase.OnInitialized(e)
        ' bind grid
        importSources = New FlarenetFramework.ImportAspenPlus()
        AddHandler Me.importSources.ProgressEvent, AddressOf UCAspenPlus.LabelUpdate
        AddHandler importSources.AddUOToPFD, AddressOf Me.AddUOToPFDImport
        AddHandler importSources.DeleteUOFromPFD, AddressOf Me.DeleteUOFromPFDImported
        AddHandler importSources.UpdateStatus, AddressOf Me.RaiseUpdateStatusEvent
        AddHandler importSources.UnrecognizedPureComponent, AddressOf RaiseUnrecognizedPureComponentEvent

        ' The control keeps a reference to this same importer, so its scenario list, grid and
        ' save/load act on the data this dialog reads.
        UCAspenPlus.importSources = Me.importSources

        UCAspenPlus.PopulateListViewScenarios()
        Me.UltraTextEditorBrowse.IsEnabled = False
        Me.EnableOpenButton(False)
        UCAspenPlus.EnableSaveAndLoad(False)
        UCAspenPlus.EnableOK(False)
        ' Builds the empty table layout for the current option before any file is read.
        BindGrid()
    End Sub

    Private Sub UltraButtonBrowse_Click(sender As System.Object, e As System.EventArgs) Handles UltraButtonBrowse.Click
        Dim strFileFilter As String = String.Format(CultureInfo.InvariantCulture, "Aspen Plus Files (*.apw,*.bkp)|*.apw;*.bkp|Aspen Plus Documents (*.apw)|*.apw|Aspen Plus Backup Files (*.bkp)|*.bkp")
        Dim FilePath As String = UCAspenPlus.GetFileName(FnetResources.Resources.ImportAspenPlus_AspenPlusModelFile, strFileFilter, True)
        ' An empty result leaves the current path, grid and buttons as they were.
        If Not String.IsNullOrEmpty(FilePath) Then
            Me.UltraTextEditorBrowse.Text = FilePath
            ' A new file drops the rows and buffered data of the previous one, and Save/Load and OK
            ' stay off until Open reads data again.
            ClearTableRows()
            importSources.Clear()
            Me.EnableOpenButton(True)
            UCAspenPlus.EnableSaveAndLoad(False)
            UCAspenPlus.EnableOK(False)
        End If
    End Sub

    Private Sub UltraButtonOpen_Click(sender As System.Object, e As System.EventArgs) Handles UltraButtonOpen.Click
        ' Open continues only when this document class key exists under HKEY_CLASSES_ROOT;
        ' otherwise an error box is shown and nothing is read.
        Dim aplusKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Apwn.Document")

        If aplusKey Is Nothing Then
            MessageBox.Show(FnetResources.Resources.AplusNotInstalled,
                            "Aspen Flare System Analyzer V12",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Return

        End If

        ' The key is only probed for existence, so it is closed at once.
        aplusKey.Close()
        RefreshGrid()
    End Sub

    ''' <summary>
    ''' A checked option set maps to index 0 and an unchecked one to 1, and the importer builds its
    ''' table for that index. The data source and field layouts are cleared first so the grid takes
    ''' its columns from the new table rather than the previous layout.
    ''' </summary>
    Private Sub BindGrid()
        Dim streamsPRBIndex As Integer

        If UltraOptionSet1.IsChecked.GetValueOrDefault() Then streamsPRBIndex = 0 Else streamsPRBIndex = 1
        UCAspenPlus.UltraGrid1.DataSource = Nothing
        UCAspenPlus.UltraGrid1.FieldLayouts.Clear()
        UCAspenPlus.UltraGrid1.DataSource = importSources.ConstructTable(streamsPRBIndex).DefaultView
        UCAspenPlus.BindGrid()
    End Sub

    ''' <summary>
    ''' Must run before ReadData or ExtractData so the importer uses the current path, mode and
    ''' location rather than stale values.
    ''' </summary>
    Private Sub SetInitialValues()
        Dim AspenPlusImport As FlarenetFramework.ImportAspenPlus = importSources
        AspenPlusImport.ModelFileName = Me.UltraTextEditorBrowse.Text
        If UltraOptionSet1.IsChecked.GetValueOrDefault() Then AspenPlusImport.StreamsOrPRBIndex = 0 Else AspenPlusImport.StreamsOrPRBIndex = 1
        AspenPlusImport.LocationIndex = UltraComboEditorLocation.SelectedIndex
    End Sub

    ''' <summary>
    ''' The IsInitialized guard ignores check events raised while the XAML loads, before the
    ''' importer exists. Location controls appear only for index 0; Hidden keeps their layout space.
    ''' The grid is rebuilt for the new mode and reread only when the importer reports a source
    ''' object.
    ''' </summary>
    Private Sub UltraOptionSet1_ValueChanged(sender As System.Object, e As System.EventArgs) Handles UltraOptionSet1.Checked, UltraOptionSet1.Unchecked
        If Me.IsInitialized Then
            If UltraOptionSet1.IsChecked.GetValueOrDefault() Then
                UltraLabelLocation.Visibility = Visibility.Visible
                UltraComboEditorLocation.Visibility = Visibility.Visible
            Else
                UltraLabelLocation.Visibility = Visibility.Hidden
                UltraComboEditorLocation.Visibility = Visibility.Hidden
            End If
            ClearTableRows()
            BindGrid()
            RefreshGrid(importSources.HasSourceObject)
        End If
    End Sub

    ''' <summary>
    ''' Updates the importer only; the grid is not reread until the next Open or option change.
    ''' </summary>
    Private Sub UltraComboEditorLocation_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles UltraComboEditorLocation.SelectedItemChanged
        If Me.IsInitialized Then
            Dim AspenPlusImport As FlarenetFramework.ImportAspenPlus = importSources
            AspenPlusImport.LocationIndex = UltraComboEditorLocation.SelectedIndex
        End If
    End Sub

    ' only open for apw or bkp file

    Private Sub RefreshGrid(Optional hasSourceObject As Boolean = True)
        Try

            If String.IsNullOrEmpty(UltraTextEditorBrowse.Text) Then Return
            If Not File.Exists(UltraTextEditorBrowse.Text) Then Return

            Dim ext As String = Path.GetExtension(UltraTextEditorBrowse.Text).ToLower()
            If (ext <> ".bkp") AndAlso (ext <> ".apw") Then
                Return
            End If
            Me.Cursor = Cursors.AppStarting
            SetInitialValues()
            If hasSourceObject Then
                If importSources.ReadData() Then
                    UCAspenPlus.BindGrid()
                    UCAspenPlus.EnableSaveAndLoad(importSources.HasSourceBufferData)
                    UCAspenPlus.EnableOK(importSources.HasSourceBufferData)
                End If
            End If

        Catch ex As FlarenetFramework.Exceptions.ApplicationException
            MessageBox.Show(ex.Message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As System.Exception
            MessageBox.Show(ex.Message)
        Finally
            UCAspenPlus.UltraLabelProgress.Content = String.Empty
            Me.Cursor = Cursors.Arrow
        End Try

    End Sub

    ''' <summary>
    ''' Empties the rows but keeps the columns, relying on the DataView that BindGrid assigns as the
    ''' data source.
    ''' </summary>
    Private Sub ClearTableRows()
        If (Not UCAspenPlus.UltraGrid1.DataSource Is Nothing) Then
            CType(UCAspenPlus.UltraGrid1.DataSource, DataView).Table.Rows.Clear()
        End If
    End Sub

    Private Sub EnableOpenButton(status As Boolean)
        UltraButtonOpen.IsEnabled = status
    End Sub

#Region "User Controls"

    Private Sub AspenPlus_OkClick(sender As System.Object, e As System.EventArgs) Handles UCAspenPlus.OKClickEvent
        Me.DialogResult = True
        Me.Close()
    End Sub

#End Region

    ''' <summary>
    ''' Only a close reported as a cancel drops the buffered data. A close after OK keeps it for
    ''' ImportSourceData.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If (UCAspenPlus.CloseFromCancel) Then
            importSources.Clear()
            Me.DialogResult = False
        End If

    End Sub

    ''' <summary>
    ''' With no scenario selected nothing is extracted, but the importer is still cleared. When
    ''' ExtractData returns True, the status event fires first and then an error box is shown.
    ''' </summary>
    Public Overrides Sub ImportSourceData()
        If (Not UCAspenPlus.UltraListViewScenarios.SelectedItems.Count = 0) Then
            SetInitialValues()

            UCAspenPlus.SetScenariosSelected()

            Dim error_record As Boolean = importSources.ExtractData()

            importSources.RaiseUpdateStatusEvent()
            If error_record Then
                MessageBox.Show(ResourcesMessage.Message_Import_SourceControl_Error, ResourcesMessage.Message_ImportError_Caption,
                                    MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
        importSources.Clear()
    End Sub
End Class
