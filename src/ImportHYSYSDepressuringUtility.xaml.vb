' Reads source data from a HYSYS case file (.hsc) into a grid and passes it on through an
' ImportHysysDDU instance that this window shares with the UCHysys control. OnInitialized creates
' that importer, wires its events, and disables Open, save/load and OK. Browse picks a file and
' discards earlier results. Open checks that HYSYS is registered, then RefreshGrid reads the file
' and enables save/load and OK only when the buffer holds data. SetInitialValues must run before
' ReadData or ExtractData so the importer gets the current file name and component index.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports FlarenetFramework
Imports FlarenetFramework.Exceptions
Imports Infragistics.Windows.DataPresenter
Imports Microsoft.Win32

Partial Public Class ImportHYSYSDepressuringUtility

    Inherits ImportSourcesBase

    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)

        importSources = New ImportHysysDDU()

        ' Progress, PFD add/delete, status and unknown-component events from the importer are
        ' forwarded to the control's label and to this window's handlers.
        AddHandler importSources.ProgressEvent, AddressOf UCHysys.LabelUpdate
        AddHandler importSources.AddUOToPFD, AddressOf Me.AddUOToPFDImport
        AddHandler importSources.DeleteUOFromPFD, AddressOf Me.DeleteUOFromPFDImported
        AddHandler importSources.UpdateStatus, AddressOf Me.RaiseUpdateStatusEvent
        AddHandler importSources.UnrecognizedPureComponent, AddressOf Me.RaiseUnrecognizedPureComponentEvent

        ' The control gets the same importer instance, so grid binding, scenario selection and
        ' save/load all act on one buffer.
        UCHysys.importSources = importSources

        UCHysys.PopulateListViewScenarios()
        ' The path box is disabled, so a path can only come from the Browse dialog.
        UltraTextEditorBrowse.IsEnabled = False
        EnableOpenButton(False)
        UCHysys.EnableSaveAndLoad(False)
        UCHysys.EnableOK(False)
        BindGrid()

    End Sub

    Private Sub UltraButtonBrowse_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles UltraButtonBrowse.Click
        Dim fileFilter As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "Hysys Files(*.hsc)|*.hsc")
        Dim selectFileTitle As String = FnetResources.Resources.ImportHysys_HysysFileForSourceData
        Dim fileName As String = UCHysys.GetFileName(selectFileTitle, fileFilter, True)
        If Not String.IsNullOrEmpty(fileName) Then
            UltraTextEditorBrowse.Text = fileName

            ' A new file invalidates earlier results, so old rows and the buffer are dropped and
            ' save/load and OK stay off until Open reads again.
            ClearTableRows()
            importSources.Clear()
            EnableOpenButton(True)
            UCHysys.EnableSaveAndLoad(False)
            UCHysys.EnableOK(False)
        End If
    End Sub

    Private Sub UltraButtonOpen_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles UltraButtonOpen.Click
        ' Handles UltraButtonOpen.Click
        Using hysysKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("HYSYS.Application")
            ' An absent HYSYS.Application key under HKEY_CLASSES_ROOT means HYSYS is not
            ' registered, so reading is refused. Using disposes the key even on Exit Sub.
            If hysysKey Is Nothing Then
                MessageBox.Show(FnetResources.Resources.HysysNotInstalled, "Flare System Analyzer V12", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End Using

        RefreshGrid()
    End Sub

    Private Sub BindGrid()

        ' Detaching the source and clearing field layouts first makes the grid rebuild its columns
        ' from the newly constructed table.
        UCHysys.UltraGrid1.DataSource = Nothing

        UCHysys.UltraGrid1.FieldLayouts.Clear()

        UCHysys.UltraGrid1.DataSource = importSources.ConstructTable(1).DefaultView

        UCHysys.BindGrid()

    End Sub

    Public Sub SetInitialValues()
        With DirectCast(importSources, ImportHysysDDU)
            .ModelFileName = UltraTextEditorBrowse.Text
            ' The location index is always reset to 0 here; only the component index follows the
            ' combo box.
            .LocationIndex = 0
            .ComponentDataIndex = UltraComboEditorComponent.SelectedIndex
        End With
    End Sub

    Private Sub UltraComboEditorComponent_ValueChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles UltraComboEditorComponent.SelectedItemChanged

        ' Selection changes raised before initialization completes are ignored, since
        ' importSources may not exist yet.
        If Not Me.IsInitialized Then Return

        DirectCast(importSources, ImportHysysDDU).ComponentDataIndex = UltraComboEditorComponent.SelectedIndex
    End Sub

    ''' <summary>
    ''' Checks whether the path is valid:-
    ''' Checks whether the extension is valid:-
    ''' Extracts the data to the import sourcebuffer and the datagrid.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshGrid(Optional ByVal hasSourceObject As Boolean = True)
        Try
            ' The extension is lowercased first, so "Case.HSC" passes. A blank, missing or
            ' non-.hsc path does nothing apart from the Finally reset.
            If Not String.IsNullOrEmpty(UltraTextEditorBrowse.Text) AndAlso File.Exists(UltraTextEditorBrowse.Text) _
                AndAlso Path.GetExtension(UltraTextEditorBrowse.Text).ToLower() = ".hsc" Then

                Me.Cursor = Cursors.AppStarting

                SetInitialValues()
                ' Passing False for hasSourceObject skips reading. Rebinding and enabling happen
                ' only when ReadData returns True.
                If hasSourceObject AndAlso importSources.ReadData() Then
                    UCHysys.BindGrid()
                    UCHysys.EnableSaveAndLoad(importSources.HasSourceBufferData())
                    UCHysys.EnableOK(importSources.HasSourceBufferData())
                End If
            End If
        Catch ex As ApplicationException
            ' ApplicationException messages get the application caption and error icon; any other
            ' exception is shown as a bare message.
            MessageBox.Show(ex.Message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            ' These run on success and on error, so the progress text and busy cursor never stay
            ' behind.
            UCHysys.UltraLabelProgress.Content = String.Empty
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

    Private Sub ClearTableRows()
        If UCHysys.UltraGrid1.DataSource IsNot Nothing Then
            ' Assumes the grid is bound to a DataView, as BindGrid sets it; rows are cleared from
            ' the underlying table.
            CType(UCHysys.UltraGrid1.DataSource, DataView).Table.Rows.Clear()
        End If
    End Sub

    Private Sub EnableOpenButton(ByVal status As Boolean)
        UltraButtonOpen.IsEnabled = status
    End Sub
    ''' <summary>
    ''' Handles the OK click function from the Import Source Control.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Hysys_OkClick(ByVal sender As System.Object, ByVal e As EventArgs) Handles UCHysys.OKClickEvent
        Me.DialogResult = True
        Me.Close()
    End Sub

    Public Overrides Sub ImportSourceData()
        ' With no scenario selected nothing is extracted, but the buffer is still cleared below.
        If UCHysys.UltraListViewScenarios.SelectedItems.Count <> 0 Then
            SetInitialValues()
            UCHysys.SetScenariosSelected()
            ' ExtractData's return value is treated as an error flag; the status event is raised
            ' either way before the message.
            Dim hasError As Boolean = importSources.ExtractData()
            Me.importSources.RaiseUpdateStatusEvent()
            If hasError Then MessageBox.Show(FnetResources.ResourcesMessage.Message_Import_SourceControl_Error, FnetResources.ResourcesMessage.Message_ImportError_Caption, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        importSources.Clear()

    End Sub

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing

        ' Only a close started by Cancel clears the buffer and reports False; the OK path sets
        ' DialogResult True itself.
        If UCHysys.CloseFromCancel Then
            importSources.Clear()
            Me.DialogResult = False
        End If

    End Sub
End Class
