' Runs a five-step export wizard. In step 1 the user picks a target file, and its extension (.mdb,
' .xls or .xlsx, .xml) decides which exporter is built. In step 2 the user chooses where the
' export definition comes from. In step 3 the user sets per-node target options through a tree, a
' grid and one target panel per file type. Finishing saves a definition file, the data, or both.
' Base-class state ties the handlers together: Index tracks the step, exportImport is created in
' step 1 and loaded in step 2, and tree selection sets ActiveTreeNode and ActiveDefElement, which
' most control handlers need before they write attributes onto the definition. Progress and item
' events from the exporter update two labels while the save runs.
#Region "Imports Statements"

Imports System.Globalization
Imports System.Windows
Imports FlarenetFramework
Imports FnetResources

#End Region

Public Class ExportWizard
    Inherits ExportImportWizardBase

    ''' <summary>
    ''' Both navigation buttons start disabled, so the user cannot move until step 1 has a file
    ''' name. The three default definition paths are read from application preferences once here, so
    ''' preference changes made while the wizard is open are not picked up.
    ''' </summary>
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        ' Prev stays off on the first page. Next is re-enabled only by
        ' UltraTextEditorFileName_TextChanged when the step-1 box holds text.
        UltraButtonPrev.IsEnabled = False
        UltraButtonNext.IsEnabled = False


        ' Each call fetches the preferences object again and copies one path into a base-class
        ' field.
        FORMAT_DefXML_PATH = FlarenetFramework.FlarenetApplication.Instance.GetPreferences().ExportDefXML
        FORMAT_DefExcel_PATH = FlarenetFramework.FlarenetApplication.Instance.GetPreferences().ExportDefExcel
        FORMAT_DefAccess_PATH = FlarenetFramework.FlarenetApplication.Instance.GetPreferences().ExportDefAccess

    End Sub

#Region "UltraButton Prev And Next Click Events"

    ''' <summary>
    ''' Shows the group box for the step before the current Index, then decrements Index, so each
    ''' branch tests the step being left. For example, at Index 3 the step-2 box is shown and Index
    ''' becomes 2, so Prev stays enabled. From Index 2, Index becomes 1 and Prev is disabled.
    ''' </summary>
    Private Sub UltraButtonPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonPrev.Click

        If Index = 2 Then
            ShowStepGroupbox(True, False, False, False, False)
        ElseIf Index = 3 Then
            ShowStepGroupbox(False, True, False, False, False)
        ElseIf Index = 4 Then
            ShowStepGroupbox(False, False, True, False, False)
            ' Step 4 relabels Next as Finish, so leaving step 4 backwards must restore the normal
            ' caption.
            UltraButtonNext.Content = Wizard_Next
        ElseIf Index = 5 Then
            ShowStepGroupbox(False, False, False, True, False)
        End If

        ' The decrement must come after the branches above, because they choose which page to show
        ' from the old value.
        Index = Index - 1

        ' Step 1 is the first page, so there is nothing to go back to from there.
        If Index = 1 Then
            UltraButtonPrev.IsEnabled = False
        Else
            UltraButtonPrev.IsEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Each step validates before doing anything. A failed check returns before Index changes and
    ''' before Prev is touched, so the user stays on the same page with the same state. Step 1
    ''' builds the exporter, step 2 loads the definition and the tree, step 3 only validates, and
    ''' step 4 saves and closes the window.
    ''' </summary>
    Private Sub UltraButtonNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonNext.Click

        If Index = 1 Then
            If CheckStep1() Then
                ' Initialised must run before InitialiseStep2, because the latter reads
                ' exportImport.FileType. Going back to step 1 and forward again replaces the
                ' exporter with a new one.
                Initialised()
                ShowStepGroupbox(False, True, False, False, False)
                Index = Index + 1
            Else
                Return
            End If
        ElseIf Index = 2 Then
            If CheckStep2() Then
                ' The definition document and the tree are rebuilt each time step 2 is passed, so
                ' edits made in step 3 are lost if the user goes back to step 2 and forward again.
                InitialiseStep2()
                ShowStepGroupbox(False, False, True, False, False)
                Index = Index + 1
            Else
                Return
            End If
        ElseIf Index = 3 Then
            'if setting appropriate Data Target warning popup 
            If CheckStep3() = True Then
                ShowStepGroupbox(False, False, False, True, False)
                ' Step 4 is the last page before saving, so the button now reads Finish, and the
                ' Index = 4 branch below performs the save.
                UltraButtonNext.Content = Wizard_Finish
                Index = Index + 1
            Else
                Return
            End If
        ElseIf Index = 4 Then
            ' The step-5 box is shown before saving so its progress labels are visible while the
            ' exporter raises events. Export errors are caught inside SaveDefinitionAndData, so
            ' Close still runs after a failed export.
            ShowStepGroupbox(False, False, False, False, True)
            SaveDefinitionAndData()
            Index = Index + 1
            Me.Close()
        End If

        ' Reached only after a successful advance, so every page after the first allows going
        ' back.
        UltraButtonPrev.IsEnabled = True

    End Sub


    ''' <summary>
    ''' Next is enabled by any non-empty text. Path and extension rules are enforced later in
    ''' CheckStep1.
    ''' </summary>
    Private Sub UltraTextEditorFileName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraTextEditorFileNameStep1.TextChanged

        If UltraTextEditorFileNameStep1.Text.Length <> 0 Then
            UltraButtonNext.IsEnabled = True
        Else
            UltraButtonNext.IsEnabled = False
        End If

    End Sub


    ''' <summary>
    ''' The filter offers XML, both Excel extensions and Access. An empty result from the dialog
    ''' leaves the box unchanged. A chosen path fires TextChanged, which enables Next.
    ''' </summary>
    Private Sub UltraButtonBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonBrowseStep1.Click

        Dim strFilter As String = String.Format(CultureInfo.InvariantCulture, "{0}(*.xml)|*.xml|{1}(*.xls)|*.xls|{2}(*.xlsx)|*.xlsx|{3}(*.mdb)|*.mdb", Wizard_XML_Files, Wizard_Excel_Files, Wizard_Excel_Files, Wizard_Access_Files)
        Dim strTitle As String = Wizard_ExportOpenFile
        Dim strFileName As String = GetFileName(strTitle, strFilter)

        If Not String.IsNullOrEmpty(strFileName) Then
            UltraTextEditorFileNameStep1.Text = strFileName
        End If

    End Sub

    ''' <summary>
    ''' Options 21, 22 and 23 choose the definition source, which InitialiseStep2 maps to 0, 1 and
    ''' 2. Only option 23 needs a file name in the step-2 box, so Next follows that box's text only
    ''' when 23 is checked. The IsInitialized guard ignores Checked events raised while the window
    ''' is still being built.
    ''' </summary>
    Private Sub UltraOptionSet_Checked(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraOptionSet21.Checked, UltraOptionSet22.Checked, UltraOptionSet23.Checked
        If Me.IsInitialized Then
            If UltraOptionSet23.IsChecked Then
                If UltraTextEditorFileNameStep2.Text.Length <> 0 Then
                    UltraButtonNext.IsEnabled = True
                Else
                    UltraButtonNext.IsEnabled = False
                End If
            Else
                UltraButtonNext.IsEnabled = True

            End If
        End If

    End Sub


    ''' <summary>
    ''' Applies the same rule as UltraOptionSet_Checked whenever the definition file name changes.
    ''' Clearing the box disables Next only when option 23 is selected.
    ''' </summary>
    Private Sub UltraTextEditorFileName2_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraTextEditorFileNameStep2.TextChanged

        If UltraOptionSet23.IsChecked Then
            If UltraTextEditorFileNameStep2.Text.Length <> 0 Then
                UltraButtonNext.IsEnabled = True
            Else
                UltraButtonNext.IsEnabled = False
            End If
        Else
            UltraButtonNext.IsEnabled = True

        End If

    End Sub

    ''' <summary>
    ''' Option 23 is selected first so the file picked here is the one used. Selecting it runs
    ''' UltraOptionSet_Checked, which may disable Next until the file name text arrives.
    ''' </summary>
    Private Sub UltraButtonBrowseStep2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonBrowseStep2.Click

        UltraOptionSet23.IsChecked = True
        Dim strFilter As String = String.Format(CultureInfo.InvariantCulture, "{0}(*.fne)|*.fne", Wizard_ExportDefinitionFiles)
        Dim strTitle As String = Wizard_SelectExportDefinitionFile
        Dim strFileName As String = GetFileName(strTitle, strFilter, True)

        If Not String.IsNullOrEmpty(strFileName) Then
            UltraTextEditorFileNameStep2.Text = strFileName
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Only nodes accepted by IsSelectCorrectNode become active. ActiveTreeNode and
    ''' ActiveDefElement are always set together, because the target-panel handlers write to the
    ''' element and bold the tree item as a pair.
    ''' </summary>
    Private Sub UltraTree1_AfterActivate(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles UltraTree1.SelectedItemChanged

        'Select the Node And Populate Grid.

        If UltraTree1.SelectedItem IsNot Nothing AndAlso IsSelectCorrectNode(UltraTree1) Then

            ' DirectCast requires the selected item to be a TreeViewItem. GetXElement maps that
            ' item to its definition element.
            ActiveTreeNode = DirectCast(UltraTree1.SelectedItem, System.Windows.Controls.TreeViewItem)
            ActiveDefElement = GetXElement(ActiveTreeNode)

            ' The details panel receives the DOM form of the element, obtained through GetXMLNode,
            ' while the other handlers in this class keep working on the XElement.
            PopulateDetailsAboutNode(ActiveTreeNode, ActiveDefElement.GetXMLNode())

            ' The grid is re-customised after each selection because its contents change with the
            ' active node.
            CustomizeGrid(UltraGrid1)

        End If

    End Sub


    ''' <summary>
    ''' Ignored until a tree node has been activated. ExportImportAll is applied to the active
    ''' definition element.
    ''' </summary>
    Private Sub UltraButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButton1.Click

        If ActiveDefElement IsNot Nothing Then
            ExportImportAll(ActiveDefElement)
        End If

    End Sub

    ''' <summary>
    ''' Ignored until a tree node has been activated. ClearAll is applied to the active definition
    ''' element.
    ''' </summary>
    Private Sub UltraButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButton2.Click

        If ActiveDefElement IsNot Nothing Then
            ClearAll(ActiveDefElement)
        End If

    End Sub


#Region "Populate Grid"

    ''' <summary>
    ''' Empty and DBNull edits are ignored, so clearing a cell leaves the definition unchanged. The
    ''' first cell of the row supplies the field name, the edited value becomes the header, and the
    ''' column index tells ChangeUltraCell which setting to change on the active element.
    ''' </summary>
    Private Sub UltraGrid1_CellChange(sender As Object, e As Infragistics.Windows.DataPresenter.Events.CellUpdatedEventArgs) Handles UltraGrid1.CellUpdated

        'Chage the attribute
        If e.Cell.Value IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(e.Cell.Value) Then
            Dim FieldName As String = e.Record.Cells(0).Value
            Dim Header As String = e.Cell.Value
            Dim ColumnIndex As Int32 = e.Cell.Field.Index

            ChangeUltraCell(ActiveDefElement, ColumnIndex, Header, FieldName)

        End If

    End Sub

#End Region

#Region "Populate Target Panel"

    ''' <summary>
    ''' The three inclusion check boxes, one per file-type panel, behave identically. Each writes
    ''' Yes or No to the ExportImport attribute of the active element and bolds or unbolds its tree
    ''' item, so the tree shows what will be exported.
    ''' </summary>
    Private Sub UltraCheckEditor2XML_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraCheckEditor2XML.Checked, UltraCheckEditor2XML.Unchecked
        If ActiveDefElement IsNot Nothing Then

            If UltraCheckEditor2XML.IsChecked Then
                SetExportImport(ActiveDefElement, en_YesNo.Yes.ToString())
                SetNodeBold(ActiveTreeNode, True)
            Else
                SetExportImport(ActiveDefElement, en_YesNo.No.ToString())
                SetNodeBold(ActiveTreeNode, False)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Excel counterpart of the XML inclusion handler, with the same attribute write and tree
    ''' bolding.
    ''' </summary>
    Private Sub UltraCheckEditor2Excel_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraCheckEditor2Excel.Checked, UltraCheckEditor2Excel.Unchecked
        If ActiveDefElement IsNot Nothing Then

            If UltraCheckEditor2Excel.IsChecked Then
                SetExportImport(ActiveDefElement, en_YesNo.Yes.ToString())
                SetNodeBold(ActiveTreeNode, True)
            Else
                SetExportImport(ActiveDefElement, en_YesNo.No.ToString())
                SetNodeBold(ActiveTreeNode, False)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Access counterpart of the XML inclusion handler, with the same attribute write and tree
    ''' bolding.
    ''' </summary>
    Private Sub UltraCheckEditor2Access_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraCheckEditor2Access.Checked, UltraCheckEditor2Access.Unchecked
        If ActiveDefElement IsNot Nothing Then

            If UltraCheckEditor2Access.IsChecked Then
                SetExportImport(ActiveDefElement, en_YesNo.Yes.ToString())
                SetNodeBold(ActiveTreeNode, True)
            Else
                SetExportImport(ActiveDefElement, en_YesNo.No.ToString())
                SetNodeBold(ActiveTreeNode, False)
            End If

        End If

    End Sub


    ''' <summary>
    ''' Checking marks the element as Batch, takes its target settings from the parent through
    ''' HandleContainedXML, and locks the tag editors. Unchecking clears Batch, defaults the group
    ''' tag to the element's own name, and re-enables the editors.
    ''' </summary>
    Private Sub UltraCheckEditor3XML_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraCheckEditor3XML.Checked, UltraCheckEditor3XML.Unchecked
        If ActiveDefElement IsNot Nothing Then

            If UltraCheckEditor3XML.IsChecked Then
                XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.Batch.ToString(), FlarenetFramework.Common.en_YesNo.Yes.ToString())
                HandleContainedXML(ActiveDefElement)
                EnableTargetXML(False)
            Else
                XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.Batch.ToString(), FlarenetFramework.Common.en_YesNo.No.ToString())
                UltraTextEditorGroupTagXML.Text = ActiveDefElement.GetXMLNode().Name
                EnableTargetXML(True)
                UltraTextEditorGroupTagXML.Text = ActiveDefElement.GetXMLNode().Name
                EnableTargetXML(True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Excel version: a checked box copies the parent's layout into the panel and locks all Excel
    ''' fields. An unchecked box defaults the group tag to the element name.
    ''' </summary>
    Private Sub UltraCheckEditor3Excel_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraCheckEditor3Excel.Checked, UltraCheckEditor3Excel.Unchecked
        If ActiveDefElement IsNot Nothing Then

            If UltraCheckEditor3Excel.IsChecked Then
                XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.Batch.ToString(), FlarenetFramework.Common.en_YesNo.Yes.ToString())
                HandleContainedExcel(ActiveDefElement)
                EnableTargetExcel(False)
            Else
                XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.Batch.ToString(), FlarenetFramework.Common.en_YesNo.No.ToString())
                UltraTextEditorGroupTagExcel.Text = ActiveDefElement.GetXMLNode().Name
                EnableTargetExcel(True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Access version: only the group tag is affected, since that is the only Access target field.
    ''' </summary>
    Private Sub UltraCheckEditor3Access_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraCheckEditor3Access.Checked, UltraCheckEditor3Access.Unchecked
        If ActiveDefElement IsNot Nothing Then

            If UltraCheckEditor3Access.IsChecked Then
                XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.Batch.ToString(), FlarenetFramework.Common.en_YesNo.Yes.ToString())
                HandleContainedAccess(ActiveDefElement)
                EnableTargetAccess(False)
            Else
                XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.Batch.ToString(), FlarenetFramework.Common.en_YesNo.No.ToString())
                UltraTextEditorGroupTagAccess.Text = ActiveDefElement.GetXMLNode().Name
                EnableTargetAccess(True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Group tag text is written straight onto the active element without validation. CheckStep3
    ''' later rejects a blank tag for an exported node.
    ''' </summary>
    Private Sub UltraTextEditor1XML_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraTextEditorGroupTagXML.ValueChanged

        If ActiveDefElement IsNot Nothing Then
            XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.GroupTag.ToString(), UltraTextEditorGroupTagXML.Text)
        End If

    End Sub

    Private Sub UltraTextEditor1Excel_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraTextEditorGroupTagExcel.ValueChanged

        If ActiveDefElement IsNot Nothing Then
            XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.GroupTag.ToString(), UltraTextEditorGroupTagExcel.Text)
        End If

    End Sub

    Private Sub UltraTextEditor1Access_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraTextEditorGroupTagAccess.ValueChanged

        If ActiveDefElement IsNot Nothing Then
            XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.GroupTag.ToString(), UltraTextEditorGroupTagAccess.Text)
        End If

    End Sub

    ''' <summary>
    ''' Item tag edits are stored on the active element. CheckStep3 requires a non-blank item tag
    ''' only when the XML node is exported.
    ''' </summary>
    Private Sub UltraTextEditor2XML_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraTextEditorItemTagXML.ValueChanged

        If ActiveDefElement IsNot Nothing Then
            XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.ItemTag.ToString(), UltraTextEditorItemTagXML.Text)
        End If

    End Sub

    ''' <summary>
    ''' Option 1 lays items out by rows and option 2 by columns. The labels change to match, and the
    ''' Arrangement attribute gets "Row" or "Column", the same strings PopulateUltraPanelExcel
    ''' compares case-insensitively when reloading a node.
    ''' </summary>
    Private Sub UltraOptionSetDataIn_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraOptionSetDataIn1Excel.Checked, UltraOptionSetDataIn2Excel.Checked

        If ActiveDefElement IsNot Nothing Then
            If UltraOptionSetDataIn1Excel.IsChecked Then
                UltraLabelStartAtRowExcel.Content = "Start at Row"
                UltraLabelRowsPerItemExcel.Content = "Rows per Item"
                UltraLabelRowsPerItemExcel.Visibility = Windows.Visibility.Visible
                UltraTextEditorRowsPerItemExcel.Visibility = Windows.Visibility.Visible

                XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.Arrangement.ToString(), "Row")

            Else
                If UltraOptionSetDataIn2Excel.IsChecked Then
                    UltraLabelStartAtRowExcel.Content = "Start at Column"
                    UltraLabelRowsPerItemExcel.Content = "Columns per Item"
                    UltraLabelRowsPerItemExcel.Visibility = Windows.Visibility.Visible
                    UltraTextEditorRowsPerItemExcel.Visibility = Windows.Visibility.Visible

                    XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.Arrangement.ToString(), "Column")

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Replaces the editor's own validation message with the resource text for the start value.
    ''' </summary>
    Private Sub UltraTextEditorStartAtRow_Validating(ByVal sender As System.Object, ByVal e As Infragistics.Windows.Editors.Events.EditModeValidationErrorEventArgs) Handles UltraTextEditorStartAtRowExcel.EditModeValidationError

        e.ErrorMessage = Wizard_StartAt_Value

    End Sub

    ''' <summary>
    ''' FirstRow is stored as raw text. Its numeric check happens only in CheckStep3.
    ''' </summary>
    Private Sub UltraTextEditorStartAtRow_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraTextEditorStartAtRowExcel.ValueChanged

        If ActiveDefElement IsNot Nothing Then
            XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.FirstRow.ToString(), UltraTextEditorStartAtRowExcel.Text)
        End If

    End Sub

    ''' <summary>
    ''' Replaces the editor's own validation message with the resource text for the per-item count.
    ''' </summary>
    Private Sub UltraTextEditorRowsPerItem_Validating(ByVal sender As System.Object, ByVal e As Infragistics.Windows.Editors.Events.EditModeValidationErrorEventArgs) Handles UltraTextEditorRowsPerItemExcel.EditModeValidationError
        e.ErrorMessage = Wizard_PerItem_Value

    End Sub

    ''' <summary>
    ''' RowsPerItem holds the row or column count depending on Arrangement and, like FirstRow, is
    ''' stored as raw text.
    ''' </summary>
    Private Sub UltraTextEditorRowsPerItem_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraTextEditorRowsPerItemExcel.ValueChanged

        If ActiveDefElement IsNot Nothing Then
            XmlUtility.SetAttributeValue(ActiveDefElement, FlarenetFramework.Common.en_Attribute.RowsPerItem.ToString(), UltraTextEditorRowsPerItemExcel.Text)
        End If

    End Sub
#End Region

#Region "Define ExportImportBase Object"

    ''' <summary>
    ''' Option 31 saves the definition first and then the data, option 32 saves only the data, and
    ''' any other choice saves only the definition. Every exception is caught and shown, with a
    ''' generic text when its message is empty. The wizard still closes afterwards.
    ''' </summary>
    Private Sub SaveDefinitionAndData()

        Try
            If UltraOptionSet31.IsChecked Then
                SaveDefinitionFile()
                SaveData()

            ElseIf UltraOptionSet32.IsChecked Then
                SaveData()
            Else
                SaveDefinitionFile()
            End If
        Catch ex As Exception
            If String.IsNullOrEmpty(ex.Message) Then
                MessageBox.Show("Export error!", Wizard_AspenFlareSystemAnalyzer)
            Else
                MessageBox.Show("Export error: " & ex.Message, Wizard_AspenFlareSystemAnalyzer)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The save dialog can return an empty name, and then nothing is written and no error is shown.
    ''' What is saved is the definition document as edited in step 3.
    ''' </summary>
    Private Sub SaveDefinitionFile()

        Dim strFilter As String = String.Format(CultureInfo.InvariantCulture, "{0}(*.fne)|*.fne", Wizard_ExportDefinitionFiles)
        Dim strTitle As String = Wizard_SaveExportDefinitionFile
        Dim strFileName As String = GetFileName(strTitle, strFilter)

        If Not String.IsNullOrEmpty(strFileName) Then
            exportImport.DefDocument.Save(strFileName)
        End If

    End Sub

    ''' <summary>
    ''' Data goes to the absolute form of the step-1 path. A relative entry never reaches this
    ''' point, because CheckStep1 rejects it.
    ''' </summary>
    Private Sub SaveData()

        Dim strFileName As String = UltraTextEditorFileNameStep1.Text.ToLower()
        Dim exporter As Export = exportImport
        Dim strFullPath As String = System.IO.Path.GetFullPath(UltraTextEditorFileNameStep1.Text)

        ' IsChecked is a Nullable(Of Boolean), so reading Value requires the box to be True or
        ' False.
        exporter.ForceDefaultBasis = UltraCheckEditor1.IsChecked.Value
        exporter.FileName = strFullPath

        ' Existing content is kept only when the file already exists and the clear box is
        ' unticked. For example, an existing file with the box unticked gives Clear = False, while
        ' a new file gives Clear = True whatever the box says. An indeterminate box compares as
        ' Nothing, which the If treats as false, so it also gives Clear = True.
        If System.IO.File.Exists(strFullPath) AndAlso UltraCheckEditorClearData.IsChecked = False Then
            exporter.Clear = False
        Else
            exporter.Clear = True
        End If

        ' The lowercase step-1 text is passed to Save alongside the full path already stored in
        ' FileName.
        exporter.Save(True, strFileName)

    End Sub

#End Region


#Region "Populate Target Panel"

    ''' <summary>
    ''' A node counts as exported only when its ExportImport attribute equals "Yes" exactly. The
    ''' comparison is case-sensitive, and any other value means not exported.
    ''' </summary>
    Protected Overrides Function IsExportImport(ByVal node As System.Xml.XmlNode) As Boolean
        Return exportImport.GetAttribute(node, en_Attribute.ExportImport.ToString()).Equals(en_YesNo.Yes.ToString())
    End Function


    ''' <summary>
    ''' Stores the Yes or No string that IsExportImport later compares against.
    ''' </summary>
    Protected Overrides Sub SetExportImport(ByVal node As System.Xml.Linq.XElement, ByVal strValue As String)
        XmlUtility.SetAttributeValue(node, en_Attribute.ExportImport.ToString(), strValue)
    End Sub

    ''' <summary>
    ''' Refreshes the panel for the current file type from the given node. The inclusion box follows
    ''' IsExportImport. The group tag is editable only for direct children of the tree item headed
    ''' "Objects". A contained node gets its Batch box checked, its settings copied from the parent
    ''' and its fields locked. Otherwise the Batch box is disabled for direct children of "Objects",
    ''' and the node's own values are shown.
    ''' </summary>
    Protected Overrides Sub SaveTarget(ByVal node As System.Xml.XmlNode, ByVal treenode As System.Windows.Controls.TreeViewItem)
        If exportImport.FileType = ExportImportBase.en_FileType.Access Then

            If IsExportImport(node) Then
                UltraCheckEditor2Access.IsChecked = True
            Else
                UltraCheckEditor2Access.IsChecked = False
            End If

            ' Header is read late-bound, and the parent must be a TreeViewItem for the cast to
            ' succeed.
            If CType(treenode.Parent, System.Windows.Controls.TreeViewItem).Header.text = "Objects" Then
                UltraTextEditorGroupTagAccess.IsEnabled = True
            Else
                UltraTextEditorGroupTagAccess.IsEnabled = False
            End If

            ' For a contained node the Batch box is always enabled, so the user can detach it
            ' again.
            If exportImport.IsContained(node) Then
                UltraCheckEditor3Access.IsEnabled = True
                UltraCheckEditor3Access.IsChecked = True

                HandleContainedAccess(node.GetXElement())
                EnableTargetAccess(False)

            Else

                If CType(treenode.Parent, System.Windows.Controls.TreeViewItem).Header.text = "Objects" Then
                    UltraCheckEditor3Access.IsEnabled = False
                Else
                    UltraCheckEditor3Access.IsEnabled = True
                End If

                UltraCheckEditor3Access.IsChecked = False
                ' Access shows only the group tag, so it is read here directly rather than through
                ' a populate method.
                UltraTextEditorGroupTagAccess.Text = exportImport.GetAttribute(node, en_Attribute.GroupTag.ToString())
                EnableTargetAccess(True)
            End If

        ElseIf exportImport.FileType = ExportImportBase.en_FileType.Excel Then

            If IsExportImport(node) Then
                UltraCheckEditor2Excel.IsChecked = True
            Else
                UltraCheckEditor2Excel.IsChecked = False
            End If

            If CType(treenode.Parent, System.Windows.Controls.TreeViewItem).Header.text = "Objects" Then
                UltraTextEditorGroupTagExcel.IsEnabled = True
            Else
                UltraTextEditorGroupTagExcel.IsEnabled = False
            End If

            If exportImport.IsContained(node) Then
                UltraCheckEditor3Excel.IsEnabled = True
                UltraCheckEditor3Excel.IsChecked = True

                HandleContainedExcel(node.GetXElement())
                EnableTargetExcel(False)

            Else

                If CType(treenode.Parent, System.Windows.Controls.TreeViewItem).Header.text = "Objects" Then
                    UltraCheckEditor3Excel.IsEnabled = False
                Else
                    UltraCheckEditor3Excel.IsEnabled = True
                End If

                UltraCheckEditor3Excel.IsChecked = False
                ' The Excel panel is filled from the node itself, including arrangement, first row
                ' and per-item count.
                PopulateUltraPanelExcel(node.GetXElement())
                EnableTargetExcel(True)
            End If

        ElseIf exportImport.FileType = ExportImportBase.en_FileType.XML Then
            If IsExportImport(node) Then
                UltraCheckEditor2XML.IsChecked = True
            Else
                UltraCheckEditor2XML.IsChecked = False
            End If

            If CType(treenode.Parent, System.Windows.Controls.TreeViewItem).Header.text = "Objects" Then
                UltraTextEditorGroupTagXML.IsEnabled = True
            Else
                UltraTextEditorGroupTagXML.IsEnabled = False
            End If

            If exportImport.IsContained(node) Then
                UltraCheckEditor3XML.IsEnabled = True
                UltraCheckEditor3XML.IsChecked = True

                HandleContainedXML(node.GetXElement())
                EnableTargetXML(False)

            Else

                If CType(treenode.Parent, System.Windows.Controls.TreeViewItem).Header.text = "Objects" Then
                    UltraCheckEditor3XML.IsEnabled = False
                Else
                    UltraCheckEditor3XML.IsEnabled = True
                End If

                UltraCheckEditor3XML.IsChecked = False
                ' The XML panel shows the node's own group and item tags.
                PopulateUltraPanelXML(node.GetXElement())
                EnableTargetXML(True)
            End If

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Each flag shows or collapses one step box. Every caller passes exactly one True, so a single
    ''' page is visible at a time. Collapsed removes a box from layout, so the visible one takes the
    ''' space.
    ''' </summary>
    Private Sub ShowStepGroupbox(ByVal bStep1 As Boolean, ByVal bStep2 As Boolean, _
                                    ByVal bStep3 As Boolean, ByVal bStep4 As Boolean, _
                                    ByVal bStep5 As Boolean)

        If bStep1 = True Then
            UltraGroupBoxStep1.Visibility = Windows.Visibility.Visible
        Else
            UltraGroupBoxStep1.Visibility = Windows.Visibility.Collapsed
        End If

        If bStep2 = True Then
            UltraGroupBoxStep2.Visibility = Windows.Visibility.Visible
        Else
            UltraGroupBoxStep2.Visibility = Windows.Visibility.Collapsed
        End If

        If bStep3 = True Then
            UltraGroupBoxStep3.Visibility = Windows.Visibility.Visible
        Else
            UltraGroupBoxStep3.Visibility = Windows.Visibility.Collapsed
        End If

        If bStep4 = True Then
            UltraGroupBoxStep4.Visibility = Windows.Visibility.Visible
        Else
            UltraGroupBoxStep4.Visibility = Windows.Visibility.Collapsed
        End If

        If bStep5 = True Then
            UltraGroupBoxStep5.Visibility = Windows.Visibility.Visible
        Else
            UltraGroupBoxStep5.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

#Region "Wizard Step checking and Intialisation of exportImport Object "

    ''' <summary>
    ''' The exporter is chosen from the lowercase extension, so "Data.XLSX" becomes ".xlsx" and gets
    ''' ExportExcel, like ".xls". CheckStep1 has already rejected any other extension, so
    ''' exportImport is assigned before the event handlers are attached.
    ''' </summary>
    Private Sub Initialised()

        Dim filename As String = UltraTextEditorFileNameStep1.Text.ToLower

        If filename.EndsWith(".mdb") Then
            exportImport = New ExportAccess()
            exportImport.FileType = ExportImportBase.en_FileType.Access
        ElseIf filename.EndsWith(".xls") Then
            exportImport = New ExportExcel()
            exportImport.FileType = ExportImportBase.en_FileType.Excel
        ElseIf filename.EndsWith(".xlsx") Then
            exportImport = New ExportExcel()
            exportImport.FileType = ExportImportBase.en_FileType.Excel
        ElseIf filename.EndsWith(".xml") Then
            exportImport = New ExportXML()
            exportImport.FileType = ExportImportBase.en_FileType.XML
        End If

        ' These handlers drive the step-5 labels while Save runs.
        AddHandler exportImport.ProgressEvent, AddressOf ProgressLabelUpdate
        AddHandler exportImport.ItemEvent, AddressOf ItemLabelUpdate

    End Sub

    ''' <summary>
    ''' Shows the panel for the file type and builds the grid table with a matching column caption:
    ''' "Field Name" for Access, "Start At" for Excel, "Tag Name" for XML. It then maps the step-2
    ''' option to a definition source, loads the document, and fills the tree and grid.
    ''' </summary>
    Private Sub InitialiseStep2()

        If exportImport.FileType = ExportImportBase.en_FileType.Access Then
            UltraPanelAccess.Visibility = Windows.Visibility.Visible
            UltraPanelExcel.Visibility = Windows.Visibility.Collapsed
            UltraPanelXML.Visibility = Windows.Visibility.Collapsed

            ConstructDataTable("Export", "Field Name")

        ElseIf exportImport.FileType = ExportImportBase.en_FileType.Excel Then
            UltraPanelAccess.Visibility = Windows.Visibility.Collapsed
            UltraPanelExcel.Visibility = Windows.Visibility.Visible
            UltraPanelXML.Visibility = Windows.Visibility.Collapsed

            ConstructDataTable("Export", "Start At")

        ElseIf exportImport.FileType = ExportImportBase.en_FileType.XML Then
            UltraPanelAccess.Visibility = Windows.Visibility.Collapsed
            UltraPanelExcel.Visibility = Windows.Visibility.Collapsed
            UltraPanelXML.Visibility = Windows.Visibility.Visible

            ConstructDataTable("Export", "Tag Name")
        End If

        ' If no option is checked, enDefType keeps the Integer default 0, the same value as option
        ' 21.
        Dim enDefType As Integer

        If UltraOptionSet21.IsChecked Then
            enDefType = 0
        ElseIf UltraOptionSet22.IsChecked Then
            enDefType = 1
        ElseIf UltraOptionSet23.IsChecked Then
            enDefType = 2
        End If

        ' The step-2 file name is passed even when option 23 is not selected.
        GetXMLDocument(UltraTextEditorFileNameStep1.Text.ToLower, enDefType, UltraTextEditorFileNameStep2.Text)
        PopulateTree(UltraTree1, "FlarenetExport")
        CustomizeGrid(UltraGrid1)
        ' Selecting the first child of the first root fires UltraTree1_AfterActivate, which sets
        ' the active element and fills the panels. This requires the loaded tree to have at least
        ' one root with one child.
        CType(UltraTree1.Items(0).Items(0), System.Windows.Controls.TreeViewItem).IsSelected = True


    End Sub

    ''' <summary>
    ''' The directory part must be rooted. A bare name such as "out.xml" gives an empty directory
    ''' and is rejected. A missing rooted directory is created here, and a creation failure rejects
    ''' the path. For example, "C:\exports\new\run.xlsx" yields a rooted directory that is created
    ''' if absent, then the ".xlsx" extension passes.
    ''' </summary>
    Private Function CheckStep1() As Boolean

        Dim _filename As String = UltraTextEditorFileNameStep1.Text.ToLower
        Dim dir As String = System.IO.Path.GetDirectoryName(_filename)

        If IO.Path.IsPathRooted(dir) Then
            If Not System.IO.Directory.Exists(dir) Then
                Try
                    System.IO.Directory.CreateDirectory(dir)
                Catch ex As Exception
                    MessageBox.Show("Please input a valid path")
                    Return False
                End Try
            End If
        Else
            MessageBox.Show("Please input a valid path")
            Return False
        End If

        ' The extension is checked after the directory step, so a directory may be created even
        ' when the extension is then rejected.
        If Not _filename.EndsWith(".mdb") AndAlso Not _filename.EndsWith(".xls") AndAlso Not _filename.EndsWith(".xlsx") AndAlso Not _filename.EndsWith(".xml") Then
            MessageBox.Show(ResourcesMessage.Message_Wizard_FileTypeInfo, ResourcesMessage.Message_Wizard_ExportDefFileTypeError_Caption, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If

        Return True

    End Function

    'definition File existence checking
    Private Function CheckStep2() As Boolean
        ' Only option 23 needs an existing file. A blank name and a missing file show different
        ' messages, the second with the path inserted. Options 21 and 22 always pass.
        Dim defFileName As String = UltraTextEditorFileNameStep2.Text
        If UltraOptionSet23.IsChecked Then
            If String.IsNullOrEmpty(defFileName) Then
                MessageBox.Show(ResourcesMessage.Message_Wizard_ExportFileErrorInfo, ResourcesMessage.Message_Wizard_ExportDefFileTypeError_Caption, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            ElseIf Not System.IO.File.Exists(defFileName) Then
                MessageBox.Show(String.Format(CultureInfo.InvariantCulture, ResourcesMessage.Message_Wizard_FileFoundInfo, defFileName), Wizard_FileError, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
        End If
        Return True
    End Function
    'Target panel checking to ensure valid arguments have been supplied. If detects a problem display the appropriate popup and refuse to allow Next Click 
    Private Function CheckStep3() As Boolean

        ' Only the panel for the current file type is checked, and only when its inclusion box is
        ' ticked. The inline If yields a nullable Boolean, and Nothing or False skips the checks.
        ' Nodes that are not exported therefore never block Next.
        If (If(exportImport.FileType = ExportImportBase.en_FileType.Access, UltraCheckEditor2Access.IsChecked, False)) Then
            If UltraTextEditorGroupTagAccess.Text.Trim() = String.Empty Then
                MessageBox.Show(ResourcesMessage.Message_Wizard_GroupTagRequired, Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
        ElseIf (If(exportImport.FileType = ExportImportBase.en_FileType.Excel, UltraCheckEditor2Excel.IsChecked, False)) Then
            If UltraTextEditorGroupTagExcel.Text.Trim() = String.Empty Then
                MessageBox.Show(ResourcesMessage.Message_Wizard_GroupTagRequired, Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
            ' Both Excel numbers must pass IsNumeric. For example, start "2" with an empty
            ' per-item value fails, because IsNumeric("") is False. Or evaluates both sides, but
            ' either failing rejects.
            If Not IsNumeric(UltraTextEditorStartAtRowExcel.Text) Or Not IsNumeric(UltraTextEditorRowsPerItemExcel.Text) Then
                MessageBox.Show(ResourcesMessage.Message_Wizard_Excel_MustNumeric, Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
        ElseIf (If(exportImport.FileType = ExportImportBase.en_FileType.XML, UltraCheckEditor2XML.IsChecked, False)) Then
            If UltraTextEditorGroupTagXML.Text.Trim() = String.Empty Then
                MessageBox.Show(ResourcesMessage.Message_Wizard_GroupTagRequired, Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
            If UltraTextEditorItemTagXML.Text.Trim() = String.Empty Then
                MessageBox.Show(ResourcesMessage.Message_Wizard_ItemTagSupplied, Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Return False
            End If
        End If

        Return True

    End Function

#End Region

#Region "EnableTargetXML, HandleContainedXML, PopulateUltraPanelXML, EnableTargetExcel, HandleContainedExcel, PopulateUltraPanelExcel, EnableTargetAccess, HandleContainedAccess"
    ''' <summary>
    ''' Locks or unlocks both XML tag editors together.
    ''' </summary>
    Private Sub EnableTargetXML(ByVal state As Boolean)

        UltraTextEditorGroupTagXML.IsEnabled = state
        UltraTextEditorItemTagXML.IsEnabled = state

    End Sub

    ''' <summary>
    ''' Does nothing for a root element. Otherwise it applies HandleContainedChildNode to the parent
    ''' and node, and repeats the call when the active tree item's first child is also contained.
    ''' The panel then shows the parent's tags, since a contained element takes its settings from
    ''' its parent. The tree lookup assumes ActiveTreeNode belongs to this node.
    ''' </summary>
    Private Sub HandleContainedXML(ByVal node As System.Xml.Linq.XElement)

        Dim parent As System.Xml.Linq.XElement = node.Parent

        If parent IsNot Nothing Then

            exportImport.HandleContainedChildNode(parent, node)

            If ActiveTreeNode.Items.Count > 0 Then
                Dim firstChildNode As System.Xml.XmlNode = GetXElement(DirectCast(ActiveTreeNode.Items(0), System.Windows.Controls.TreeViewItem)).GetXMLNode()

                If exportImport.IsContained(firstChildNode) Then

                    exportImport.HandleContainedChildNode(parent, node)

                End If
            End If
            PopulateUltraPanelXML(parent)

        End If

    End Sub

    ''' <summary>
    ''' Both tags are read from the given element. HandleContainedXML passes the parent, SaveTarget
    ''' the node itself.
    ''' </summary>
    Private Sub PopulateUltraPanelXML(ByVal node As System.Xml.Linq.XElement)

        UltraTextEditorGroupTagXML.Text = XmlUtility.GetAttributeValue(node, en_Attribute.GroupTag.ToString())
        UltraTextEditorItemTagXML.Text = XmlUtility.GetAttributeValue(node, en_Attribute.ItemTag.ToString())


    End Sub


    ''' <summary>
    ''' Locks or unlocks every Excel target field at once, including both arrangement options.
    ''' </summary>
    Private Sub EnableTargetExcel(ByVal state As Boolean)

        UltraTextEditorGroupTagExcel.IsEnabled = state
        UltraOptionSetDataIn1Excel.IsEnabled = state
        UltraOptionSetDataIn2Excel.IsEnabled = state
        UltraTextEditorStartAtRowExcel.IsEnabled = state
        UltraTextEditorRowsPerItemExcel.IsEnabled = state

    End Sub

    ''' <summary>
    ''' Same flow as the XML version, except that the repeated HandleContainedChildNode call passes
    ''' ActiveDefElement rather than node. The panel is then filled from the parent.
    ''' </summary>
    Private Sub HandleContainedExcel(ByVal node As System.Xml.Linq.XElement)

        Dim parent As System.Xml.Linq.XElement = node.Parent

        If parent IsNot Nothing Then

            exportImport.HandleContainedChildNode(parent, node)

            If ActiveTreeNode.Items.Count > 0 Then
                Dim firstChildNode As System.Xml.XmlNode = GetXElement(DirectCast(ActiveTreeNode.Items(0), System.Windows.Controls.TreeViewItem)).GetXMLNode()

                If exportImport.IsContained(firstChildNode) Then

                    exportImport.HandleContainedChildNode(parent, ActiveDefElement)

                End If
            End If
            PopulateUltraPanelExcel(parent)

        End If


    End Sub

    ''' <summary>
    ''' Arrangement is compared case-insensitively. A value that is neither "Row" nor "Column"
    ''' leaves both options as they were.
    ''' </summary>
    Private Sub PopulateUltraPanelExcel(ByVal node As System.Xml.Linq.XElement)

        UltraTextEditorGroupTagExcel.Text = XmlUtility.GetAttributeValue(node, en_Attribute.GroupTag.ToString())
        If String.Compare("Row", XmlUtility.GetAttributeValue(node, en_Attribute.Arrangement.ToString()), True) = 0 Then
            UltraOptionSetDataIn1Excel.IsChecked = True
        ElseIf String.Compare("Column", XmlUtility.GetAttributeValue(node, en_Attribute.Arrangement.ToString()), True) = 0 Then
            UltraOptionSetDataIn2Excel.IsChecked = True
        End If

        UltraTextEditorStartAtRowExcel.Text = XmlUtility.GetAttributeValue(node, en_Attribute.FirstRow.ToString())
        UltraTextEditorRowsPerItemExcel.Text = XmlUtility.GetAttributeValue(node, en_Attribute.RowsPerItem.ToString())

    End Sub

    ''' <summary>
    ''' Same flow as the XML version, but the group tag is read from node itself rather than from
    ''' its parent.
    ''' </summary>
    Private Sub HandleContainedAccess(ByVal node As System.Xml.Linq.XElement)

        Dim parent As System.Xml.Linq.XElement = node.Parent

        If parent IsNot Nothing Then

            exportImport.HandleContainedChildNode(parent, node)

            If ActiveTreeNode.Items.Count > 0 Then
                Dim firstChildNode As System.Xml.XmlNode = GetXElement(DirectCast(ActiveTreeNode.Items(0), System.Windows.Controls.TreeViewItem)).GetXMLNode()

                If exportImport.IsContained(firstChildNode) Then

                    exportImport.HandleContainedChildNode(parent, node)

                End If
            End If
            UltraTextEditorGroupTagAccess.Text = XmlUtility.GetAttributeValue(node, en_Attribute.GroupTag.ToString())

        End If


    End Sub
    ''' <summary>
    ''' The group tag is the only Access target field, so it is the only editor to lock.
    ''' </summary>
    Private Sub EnableTargetAccess(ByVal state As Boolean)

        UltraTextEditorGroupTagAccess.IsEnabled = state

    End Sub

#End Region

    ''' <summary>
    ''' Receives the exporter's ProgressEvent. It sets the label, calls Refresh, then sleeps the
    ''' calling thread for 10 ms per message, so 500 progress messages add at least 5 seconds to the
    ''' export.
    ''' </summary>
    Public Sub ProgressLabelUpdate(ByVal value As String)
        lblProcessing.Content = value
        lblProcessing.Refresh()
        System.Threading.Thread.Sleep(10)
    End Sub

    ''' <summary>
    ''' Receives ItemEvent with the same pattern: label text, Refresh, then a 10 ms pause per item
    ''' reported.
    ''' </summary>
    Private Sub ItemLabelUpdate(ByVal value As String)
        lblExportingItem.Content = value
        lblExportingItem.Refresh()
        System.Threading.Thread.Sleep(10)
    End Sub
End Class
