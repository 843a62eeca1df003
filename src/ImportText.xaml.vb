' Imports source data from a chosen .prn text file into a scenario grid. OnInitialized creates the
' framework importer, shares it with the UCText user control, routes its events to this dialog's
' handlers and turns the controls off. Browse selects a file, clears old rows and enables Open.
' Open calls RefreshGrid, which reads the file and enables Save/Load and OK only when the importer
' holds buffered data. ImportSourceData then extracts data for the selected scenarios and always
' clears the importer afterwards.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports FlarenetFramework
Imports FnetResources
Imports FnetUtilities

Public Class ImportText
    Inherits ImportSourcesBase

#Region " Initialization and cleanup functions "

    ''' <summary> Overriden method from Window class to perform initialization </summary>
    ''' <param name="e">OnInitialized delegate parameters</param>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)
        ' The importer must exist before the handlers below are attached. The other methods cast
        ' it to FlarenetFramework.ImportText, so they depend on the type created here.
        importSources = New FlarenetFramework.ImportText()

        AddHandler importSources.ProgressEvent, AddressOf UCText.LabelUpdate
        AddHandler importSources.AddUOToPFD, AddressOf AddUOToPFDImport
        AddHandler importSources.DeleteUOFromPFD, AddressOf DeleteUOFromPFDImported
        AddHandler importSources.UpdateStatus, AddressOf RaiseUpdateStatusEvent
        AddHandler importSources.UnrecognizedPureComponent, AddressOf RaiseUnrecognizedPureComponentEvent

        ' UCText uses this same importer instance, so its scenario list and grid show the data
        ' this dialog reads and clears.
        Me.UCText.importSources = Me.importSources
        Me.UCText.PopulateListViewScenarios()

        ' The file path can only come from Browse. Open, Save/Load and OK stay off until a file is
        ' chosen and read.
        UltraTextEditorBrowse.IsEnabled = False
        EnableOpenButton(False)
        UCText.EnableSaveAndLoad(False)
        UCText.EnableOK(False)

        BindGrid()
    End Sub

    Private Sub UltraButtonBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonBrowse.Click
        Dim filterDescription As String = String.Format(Globalization.CultureInfo.InvariantCulture, "Text Files(*.prn)|*.prn")
        Dim title As String = FnetResources.Resources.ImportText_TextFileForSourceData

        ' An empty or null result means no file was picked, and the current file, rows and buttons
        ' are left unchanged.
        Dim fileName As String = Me.UCText.GetFileName(title, filterDescription, True)
        If (Not String.IsNullOrEmpty(fileName)) Then
            Me.UltraTextEditorBrowse.Text = fileName
            ' Rows read from the previous file are discarded. Save/Load and OK stay off until Open
            ' reads the new file.
            ClearTableRows()
            Me.importSources.Clear()
            EnableOpenButton(True)
            Me.UCText.EnableSaveAndLoad(False)
            Me.UCText.EnableOK(False)
        End If
    End Sub

    Private Sub UltraButtonOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonOpen.Click
        RefreshGrid()
    End Sub

#End Region

#Region " Internal Functions "

    ''' <summary>Bind the grid to a data source table</summary>  
    Private Overloads Sub BindGrid()
        ' The data source and field layouts are reset before rebinding, so the columns come from
        ' the newly built table.
        Me.UCText.UltraGrid1.DataSource = Nothing
        Me.UCText.UltraGrid1.FieldLayouts.Clear()
        Dim iNumberOfDataRows As Integer
        Me.UCText.UltraGrid1.DataSource = importSources.ConstructTable(iNumberOfDataRows).DefaultView
        Me.UCText.BindGrid()
    End Sub

    Public Sub SetInitialValues()
        Dim textImport = CType(importSources, FlarenetFramework.ImportText)

        ' The importer reads these three values, so this runs before each ReadData and
        ' ExtractData.
        textImport.ModelFileName = Me.UltraTextEditorBrowse.Text
        textImport.LocationIndex = UltraComboEditorLocation.SelectedIndex
        textImport.ComponentDataIndex = UltraComboEditorComponent.SelectedIndex
    End Sub

    Private Sub UltraComboEditorLocation_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraComboEditorLocation.SelectedItemChanged
        ' SelectedItemChanged can fire while the XAML loads, before the dialog is initialized. The
        ' guard avoids using the importer then.
        If (IsInitialized) Then
            CType(importSources, FlarenetFramework.ImportText).LocationIndex = UltraComboEditorLocation.SelectedIndex
        End If
    End Sub

    Private Sub UltraComboEditorComponent_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraComboEditorComponent.SelectedItemChanged
        If (IsInitialized) Then
            CType(importSources, FlarenetFramework.ImportText).ComponentDataIndex = UltraComboEditorComponent.SelectedIndex
        End If
    End Sub

    Private Sub RefreshGrid(Optional ByVal hasSourceObject As Boolean = True)
        Try
            ' Any check that fails makes this do nothing, with no message. The extension is
            ' lower-cased first, so "Data.PRN" passes.
            If (Not String.IsNullOrEmpty(Me.UltraTextEditorBrowse.Text) AndAlso _
                IO.File.Exists(Me.UltraTextEditorBrowse.Text) AndAlso _
                IO.Path.GetExtension(Me.UltraTextEditorBrowse.Text).ToLower() = ".prn") Then 'Only PRN files can be opened
                Me.Cursor = Cursors.AppStarting
                SetInitialValues()

                ' If ReadData returns False, Save/Load and OK keep their current state.
                If (hasSourceObject) AndAlso (importSources.ReadData()) Then
                    Me.UCText.BindGrid()
                    UCText.EnableSaveAndLoad(importSources.HasSourceBufferData())
                    UCText.EnableOK(importSources.HasSourceBufferData())
                End If
            End If
        Catch exception As FlarenetFramework.Exceptions.ApplicationException
            ' Framework exceptions get the application caption and an error icon. Any other
            ' exception gets a plain message box.
            MessageBox.Show(exception.Message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch anyException As Exception
            MessageBox.Show(anyException.Message)
        Finally
            ' The progress label and cursor are reset on success, on failure and on skipped reads
            ' alike.
            UCText.UltraLabelProgress.Content = String.Empty
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

    ''' <summary>Delete all the rows of the source table</summary>  
    Private Sub ClearTableRows()
        If Not Me.UCText.UltraGrid1.DataSource Is Nothing Then
            ' The source is a DataView because BindGrid binds the table's DefaultView. Clearing
            ' its table's rows empties the grid.
            CType(Me.UCText.UltraGrid1.DataSource, System.Data.DataView).Table.Rows.Clear()
        End If
    End Sub

    Private Sub EnableOpenButton(ByVal status As Boolean)
        UltraButtonOpen.IsEnabled = status
    End Sub

    Private Sub Text_OkClick(ByVal sender As Object, ByVal e As EventArgs) Handles UCText.OKClickEvent
        ' Setting DialogResult to True makes ShowDialog return True to the caller.
        Me.DialogResult = True
        Close()
    End Sub

    ''' <summary>Imports the text file data for the selected scenarios</summary>
    Public Overrides Sub ImportSourceData()
        ' With no scenarios selected, nothing is extracted, but the importer is still cleared
        ' below.
        If Me.UCText.UltraListViewScenarios.SelectedItems.Count <> 0 Then
            SetInitialValues()
            Me.UCText.SetScenariosSelected()

            ' A True result from ExtractData means invalid data was found. The status event is
            ' raised before the error box appears.
            Dim invalidData = importSources.ExtractData()
            importSources.RaiseUpdateStatusEvent()
            If (invalidData) Then
                MessageBox.Show(ResourcesMessage.Message_Import_SourceControl_Error, ResourcesMessage.Message_ImportError_Caption, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If

        importSources.Clear()
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Only a close from Cancel clears the importer and sets the result to False. A close from
        ' OK keeps the True set in Text_OkClick.
        If (UCText.CloseFromCancel) Then
            importSources.Clear()
            DialogResult = False
        End If
    End Sub

#End Region

End Class
