Imports System.Xml
Imports FlarenetFramework
Imports System.IO
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls


''' <summary>
''' Represents an import wizard which inherits from base export import wizard.
''' This aims to provide the UI to guide user to import data.
''' </summary>
Public Partial Class ImportWizard
    Inherits ExportImportWizardBase

    Public Shared Event ShowPFDAfterImport(ByVal isNewCase As Boolean)


#Region "Initialisation"

    ''' <summary>
    ''' Initialise the UI and also the variables used by the wizard.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)

        MyBase.OnInitialized(e)

        ' Prev stays disabled on step 1. Next stays disabled until a file name is entered.
        Me.UltraButtonPrev.IsEnabled = False
        Me.UltraButtonNext.IsEnabled = False

        ' Get default XML file location
        FORMAT_DefXML_PATH = FlarenetFramework.FlarenetApplication.Instance.GetPreferences.ImportDefXML()

        ' Get default Excel file location
        FORMAT_DefExcel_PATH = FlarenetFramework.FlarenetApplication.Instance.GetPreferences.ImportDefExcel()

        ' Get default Access file location
        FORMAT_DefAccess_PATH = FlarenetFramework.FlarenetApplication.Instance.GetPreferences.ImportDefAccess()

    End Sub

#End Region

#Region "Button events"

    ''' <summary>
    ''' View the previous tab page by 
    ''' 1. change the visibility of groupboxes
    ''' 2. update the index and the visibility of buttong UltraButtonPrev
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraButtonPrev_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonPrev.Click

        ' The group box of the previous step is shown before the index is decremented, so the
        ' index names the step being left.
        If index = 2 Then
            Me.ShowStepGroupbox(True, False, False, False, False)
        ElseIf index = 3 Then
            Me.ShowStepGroupbox(False, True, False, False, False)
        ElseIf index = 4 Then
            Me.ShowStepGroupbox(False, False, True, False, False)
            ' Step 3 changed Next to Finish when moving to step 4, so leaving step 4 restores the
            ' Next text.
            Me.UltraButtonNext.Content = FnetResources.Resources.Wizard_Next
        ElseIf index = 5 Then
            Me.ShowStepGroupbox(False, False, False, True, False)
        End If

        index -= 1

        If index = 1 Then
            Me.UltraButtonPrev.IsEnabled = False

        Else
            Me.UltraButtonPrev.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' View the next tab page by 
    ''' 1. change the visibility of groupboxes
    ''' 2. update the index, the visibility of buttong UltraButtonPrev and - the text of button UltraButtonNext.
    ''' After step4, the wizard ends, all data will be imported and the 3D geometry, PFDs will be regenerated.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraButtonNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonNext.Click
        Try

            ' Go to next
            If index = 1 Then

                ' A failed check returns before the index changes, so the wizard stays on the same
                ' step.
                If Not CheckStep1() Then
                    Return
                End If

                Me.Initialised()

                Me.ShowStepGroupbox(False, True, False, False, False)

                index += 1
            ElseIf index = 2 Then

                If Not Me.CheckStep2() Then
                    Return
                End If

                Me.InitialiseStep2()

                Me.ShowStepGroupbox(False, False, True, False, False)

                index += 1
            ElseIf index = 3 Then

                If Not Me.CheckStep3() Then
                    Return
                End If

                Me.ShowStepGroupbox(False, False, False, True, False)
                Me.UltraButtonNext.Content = FnetResources.Resources.Wizard_Finish

                index += 1

            ElseIf index = 4 Then

                ' The step 5 panel is shown before the save, so it is on screen while the
                ' definition is saved and the data are loaded.
                Me.ShowStepGroupbox(False, False, False, False, True)

                Me.SaveDefinitionAndData()

                Me.ShowModelCheck()

                index += 1
                ' Close runs only after the modal model check has been dismissed.
                Me.Close()

                ' The event is Shared, so subscribers attach to the type, not to this window. It
                ' can still be raised after Close, and the check box is read from the closed
                ' window object. Listeners receive True when the data went into a new case.
                RaiseEvent ShowPFDAfterImport(Me.UltraCheckEditorImportAsNew.IsChecked.Value)

            End If

            ' Every successful step leaves a previous step, so Prev is enabled.
            Me.UltraButtonPrev.IsEnabled = True

        Catch ex As System.Exception
            ' Any exception from a step ends here. When the step's own work throws, the index has
            ' not been advanced yet.
            MessageBox.Show(ex.Message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer)
        End Try

    End Sub

    ''' <summary>
    ''' Enable UltraButtonNext if UltraTextEditorFileNameStep1 is not empty.
    ''' This is very import because this implies a valid excel file is selected.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraTextEditorFileName_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UltraTextEditorFileNameStep1.TextChanged
        ' Any non-empty text enables Next. Whether the file exists and has a supported extension
        ' is checked in CheckStep1.
        If Me.UltraTextEditorFileNameStep1.Text.Length <> 0 Then
            Me.UltraButtonNext.IsEnabled = True
        Else
            Me.UltraButtonNext.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Browse to specify an excel file.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraButtonBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonBrowseStep1.Click
        ' Both Excel filter entries use the same label, one for "*.xls" and one for "*.xlsx".
        Dim filter As String = String.Format(CultureInfo.InvariantCulture, "{0}(*.xml)|*.xml|{1}(*.xls)|*.xls|{2}(*.xlsx)|*.xlsx|{3}(*.mdb)|*.mdb",
                                             FnetResources.Resources.Wizard_XML_Files, FnetResources.Resources.Wizard_Excel_Files, FnetResources.Resources.Wizard_Excel_Files, FnetResources.Resources.Wizard_Access_Files)
        Dim filetitle As String = FnetResources.Resources.Wizard_ImportOpenFile
        Dim filename = GetFileName(filetitle, filter, True)
        If Not String.IsNullOrEmpty(filename) Then
            Me.UltraTextEditorFileNameStep1.Text = filename
        End If
    End Sub

    ''' <summary>
    ''' Enable UltraButtonNext if UltraOptionSet23 is checked and .fni file exists
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraOptionSet_Checked(ByVal sender As Object, ByVal e As EventArgs) Handles UltraOptionSet21.Checked, UltraOptionSet22.Checked, UltraOptionSet23.Checked
        ' Checked can fire while the XAML sets the default option, before initialization
        ' completes. Nothing is changed until then.
        If Not Me.IsInitialized Then
            Return
        End If

        ' Only option 23 needs a definition file path. The other options always allow Next.
        If Me.UltraOptionSet23.IsChecked.GetValueOrDefault() Then

            If Me.UltraTextEditorFileNameStep2.Text.Length <> 0 Then

                Me.UltraButtonNext.IsEnabled = True

            Else
                Me.UltraButtonNext.IsEnabled = False
            End If

        Else
            Me.UltraButtonNext.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Enable or disable UltraButtonNext by checking if UltraOptionSet23 is checked and .fni file exists
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraTextEditorFileName2_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UltraTextEditorFileNameStep2.TextChanged
        If Me.UltraOptionSet23.IsChecked.GetValueOrDefault() Then
            If Me.UltraTextEditorFileNameStep2.Text.Length <> 0 Then
                Me.UltraButtonNext.IsEnabled = True
            Else
                Me.UltraButtonNext.IsEnabled = False
            End If
        Else
            Me.UltraButtonNext.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Browse to specify a FNI file.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraButtonBrowseStep2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonBrowseStep2.Click
        ' Option 23 is checked before the dialog opens, so the text handler for the chosen path
        ' sees it set. After a cancel the option stays checked, and Next stays disabled while the
        ' path is empty.
        Me.UltraOptionSet23.IsChecked = True

        Dim filterString As String = String.Format(CultureInfo.InvariantCulture, "{0}(*.fni)|*.fni", FnetResources.Resources.Wizard_ImportDefinitionFiles)
        Dim filetitle As String = FnetResources.Resources.Wizard_SelectImportDefinitionFile

        Dim filename = GetFileName(filetitle, filterString, True)
        If Not String.IsNullOrEmpty(filename) Then
            Me.UltraTextEditorFileNameStep2.Text = filename
        End If
    End Sub

#End Region

#Region "Step3, Treeview, TabControl etc. events"

    ''' <summary>
    ''' Populate the details to the panel according to the active treenode
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraTree1_AfterActivate(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles UltraTree1.SelectedItemChanged
        If Not IsNothing(Me.UltraTree1.SelectedItem) Then
            ' show error message if not select correct node
            If Not IsSelectCorrectNode(Me.UltraTree1) Then
                Return
            End If

            ' Both are assigned before the details are populated because check box changes made
            ' while filling the panel are written through ActiveDefElement and ActiveTreeNode.
            Me.ActiveTreeNode = DirectCast(Me.UltraTree1.SelectedItem, TreeViewItem)
            Me.ActiveDefElement = GetXElement(Me.ActiveTreeNode)

            Me.PopulateDetailsAboutNode(Me.ActiveTreeNode, Me.ActiveDefElement.GetXMLNode)

            Me.CustomizeGrid(Me.UltraGrid1)

            If Me.exportImport.FileType = ExportImportBase.en_FileType.xml Then
                Me.DropDownTagNameColumnForXML()
            ElseIf Me.exportImport.FileType = ExportImportBase.en_FileType.excel Then
                ' do nothing for Excel
            ElseIf Me.exportImport.FileType = ExportImportBase.en_FileType.access Then
                Me.DropDownTagNameColumnForAccess()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set export/import and target of export/import of ALL nodes in the active treenode recursively
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButton1.Click
        If Not IsNothing(Me.ActiveDefElement) Then
            Me.ExportImportAll(Me.ActiveDefElement)
        End If
    End Sub

    ''' <summary>
    ''' Clear ALL target of export/import of ALL nodes in the active treenode recursively
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButton2.Click
        If Not IsNothing(Me.ActiveDefElement) Then
            Me.ClearAll(Me.ActiveDefElement)
        End If
    End Sub

    ''' <summary>
    ''' Update the XElement and XMLNode when something changed in Grid
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraGrid1_CellChange(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.CellUpdatedEventArgs) Handles UltraGrid1.CellUpdated
        ' An emptied or null cell leaves the definition unchanged. Only non-empty values reach
        ' ChangeUltraCell.
        If e.Cell.Value Is DBNull.Value OrElse String.IsNullOrEmpty(CStr(e.Cell.Value)) Then
            Return
        End If

        ' Cells(0) holds the node name that identifies the row in the definition.
        Dim nodeName As String = CStr(e.Cell.Record.Cells(0).Value)
        Dim value As String = CStr(e.Cell.Value)
        ' This local index is the grid column, not the wizard step index field.
        Dim index As Integer = e.Cell.Field.Index

        Me.ChangeUltraCell(Me.ActiveDefElement, index, value, nodeName)
    End Sub

    ''' <summary>
    ''' Set status and target of export/import of active node when XML file selected and UltraCheckEditor2XML checked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraCheckEditor2XML_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraCheckEditor2XML.Checked, UltraCheckEditor2XML.Unchecked
        If Not (IsNothing(Me.ActiveDefElement)) Then
            If Me.UltraCheckEditor2XML.IsChecked.GetValueOrDefault() Then
                SetExportImport(Me.ActiveDefElement, Common.en_YesNo.yes.ToString())
                Me.SetNodeBold(Me.ActiveTreeNode, True)
            Else
                SetExportImport(Me.ActiveDefElement, Common.en_YesNo.no.ToString())
                Me.SetNodeBold(Me.ActiveTreeNode, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set status and target of export/import of active node when Excel file selected and UltraCheckEditor2Excel checked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraCheckEditor2Excel_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraCheckEditor2Excel.Checked, UltraCheckEditor2Excel.Unchecked
        If Not (IsNothing(Me.ActiveDefElement)) Then
            If Me.UltraCheckEditor2Excel.IsChecked.GetValueOrDefault Then
                SetExportImport(Me.ActiveDefElement, Common.en_YesNo.yes.ToString())
                Me.SetNodeBold(Me.ActiveTreeNode, True)
            Else
                SetExportImport(Me.ActiveDefElement, Common.en_YesNo.no.ToString())
                Me.SetNodeBold(Me.ActiveTreeNode, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set status and target of export/import of active node when Access file selected and UltraCheckEditor2Access checked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraCheckEditor2Access_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraCheckEditor2Access.Checked, UltraCheckEditor2Access.Unchecked
        If Not (IsNothing(Me.ActiveDefElement)) Then
            If Me.UltraCheckEditor2Access.IsChecked.GetValueOrDefault Then
                SetExportImport(Me.ActiveDefElement, Common.en_YesNo.yes.ToString())
                Me.SetNodeBold(Me.ActiveTreeNode, True)
            Else
                SetExportImport(Me.ActiveDefElement, Common.en_YesNo.no.ToString())
                Me.SetNodeBold(Me.ActiveTreeNode, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set target of export/import of children node of active node when XML file selected and UltraCheckEditor3XML checked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraCheckEditor3XML_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraCheckEditor3XML.Checked, UltraCheckEditor3XML.Unchecked
        If Not (IsNothing(Me.ActiveDefElement)) Then
            If Me.UltraCheckEditor3XML.IsChecked.GetValueOrDefault Then
                XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.contains.ToString(), Common.en_YesNo.yes.ToString())
                Me.HandleContainedXML(Me.ActiveDefElement)
                ' A contained node takes its target from its parent, whose settings are now shown
                ' in the panel, so the target controls are disabled.
                Me.EnableTargetXML(False)
            Else
                XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.contains.ToString(), Common.en_YesNo.no.ToString())
                Me.EnableTargetXML(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set target of export/import of children node of active node when Excel file selected and UltraCheckEditor3Excel checked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraCheckEditor3Excel_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraCheckEditor3Excel.Checked, UltraCheckEditor3Excel.Unchecked
        If Not (IsNothing(Me.ActiveDefElement)) Then
            If Me.UltraCheckEditor3Excel.IsChecked.GetValueOrDefault Then
                XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.contains.ToString(), Common.en_YesNo.yes.ToString())
                Me.HandleContainedExcel(Me.ActiveDefElement)
                Me.EnableTargetExcel(False)
            Else
                XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.contains.ToString(), Common.en_YesNo.no.ToString())
                Me.EnableTargetExcel(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set target of export/import of children node of active node when Access file selected and UltraCheckEditor3Access checked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraCheckEditor3Access_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraCheckEditor3Access.Checked, UltraCheckEditor3Access.Unchecked
        If Not (IsNothing(Me.ActiveDefElement)) Then
            If Me.UltraCheckEditor3Access.IsChecked.GetValueOrDefault Then
                XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.contains.ToString(), Common.en_YesNo.yes.ToString())
                Me.HandleContainedAccess(Me.ActiveDefElement)
                Me.EnableTargetAccess(False)
            Else
                XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.contains.ToString(), Common.en_YesNo.no.ToString())
                Me.EnableTargetAccess(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Update the UI and definition when choose a specific item group tag in XML
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraComboEditor1xml_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UltraComboEditorGroupTagXML.ValueChanged
        Dim str As String = UltraComboEditorGroupTagXML.Text
        If Not String.IsNullOrEmpty(str) Then
            ' The item tag is filled from the name of the first child of the chosen group node. A
            ' group without children leaves the item tag unchanged.
            Dim node As XmlNode = DirectCast(Me.exportImport, Import).GetNodeThroughPath(str)
            If Not IsNothing(node) Then
                Dim child As XmlNode = node.ChildNodes(0)
                If Not IsNothing(child) Then
                    ' Setting Text raises ValueChanged on the item tag editor, which writes the
                    ' itemTag attribute.
                    Me.UltraTextEditorItemTagXML.Text = child.Name
                End If
            End If

            If Not IsNothing(Me.ActiveDefElement) Then
                XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.itemGroupTag.ToString(), str)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Update definition when choose a specific item group tag in Excel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraComboEditor1Excel_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UltraComboEditorGroupTagExcel.ValueChanged
        Dim str As String = Me.UltraComboEditorGroupTagExcel.Text
        If Not String.IsNullOrEmpty(str) Then
            If Not IsNothing(Me.ActiveDefElement) Then
                XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.itemGroupTag.ToString(), str)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Update definition when choose a specific item group tag in Access
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraComboEditor1Access_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UltraComboEditorGroupTagAccess.ValueChanged
        Dim str As String = Me.UltraComboEditorGroupTagAccess.Text
        If Not String.IsNullOrEmpty(str) Then
            If Not IsNothing(Me.ActiveDefElement) Then
                XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.itemGroupTag.ToString(), str)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Update definition when the item tag in XML changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraTextEditor2XML_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UltraTextEditorItemTagXML.ValueChanged
        If Not IsNothing(Me.ActiveDefElement) Then
            XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.itemTag.ToString(), Me.UltraTextEditorItemTagXML.Text)
        End If
    End Sub

    ''' <summary>
    ''' If a value of an option set in Excel option set changed, update the definition and the UI
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraOptionSetDataIn_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UltraOptionSetDataIn1Excel.Checked, UltraOptionSetDataIn2Excel.Checked
        If Not IsNothing(Me.ActiveDefElement) Then
            If Me.UltraOptionSetDataIn1Excel.IsChecked.GetValueOrDefault() Then
                Me.UltraLabelStartAtRowExcel.Content = "Start at Row"
                Me.UltraLabelRowsPerItemExcel.Content = "Rows per Item"

                ' row-based always show "Rows per Item" 
                Me.UltraLabelRowsPerItemExcel.Visibility = Visibility.Visible
                Me.UltraTextEditorRowsPerItemExcel.Visibility = Visibility.Visible

                ' "Row" and "Column" are the only values PopulateUltraPanelExcel recognises when
                ' reading them back.
                XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.dataInCells.ToString(), "Row")

            ElseIf Me.UltraOptionSetDataIn2Excel.IsChecked.GetValueOrDefault() Then
                ' The same two editors hold the start column and the columns per item in column
                ' mode.
                Me.UltraLabelStartAtRowExcel.Content = "Start at Column"
                Me.UltraLabelRowsPerItemExcel.Content = "Columns per Item"

                ' also show "Columns per Item" 
                Me.UltraLabelRowsPerItemExcel.Visibility = Visibility.Visible
                Me.UltraTextEditorRowsPerItemExcel.Visibility = Visibility.Visible

                XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.dataInCells.ToString(), "Column")

            End If
        End If
    End Sub

    ''' <summary>
    ''' Make sure the value is valid
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraTextEditorStartAtRow_Validating(ByVal sender As Object, ByVal e As Infragistics.Windows.Editors.Events.EditModeValidationErrorEventArgs) Handles UltraTextEditorStartAtRowExcel.EditModeValidationError
        ' Only the message is supplied here. Whether a value is invalid is decided by the editor
        ' itself.
        e.ErrorMessage = FnetResources.Resources.Wizard_StartAt_Value
    End Sub

    ''' <summary>
    ''' Update definition when Start at Row in Excel changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraTextEditorStartAtRow_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UltraTextEditorStartAtRowExcel.ValueChanged
        If Not IsNothing(Me.ActiveDefElement) Then
            XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.dataStartAt.ToString(), Me.UltraTextEditorStartAtRowExcel.Text)
        End If
    End Sub

    ''' <summary>
    ''' Make sure the value is valid
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraTextEditorRowsPerItem_Validating(ByVal sender As Object, ByVal e As Infragistics.Windows.Editors.Events.EditModeValidationErrorEventArgs) Handles UltraTextEditorRowsPerItemExcel.EditModeValidationError
        e.ErrorMessage = FnetResources.Resources.Wizard_PerItem_Value
    End Sub

    ''' <summary>
    ''' Update definition when RowsperItem in Excel(no matter row or column) changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraTextEditorRowsPerItem_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UltraTextEditorRowsPerItemExcel.ValueChanged
        If Not IsNothing(Me.ActiveDefElement) Then
            XmlUtility.SetAttributeValue(Me.ActiveDefElement, Common.en_Attribute.rowsPerItem.ToString(), Me.UltraTextEditorRowsPerItemExcel.Text)
        End If
    End Sub

    ''' <summary>
    ''' Browse to specify a log file.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub UltraButtonBrowseLog_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonBrowseLog.Click
        Dim filter As String = String.Format(CultureInfo.InvariantCulture, "{0}(*.log)|*.log", FnetResources.Resources.Wizard_Log_Files)
        Dim filetitle As String = FnetResources.Resources.Wizard_SelectLogFileName
        Dim logFile As String = GetFileName(filetitle, filter)

        If Not String.IsNullOrEmpty(logFile) Then
            Me.UltraTextEditorBrowseLog.Text = logFile
        End If
    End Sub

#End Region

#Region "Step5"

    ''' <summary>
    ''' Save .fni file and excel .xml file and import xml file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveDefinitionAndData()

        Dim isErr As Boolean = False
        Try
            ' Option 31 saves both the definition and the data, option 32 saves only the data, and
            ' anything else saves only the definition.
            If UltraOptionSet31.IsChecked.GetValueOrDefault Then
                ' The definition is saved before the data, so it is kept even if the data load
                ' throws.
                Me.SaveDefinitionFile()
                Me.SaveData()
            ElseIf UltraOptionSet32.IsChecked.GetValueOrDefault Then
                Me.SaveData()
            Else
                Me.SaveDefinitionFile()
            End If
        Catch ex As System.Exception

            If String.IsNullOrEmpty(ex.Message) Then
                MessageBox.Show("Import error!", FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer)
            Else
                MessageBox.Show("Import error: " + ex.Message, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer)
            End If

            isErr = True
        End Try

        ' The skipped-data notice is shown only when no exception was reported above.
        If (isErr = False) AndAlso DirectCast(Me.exportImport, Import).SkippedInCompleteData() Then
            MessageBox.Show(FnetResources.ResourcesMessage.ImportCase_IncompleteData_Skipped, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer)
        End If

    End Sub

    ''' <summary>
    ''' Pop up the model check windows after import
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ShowModelCheck()
        Dim check As New WpfDialogs.ModelCheck
        ' Setting the owner centres the model check over this wizard and keeps it on top while it
        ' is open.
        check.Owner = Me
        check.WindowStartupLocation = WindowStartupLocation.CenterOwner
        check.ShowDialog()
    End Sub

    ''' <summary>
    ''' Save .fni file
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveDefinitionFile()
        Dim filterString As String = String.Format(CultureInfo.InvariantCulture, "{0}(*.fni)|*.fni", FnetResources.Resources.Wizard_ImportDefinitionFiles)
        Dim filetitle As String = FnetResources.Resources.Wizard_SaveImportDefinitionFile

        Dim defFile = GetFileName(filetitle, filterString, False)
        If Not String.IsNullOrEmpty(defFile) Then
            ' Cancelling the save dialog skips the definition without any message.
            exportImport.DefDocument.Save(defFile)
        End If
    End Sub

    ''' <summary>
    ''' Save data
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveData()

        ' All properties are set before LoadDataToFramework, which reads them.
        Dim dataImport As Import = DirectCast(exportImport, Import)

        ' Update the "as new" property
        dataImport.AsNew = Me.UltraCheckEditorImportAsNew.IsChecked.Value

        ' Update the "File name" property
        dataImport.FileName = Me.UltraTextEditorFileNameStep1.Text

        ' Update the "Log Import" property
        dataImport.LogImport = Me.UltraCheckEditorLog.IsChecked.Value

        ' Update the "Log File Name" property
        dataImport.LogFileName = Me.UltraTextEditorBrowseLog.Text.Trim()

        ' Load data to framework
        dataImport.LoadDataToFramework(True)

    End Sub

#End Region

#Region "Shared methods, functions and properties"

    ''' <summary>
    ''' Determine the node is selected
    ''' </summary>
    ''' <param name="node">XmlNode</param>
    ''' <returns>Boolean, true='selected'</returns>
    ''' <remarks></remarks>
    Protected Overrides Function IsExportImport(ByVal node As XmlNode) As Boolean
        ' The comparison is exact and case-sensitive, so only the text written by SetExportImport
        ' with en_YesNo.yes counts as selected.
        Return (Me.exportImport.GetAttribute(node, Common.en_Attribute.export.ToString).Equals(Common.en_YesNo.yes.ToString()))
    End Function

    ''' <summary>
    ''' Set export/import status
    ''' </summary>
    ''' <param name="node">XElement, the node to be set</param>
    ''' <param name="strValue">String, the value to be set</param>
    ''' <remarks></remarks>
    Protected Overrides Sub SetExportImport(ByVal node As System.Xml.Linq.XElement, ByVal strValue As String)
        XmlUtility.SetAttributeValue(node, Common.en_Attribute.export.ToString(), strValue)
    End Sub

    ''' <summary>
    ''' Make sure when calling it from somewhere else, can open the contained children node
    ''' </summary>
    ''' <param name="node">XmlNode</param>
    ''' <param name="treenode">TreeNode</param>
    ''' <remarks></remarks>
    Protected Overrides Sub SaveTarget(ByVal node As System.Xml.XmlNode, ByVal treenode As System.Windows.Controls.TreeViewItem)
        ' Setting IsChecked below raises the matching CheckedChanged handlers. Those handlers
        ' write the export and contains attributes to ActiveDefElement and bold ActiveTreeNode, so
        ' both must already refer to this node when this runs. A check box that already holds the
        ' assigned value raises no event, and then nothing is written back.
        If Me.exportImport.FileType = Import.en_FileType.access Then
            If Me.IsExportImport(node) Then
                Me.UltraCheckEditor2Access.IsChecked = True
            Else
                Me.UltraCheckEditor2Access.IsChecked = False
            End If

            If Me.exportImport.IsContained(node) Then
                Me.UltraCheckEditor3Access.IsEnabled = True
                Me.UltraCheckEditor3Access.IsChecked = True
                Me.HandleContainedAccess(node.GetXElement)
                Me.EnableTargetAccess(False)
            Else
                ' Nodes directly under "Objects" cannot be marked as contained, so the option is
                ' disabled for them.
                If DirectCast(treenode.Parent, TreeViewItem).Header.text = "Objects" Then
                    Me.UltraCheckEditor3Access.IsEnabled = False
                Else
                    Me.UltraCheckEditor3Access.IsEnabled = True
                End If

                Me.UltraCheckEditor3Access.IsChecked = False
                Me.PopulateUltraPanelAccess(node.GetXElement)
                Me.EnableTargetAccess(True)
            End If
        ElseIf Me.exportImport.FileType = Import.en_FileType.excel Then
            If Me.IsExportImport(node) Then
                Me.UltraCheckEditor2Excel.IsChecked = True
            Else
                Me.UltraCheckEditor2Excel.IsChecked = False
            End If

            If Me.exportImport.IsContained(node) Then
                Me.UltraCheckEditor3Excel.IsEnabled = True
                Me.UltraCheckEditor3Excel.IsChecked = True
                Me.HandleContainedExcel(node.GetXElement)
                Me.EnableTargetExcel(False)
            Else
                If DirectCast(treenode.Parent, TreeViewItem).Header.text = "Objects" Then
                    Me.UltraCheckEditor3Excel.IsEnabled = False
                Else
                    Me.UltraCheckEditor3Excel.IsEnabled = True
                End If

                Me.UltraCheckEditor3Excel.IsChecked = False
                Me.PopulateUltraPanelExcel(node.GetXElement)
                Me.EnableTargetExcel(True)
            End If
        ElseIf Me.exportImport.FileType = Import.en_FileType.xml Then
            If Me.IsExportImport(node) Then
                Me.UltraCheckEditor2XML.IsChecked = True
            Else
                Me.UltraCheckEditor2XML.IsChecked = False
            End If

            If Me.exportImport.IsContained(node) Then
                Me.UltraCheckEditor3XML.IsEnabled = True
                Me.UltraCheckEditor3XML.IsChecked = True
                Me.HandleContainedXML(node.GetXElement)
                Me.EnableTargetXML(False)
            Else
                If DirectCast(treenode.Parent, TreeViewItem).Header.text = "Objects" Then
                    Me.UltraCheckEditor3XML.IsEnabled = False
                Else
                    Me.UltraCheckEditor3XML.IsEnabled = True
                End If

                Me.UltraCheckEditor3XML.IsChecked = False
                Me.PopulateUltraPanelXML(node.GetXElement)
                Me.EnableTargetXML(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switch step 1, 2, 3, 4 and 5.
    ''' </summary>
    ''' <param name="bStep1">Show/Hide panel of step1. true="Show", false="Hide".</param>
    ''' <param name="bStep2">Show/Hide panel of step2. true="Show", false="Hide".</param>
    ''' <param name="bStep3">Show/Hide panel of step3. true="Show", false="Hide".</param>
    ''' <param name="bStep4">Show/Hide panel of step4. true="Show", false="Hide".</param>
    ''' <param name="bStep5">Show/Hide panel of step5. true="Show", false="Hide".</param>
    ''' <remarks></remarks>
    Private Sub ShowStepGroupbox(ByVal bStep1 As Boolean, ByVal bStep2 As Boolean, ByVal bStep3 As Boolean, ByVal bStep4 As Boolean, ByVal bStep5 As Boolean)
        If bStep1 Then
            UltraGroupBoxStep1.Visibility = Visibility.Visible
        Else
            UltraGroupBoxStep1.Visibility = Visibility.Collapsed
        End If

        If bStep2 Then
            UltraGroupBoxStep2.Visibility = Visibility.Visible
        Else
            UltraGroupBoxStep2.Visibility = Visibility.Collapsed
        End If

        If bStep3 Then
            UltraGroupBoxStep3.Visibility = Visibility.Visible
        Else
            UltraGroupBoxStep3.Visibility = Visibility.Collapsed
        End If

        If bStep4 Then
            UltraGroupBoxStep4.Visibility = Visibility.Visible
        Else
            UltraGroupBoxStep4.Visibility = Visibility.Collapsed
        End If

        If bStep5 Then
            UltraGroupBoxStep5.Visibility = Visibility.Visible
        Else
            UltraGroupBoxStep5.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Initialise Import object
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Initialised()
        Dim filename As String = Me.UltraTextEditorFileNameStep1.Text.ToLower()

        ' ".xls" is tested separately from ".xlsx" because "a.xlsx" does not end with ".xls". If
        ' no extension matches, exportImport keeps its previous value. CheckStep1 rejects such
        ' names before this is reached.
        If filename.EndsWith(".mdb") Then
            exportImport = New ImportAccess
            exportImport.FileType = ExportImportBase.en_FileType.access
        ElseIf filename.EndsWith(".xls") Then
            exportImport = New ImportExcel
            exportImport.FileType = ExportImportBase.en_FileType.excel
        ElseIf filename.EndsWith(".xlsx") Then
            exportImport = New ImportExcel
            exportImport.FileType = ExportImportBase.en_FileType.excel
        ElseIf filename.EndsWith(".xml") Then
            exportImport = New ImportXML
            exportImport.FileType = ExportImportBase.en_FileType.xml
        End If

        ' The import object gets the full path. The file-type tests above use the lowercased text.
        exportImport.FileName = IO.Path.GetFullPath(Me.UltraTextEditorFileNameStep1.Text)

        ' Step 1 runs again after going back, so each pass creates a new import object and
        ' subscribes both handlers to it.
        AddHandler Me.exportImport.ProgressEvent, AddressOf ProgressLabelUpdate
        AddHandler Me.exportImport.ItemEvent, AddressOf ItemLabelUpdate
    End Sub

    ''' <summary>
    ''' Customise the plot, and then populate the tree or plot.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitialiseStep2()

        ' The title of the second data table column depends on the source type: "Database Field",
        ' "Start At" or "Tag Name".
        If Me.exportImport.FileType = Import.en_FileType.access Then

            UltraPanelXML.Visibility = Visibility.Collapsed
            UltraPanelExcel.Visibility = Visibility.Collapsed
            UltraPanelAccess.Visibility = Visibility.Visible

            Me.ConstructDataTable("Import", "Database Field")
        ElseIf Me.exportImport.FileType = Import.en_FileType.excel Then
            UltraPanelAccess.Visibility = Visibility.Collapsed
            UltraPanelExcel.Visibility = Visibility.Visible
            UltraPanelXML.Visibility = Visibility.Collapsed

            Me.ConstructDataTable("Import", "Start At")
        ElseIf Me.exportImport.FileType = Import.en_FileType.xml Then
            UltraPanelAccess.Visibility = Visibility.Collapsed
            UltraPanelExcel.Visibility = Visibility.Collapsed
            UltraPanelXML.Visibility = Visibility.Visible

            Me.ConstructDataTable("Import", "Tag Name")
        End If

        Dim def As Integer

        ' Options 21, 22 and 23 map to 0, 1 and 2 for GetXMLDocument. Only with 2 is the
        ' definition file path needed.
        If UltraOptionSet21.IsChecked Then
            def = 0
        ElseIf UltraOptionSet22.IsChecked Then
            def = 1
        ElseIf UltraOptionSet23.IsChecked Then
            def = 2
        End If

        Me.GetXMLDocument(Me.UltraTextEditorFileNameStep1.Text.ToLower(), def, Me.UltraTextEditorFileNameStep2.Text)

        Me.PopulateTree(Me.UltraTree1, "FlarenetImport")

        Me.CustomizeGrid(Me.UltraGrid1)

        Me.PopulateCombo()

        ' This assumes the tree has a root with at least one child. Otherwise the exception is
        ' caught by the Next button handler.
        DirectCast(Me.UltraTree1.Items(0).Items(0), TreeViewItem).IsSelected = True
    End Sub

    ''' <summary>
    ''' Check if the file has a supported extension and exists
    ''' </summary>
    ''' <returns>Boolean, true="file is supported and exists", false="file is not supported or missing"</returns>
    ''' <remarks></remarks>
    Private Function CheckStep1() As Boolean
        Try
            ' GetFullPath throws on an unusable path. The catch then shows a message and returns
            ' False.
            Dim filename As String = Path.GetFullPath(Me.UltraTextEditorFileNameStep1.Text.ToLower())
            If Not (filename.EndsWith(".mdb") OrElse filename.EndsWith(".xls") OrElse filename.EndsWith(".xlsx") OrElse filename.EndsWith(".xml")) Then
                MessageBox.Show(FnetResources.ResourcesMessage.Message_Wizard_ImportFileError, FnetResources.ResourcesMessage.Message_Wizard_ImportFileError_Caption, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            ElseIf Not File.Exists(filename) Then
                MessageBox.Show(FnetResources.ResourcesMessage.Message_Wizard_Missing_ImportFile, FnetResources.ResourcesMessage.Message_Wizard_Missing_ImportFileError_Caption, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If

            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, FnetResources.ResourcesMessage.Message_Wizard_ImportFileError_Caption, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Check the file to be imported:1)the text of UltraTextEditorFileNameStep2 is not empty 2)check if the file exists
    ''' </summary>
    ''' <returns>True if tha file exists, otherwise false.</returns>
    ''' <remarks></remarks>
    Private Function CheckStep2() As Boolean
        ' An empty definition path is accepted unless option 23 is chosen. A non-empty path is
        ' checked for existence only when option 23 is chosen.
        If String.IsNullOrEmpty(Me.UltraTextEditorFileNameStep2.Text) Then
            If Me.UltraOptionSet23.IsChecked Then
                MessageBox.Show(FnetResources.ResourcesMessage.Message_Wizard_ImportDefFileError, FnetResources.ResourcesMessage.Message_Wizard_ImportDefFileTypeError_Caption, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
        Else
            Dim filename As String = Path.GetFullPath(Me.UltraTextEditorFileNameStep2.Text)
            If Me.UltraOptionSet23.IsChecked AndAlso Not File.Exists(filename) Then
                MessageBox.Show(String.Format(CultureInfo.InvariantCulture, FnetResources.ResourcesMessage.Message_Wizard_FileFoundInfo, filename), FnetResources.Resources.Wizard_FileError, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Check the data before navigating to the next page
    ''' </summary>
    ''' <returns>True if correct, False if incorrect</returns>
    ''' <remarks></remarks>
    Private Function CheckStep3() As Boolean
        ' Only the active node of the current file type is validated, and only when its import
        ' check box is ticked. Other nodes pass unchecked.
        If Me.exportImport.FileType = Import.en_FileType.access AndAlso Me.UltraCheckEditor2Access.IsChecked.GetValueOrDefault Then
            If Me.UltraComboEditorGroupTagAccess.Text.Trim() = String.Empty Then
                MessageBox.Show(FnetResources.ResourcesMessage.Message_Wizard_GroupTagSelected, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
        ElseIf Me.exportImport.FileType = Import.en_FileType.excel AndAlso Me.UltraCheckEditor2Excel.IsChecked.GetValueOrDefault Then
            If Me.UltraComboEditorGroupTagExcel.Text.Trim() = String.Empty Then
                MessageBox.Show(FnetResources.ResourcesMessage.Message_Wizard_GroupTagSelected, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            ElseIf Not IsNumeric(Me.UltraTextEditorStartAtRowExcel.Text) Or Not IsNumeric(Me.UltraTextEditorRowsPerItemExcel.Text) Then
                MessageBox.Show(FnetResources.ResourcesMessage.Message_Wizard_Excel_MustNumeric, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
        ElseIf Me.exportImport.FileType = Import.en_FileType.xml AndAlso Me.UltraCheckEditor2XML.IsChecked.GetValueOrDefault Then
            If Me.UltraComboEditorGroupTagXML.Text.Trim() = String.Empty Then
                MessageBox.Show(FnetResources.ResourcesMessage.Message_Wizard_GroupTagSelected, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            ElseIf Me.UltraTextEditorItemTagXML.Text.Trim() = String.Empty Then
                MessageBox.Show(FnetResources.ResourcesMessage.Message_Wizard_ItemTagSupplied, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
        End If

        Return True
    End Function

#End Region

#Region "Step3 Sub procedures and Functions in case of selecting ALL node"

#Region "Shared methods"

    ''' <summary>
    ''' Populate the combobox in Grid and UI
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub PopulateCombo()

        If Me.exportImport.FileType = Import.en_FileType.access Then

            ' ItemsSource is cleared first so the combo rebinds even when GetItemNames returns the
            ' same list instance as before.
            Me.UltraComboEditorGroupTagAccess.ItemsSource = Nothing
            Me.UltraComboEditorGroupTagAccess.ItemsSource = DirectCast(Me.exportImport, Import).GetItemNames()

        ElseIf Me.exportImport.FileType = Import.en_FileType.excel Then

            Me.UltraComboEditorGroupTagExcel.ItemsSource = Nothing
            Me.UltraComboEditorGroupTagExcel.ItemsSource = DirectCast(Me.exportImport, Import).GetItemNames()

        ElseIf Me.exportImport.FileType = Import.en_FileType.xml Then

            Me.UltraComboEditorGroupTagXML.ItemsSource = Nothing
            Me.UltraComboEditorGroupTagXML.ItemsSource = DirectCast(Me.exportImport, Import).GetItemNames()

        End If
    End Sub

#End Region

#Region "XML"

    ''' <summary>
    ''' Customise the tage name column if XML file
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub DropDownTagNameColumnForXML()
        ' Without both a group tag and an item tag there is no path to look up, and the previous
        ' drop-down list stays.
        If Me.UltraComboEditorGroupTagXML.Text.Trim() = String.Empty OrElse Me.UltraTextEditorItemTagXML.Text.Trim() = String.Empty Then
            Return
        End If

        ' Example: a group tag "Pipes" and an item tag "Pipe" give the path "Pipes/Pipe". The
        ' child element names of the first matching item become the choices.
        Dim _child As String = Me.UltraComboEditorGroupTagXML.Text & "/" & Me.UltraTextEditorItemTagXML.Text
        Dim node As XmlNode = DirectCast(Me.exportImport, Import).GetNodeThroughPath(_child)
        ' An empty provider is still installed when the path or the active node is missing, which
        ' clears the list left by the previous node.
        Dim provider As New Infragistics.Windows.Editors.ComboBoxItemsProvider
        If Not IsNothing(Me.ActiveTreeNode) AndAlso Not IsNothing(node) Then
            Dim nodeCollection As XmlNodeList = node.ChildNodes
            Dim item As Infragistics.Windows.Editors.ComboBoxDataItem
            For Each n As XmlNode In nodeCollection
                item = New Infragistics.Windows.Editors.ComboBoxDataItem(n.Name, n.Name)
                provider.Items.Add(item)
            Next
        End If

        Dim ep = New Style(GetType(Infragistics.Windows.Editors.XamComboEditor))
        Dim nds = New Setter(Infragistics.Windows.Editors.XamComboEditor.ItemsProviderProperty, provider)
        ep.Setters.Add(nds)

        ' Fields(2) is the grid column whose value is picked from the source. Its drop-down list
        ' is replaced on every node activation, and FieldLayouts(0) must already exist from
        ' CustomizeGrid.
        Me.UltraGrid1.FieldLayouts(0).Fields(2).Settings.EditorStyle = ep
    End Sub

    ''' <summary>
    ''' Before this procedure, unselect previously selected treenode.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnableTargetXML(ByVal status As Boolean)
        Me.UltraComboEditorGroupTagXML.IsEnabled = status
    End Sub

    ''' <summary>
    ''' Handle contained children.
    ''' </summary>
    ''' <param name="node">XElement, select XElement at this node</param>
    ''' <remarks></remarks>
    Private Sub HandleContainedXML(ByVal node As XElement)
        ' A node without a parent cannot be contained, and the call then does nothing.
        Dim parent As XElement = node.Parent

        If Not IsNothing(parent) Then
            Me.exportImport.HandleContainedChildNode(parent, node)

            If ActiveTreeNode.Items.Count > 0 Then
                Dim children As XmlNode = Me.GetXElement(DirectCast(Me.ActiveTreeNode.Items(0), TreeViewItem)).GetXMLNode

                If Me.exportImport.IsContained(children) Then
                    Me.exportImport.HandleContainedChildNode(parent, node)
                End If
            End If

            ' The panel shows the parent's settings, because a contained node uses them.
            Me.PopulateUltraPanelXML(parent)
        End If
    End Sub

    ''' <summary>
    ''' Populate UltraPanelXML
    ''' </summary>
    ''' <param name="node"></param>
    ''' <remarks></remarks>
    Private Sub PopulateUltraPanelXML(ByVal node As XElement)
        ' Display itemGroupTag in the UI
        Me.UltraComboEditorGroupTagXML.Text = XmlUtility.GetAttributeValue(node, Common.en_Attribute.itemGroupTag.ToString())

        ' Display item tag in the UI
        Me.UltraTextEditorItemTagXML.Text = XmlUtility.GetAttributeValue(node, Common.en_Attribute.itemTag.ToString())
    End Sub

#End Region

#Region "Excel"

    ''' <summary>
    ''' Before this procedure, unselect previously selected treenode.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EnableTargetExcel(ByVal state As Boolean)
        ' These controls hold the Excel target of the active node and are disabled when it is
        ' contained in its parent.
        Me.UltraComboEditorGroupTagExcel.IsEnabled = state
        Me.UltraOptionSetDataIn1Excel.IsEnabled = state
        Me.UltraOptionSetDataIn2Excel.IsEnabled = state
        Me.UltraTextEditorStartAtRowExcel.IsEnabled = state
        Me.UltraTextEditorRowsPerItemExcel.IsEnabled = state
    End Sub

    ''' <summary>
    ''' Handle contained children.
    ''' </summary>
    ''' <param name="node">Title node of the panel.</param>
    ''' <remarks></remarks>
    Private Sub HandleContainedExcel(ByVal node As XElement)
        Dim parent As XElement = node.Parent

        If Not IsNothing(parent) Then
            Me.exportImport.HandleContainedChildNode(parent, node)

            If Me.ActiveTreeNode.Items.Count > 0 Then
                Dim children As XmlNode = Me.GetXElement(DirectCast(Me.ActiveTreeNode.Items(0), TreeViewItem)).GetXMLNode
                If Me.exportImport.IsContained(children) Then
                    Me.exportImport.HandleContainedChildNode(parent, Me.ActiveDefElement)
                End If
            End If

            Me.PopulateUltraPanelExcel(parent)
        End If
    End Sub

    ''' <summary>
    ''' Populate UltraPanelExcel
    ''' </summary>
    ''' <param name="node"></param>
    ''' <remarks></remarks>
    Private Sub PopulateUltraPanelExcel(ByVal node As XElement)

        Me.UltraComboEditorGroupTagExcel.Text = XmlUtility.GetAttributeValue(node, Common.en_Attribute.itemGroupTag.ToString())

        ' The comparison ignores case. Any other value leaves the option set as it was.
        If String.Compare("Row", XmlUtility.GetAttributeValue(node, Common.en_Attribute.dataInCells.ToString()), True) = 0 Then
            Me.UltraOptionSetDataIn1Excel.IsChecked = True
        ElseIf String.Compare("Column", XmlUtility.GetAttributeValue(node, Common.en_Attribute.dataInCells.ToString()), True) = 0 Then
            Me.UltraOptionSetDataIn2Excel.IsChecked = True
        End If

        Me.UltraTextEditorStartAtRowExcel.Text = XmlUtility.GetAttributeValue(node, Common.en_Attribute.dataStartAt.ToString())

        Me.UltraTextEditorRowsPerItemExcel.Text = XmlUtility.GetAttributeValue(node, Common.en_Attribute.rowsPerItem.ToString())

    End Sub

#End Region

#Region "Access"

    ''' <summary>
    ''' Customise the tag name column if Access file
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub DropDownTagNameColumnForAccess()
        If Me.UltraComboEditorGroupTagAccess.Text.Trim() = String.Empty Then
            Return
        End If

        ' The Access file is read again on every node activation to list the items of the chosen
        ' group.
        Dim itemList As List(Of String) = DirectCast(Me.exportImport, ImportAccess).GetItemList(Path.GetFullPath(Me.UltraTextEditorFileNameStep1.Text), Me.UltraComboEditorGroupTagAccess.Text)
        Dim provider As New Infragistics.Windows.Editors.ComboBoxItemsProvider
        If Not IsNothing(Me.ActiveTreeNode) AndAlso Not IsNothing(itemList) Then
            Dim item As Infragistics.Windows.Editors.ComboBoxDataItem
            For Each itemName As String In itemList
                item = New Infragistics.Windows.Editors.ComboBoxDataItem(itemName, itemName)
                provider.Items.Add(item)
            Next
        End If

        Dim ep = New Style(GetType(Infragistics.Windows.Editors.XamComboEditor))
        Dim nds = New Setter(Infragistics.Windows.Editors.XamComboEditor.ItemsProviderProperty, provider)
        ep.Setters.Add(nds)

        Me.UltraGrid1.FieldLayouts(0).Fields(2).Settings.EditorStyle = ep
    End Sub

    ''' <summary>
    ''' Before this procedure, unselect previously selected treenode.
    ''' </summary>
    ''' <param name="status"></param>
    ''' <remarks></remarks>
    Public Sub EnableTargetAccess(ByVal status As Boolean)
        Me.UltraComboEditorGroupTagAccess.IsEnabled = status
    End Sub

    ''' <summary>
    ''' Handle contained children.
    ''' </summary>
    ''' <param name="node">Title node of the panel.</param>
    ''' <remarks></remarks>
    Private Sub HandleContainedAccess(ByVal node As XElement)
        Dim parent As XElement = node.Parent

        If Not IsNothing(parent) Then
            Me.exportImport.HandleContainedChildNode(parent, node)

            If Me.ActiveTreeNode.Items.Count > 0 Then
                Dim children As XmlNode = Me.GetXElement(DirectCast(Me.ActiveTreeNode.Items(0), TreeViewItem)).GetXMLNode
                If Me.exportImport.IsContained(children) Then
                    Me.exportImport.HandleContainedChildNode(parent, Me.ActiveDefElement)
                End If
            End If

            Me.PopulateUltraPanelAccess(parent)
        End If
    End Sub

    ''' <summary>
    ''' Populate UltraPanelAccess
    ''' </summary>
    ''' <param name="node"></param>
    ''' <remarks></remarks>
    Private Sub PopulateUltraPanelAccess(ByVal node As XElement)

        Me.UltraComboEditorGroupTagAccess.Text = XmlUtility.GetAttributeValue(node, Common.en_Attribute.itemGroupTag.ToString())

    End Sub

#End Region

    ''' <summary>
    ''' Update the label showing the progress
    ''' </summary>
    ''' <param name="value">String, the text to be displayed.</param>
    ''' <remarks></remarks>
    Public Sub ProgressLabelUpdate(ByVal value As String)
        Me.lblProcessing.Content = value
        Me.lblProcessing.Refresh()
        ' Each update blocks the UI thread for 50 ms. An import that raises 200 progress and item
        ' events therefore spends at least 200 × 50 ms = 10 s sleeping.
        System.Threading.Thread.Sleep(50)
    End Sub

    ''' <summary>
    ''' Update the label showing the progress
    ''' </summary>
    ''' <param name="value">String, the text to be displayed.</param>
    ''' <remarks></remarks>
    Private Sub ItemLabelUpdate(ByVal value As String)
        Me.lblExportingItem.Content = value
        Me.lblExportingItem.Refresh()
        ' Each call sleeps 50 ms like ProgressLabelUpdate, so item events add to the same delay.
        System.Threading.Thread.Sleep(50)
    End Sub


#End Region

End Class
