' Base for an export/import wizard dialog that shows a definition document as a tree plus a grid
' of fields. GetXMLDocument loads the definition into exportImport and must run before
' PopulateTree, which mirrors each element that has children as a tree node tagged with its slash
' path. GetXElement turns that tag back into an element. Selecting a node goes through
' SetControlValues, which refills the shared dtFieldDetails table with the node's leaf children.
' That table is bound to the grid by CustomizeGrid after ConstructDataTable has defined its
' columns. Grid edits and the select-all/clear actions write back through the overridable
' SetExportImport.
Imports System.Data
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows
Imports System.Xml.Linq

Imports FlarenetFramework
Imports FnetResources


Imports Infragistics.Windows.DataPresenter
Imports System.Xml
Imports System.Xml.XPath
Imports System.Windows.Controls


Public Class ExportImportWizardBase
    Inherits DialogBase
    ''' <summary>
    ''' Shared by every grid method; columns are fixed by index: 0 data item name, 1 export/import
    ''' flag, 2 customized name, 3 description.
    ''' </summary>
    Private dtFieldDetails As DataTable = New DataTable

    Protected index As Integer = 1
    ''' <summary>
    ''' Default definition files; GetXMLDocument reads these only when iOptionIndex is 0 and the
    ''' file exists.
    ''' </summary>
    Protected FORMAT_DefXML_PATH As String
    Protected FORMAT_DefExcel_PATH As String
    Protected FORMAT_DefAccess_PATH As String
    Protected exportImport As FlarenetFramework.ExportImportBase
    Protected ActiveTreeNode As TreeViewItem
    ''' <summary>
    ''' Definition element whose leaf children are in the grid; ChangeUltraCell does nothing while
    ''' it is Nothing.
    ''' </summary>
    Protected ActiveDefElement As XElement

    Protected Overridable Function IsExportImport(ByVal node As XmlNode) As Boolean
        Return False
    End Function

    Protected Overridable Sub SaveTarget(ByVal node As XmlNode, ByVal treenode As TreeViewItem)

    End Sub

    ''' <summary>
    ''' Open-file dialog; returns the chosen path or String.Empty. When bCheckFileExists is True the
    ''' dialog refuses names of files that do not exist.
    ''' </summary>
    Protected Function GetFileName(ByVal strTitle As String, ByVal strFilter As String, ByVal bCheckFileExists As Boolean) As String
        Dim file As New System.Windows.Forms.OpenFileDialog()
        file.Title = strTitle
        file.Filter = strFilter
        file.RestoreDirectory = True
        file.CheckFileExists = bCheckFileExists
        If file.ShowDialog() <> System.Windows.Forms.DialogResult.None AndAlso Not String.IsNullOrEmpty(file.FileName) Then
            Return file.FileName
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Save-file dialog counterpart; OverwritePrompt is off, so choosing an existing file returns
    ''' its path without a warning.
    ''' </summary>
    Public Function GetFileName(ByVal strTitle As String, ByVal strFilter As String) As String
        Dim file As New System.Windows.Forms.SaveFileDialog()
        file.Title = strTitle
        file.Filter = strFilter
        file.RestoreDirectory = True
        file.OverwritePrompt = False
        If file.ShowDialog() <> System.Windows.Forms.DialogResult.None AndAlso Not String.IsNullOrEmpty(file.FileName) Then
            Return file.FileName
        End If
        Return String.Empty
    End Function


    ''' <summary>
    ''' Picks the file type from the extension and fills exportImport's definition. For iOptionIndex
    ''' 0 it uses the saved default definition if that file exists, otherwise it generates one with
    ''' every item set to Yes. Option 1 generates one with every item set to No, and option 2 loads
    ''' strDefFileName. Other option values, or an unmatched extension, leave the definition
    ''' unchanged. EndsWith is case-sensitive, so a path ending in ".XML" matches no branch.
    ''' </summary>
    Protected Sub GetXMLDocument(ByVal strFileName As String, ByVal iOptionIndex As Integer, ByVal strDefFileName As String)
        ' The running application's file version is stamped on the definition for every recognised
        ' type.
        Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetEntryAssembly.Location)
        If strFileName.EndsWith(".mdb") Then
            exportImport.FileType = FlarenetFramework.ExportImportBase.en_FileType.mdb
            exportImport.Version = versionInfo.FileVersion
            If iOptionIndex = 0 Then
                If Not System.IO.File.Exists(FORMAT_DefAccess_PATH) Then
                    exportImport.ExportOrImport = FlarenetFramework.Common.en_YesNo.Yes.ToString
                    exportImport.GetDefXML(True)
                Else
                    exportImport.GetDefXML(FORMAT_DefAccess_PATH)
                End If
            ElseIf iOptionIndex = 1 Then
                exportImport.ExportOrImport = FlarenetFramework.Common.en_YesNo.No.ToString
                exportImport.GetDefXML(True)
            ElseIf iOptionIndex = 2 Then
                exportImport.GetDefXML(strDefFileName)
            End If
        ElseIf strFileName.EndsWith(".xls") Then
            exportImport.FileType = FlarenetFramework.ExportImportBase.en_FileType.xls
            exportImport.Version = versionInfo.FileVersion
            If iOptionIndex = 0 Then
                If Not System.IO.File.Exists(FORMAT_DefExcel_PATH) Then
                    exportImport.ExportOrImport = FlarenetFramework.Common.en_YesNo.Yes.ToString
                    exportImport.GetDefXML(True)
                Else
                    exportImport.GetDefXML(FORMAT_DefExcel_PATH)
                End If
            ElseIf iOptionIndex = 1 Then
                exportImport.ExportOrImport = FlarenetFramework.Common.en_YesNo.No.ToString
                exportImport.GetDefXML(True)
            ElseIf iOptionIndex = 2 Then
                exportImport.GetDefXML(strDefFileName)
            End If

        ElseIf strFileName.EndsWith(".xlsx") Then
            ' ".xlsx" does not end with ".xls", so it reaches this branch, and it is treated as
            ' the same xls type.
            exportImport.FileType = FlarenetFramework.ExportImportBase.en_FileType.xls
            exportImport.Version = versionInfo.FileVersion
            If iOptionIndex = 0 Then
                If Not System.IO.File.Exists(FORMAT_DefExcel_PATH) Then
                    exportImport.ExportOrImport = FlarenetFramework.Common.en_YesNo.Yes.ToString
                    exportImport.GetDefXML(True)
                Else
                    exportImport.GetDefXML(FORMAT_DefExcel_PATH)
                End If
            ElseIf iOptionIndex = 1 Then
                exportImport.ExportOrImport = FlarenetFramework.Common.en_YesNo.No.ToString
                exportImport.GetDefXML(True)
            ElseIf iOptionIndex = 2 Then
                exportImport.GetDefXML(strDefFileName)
            End If

        ElseIf strFileName.EndsWith(".xml") Then
            exportImport.FileType = FlarenetFramework.ExportImportBase.en_FileType.xml
            exportImport.Version = versionInfo.FileVersion
            If iOptionIndex = 0 Then
                If Not System.IO.File.Exists(FORMAT_DefXML_PATH) Then
                    exportImport.ExportOrImport = FlarenetFramework.Common.en_YesNo.Yes.ToString
                    exportImport.GetDefXML(True)
                Else
                    exportImport.GetDefXML(FORMAT_DefXML_PATH)
                End If
            ElseIf iOptionIndex = 1 Then
                exportImport.ExportOrImport = FlarenetFramework.Common.en_YesNo.No.ToString
                exportImport.GetDefXML(True)
            ElseIf iOptionIndex = 2 Then
                exportImport.GetDefXML(strDefFileName)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Populate the data tree
    ''' </summary>
    Protected Sub PopulateTree(ByVal ultraTree As TreeView, ByVal strExportImport As String)
        ' Rebuilds from scratch: a single "Objects" root whose children mirror the elements under
        ' DefDocument.Root.
        ultraTree.Items.Clear()
        'if exportImport is nesting,wrap the starting node by 'Objects'
        Dim treeNode As New TreeViewItem

        Dim tx As New TextBlock
        tx.Text = "Objects"
        treeNode.Header = tx

        treeNode.IsExpanded = True
        ultraTree.Items.Add(treeNode)
        PopulateTree(exportImport.DefDocument.Root, treeNode.Items, String.Empty)
    End Sub

    ''' <summary>
    ''' set the style (bold or not) of item in single line Or in tree With a item templet
    ''' </summary>
    Protected Sub SetNodeBold(ByVal node As TreeViewItem, ByVal bBlod As Boolean)
        If bBlod Then
            ' Header is reached late-bound; this works because PopulateTree always sets it to a
            ' TextBlock.
            node.Header.FontWeight = FontWeights.Bold
        Else
            node.Header.FontWeight = FontWeights.Normal
        End If
    End Sub

    Protected Sub ConstructDataTable(ByVal strExportImport As String, ByVal strCustomizedColumn As String)
        ' Columns are created only on the first call, so later calls with different header text
        ' change nothing.
        If dtFieldDetails.Columns.Count = 0 Then
            dtFieldDetails.Columns.Add("Data Item", GetType(String))
            dtFieldDetails.Columns.Add("  " + strExportImport + "  ", GetType(Boolean))
            dtFieldDetails.Columns.Add(strCustomizedColumn, GetType(String))
            dtFieldDetails.Columns.Add("Description", GetType(String))
        End If
    End Sub

    Protected Sub CustomizeGrid(ByVal grd As Infragistics.Windows.DataPresenter.XamDataGrid)

        ' Detaching the source and clearing the layouts makes the grid regenerate its field layout
        ' from the table's current columns.
        grd.DataSource = Nothing
        grd.FieldLayouts.Clear()
        grd.DataSource = dtFieldDetails.DefaultView


        If grd.FieldLayouts.Count > 0 Then
            grd.FieldLayouts(0).FieldSettings.LabelHeight = 30
            ' Name and description are read-only, leaving only the flag and customized-name
            ' columns editable.
            grd.FieldLayouts(0).Fields(0).Settings.AllowEdit = False
            grd.FieldLayouts(0).Fields(3).Settings.AllowEdit = False
            For Each field As Field In grd.FieldLayouts(0).Fields
                field.PerformAutoSize(FieldAutoSizeOptions.All, FieldAutoSizeScope.AllRecords)
            Next
            grd.FieldLayoutSettings.AutoFitMode = AutoFitMode.ExtendLastField
        End If

    End Sub

    Protected Function IsSelectCorrectNode(ByVal ultraTree As TreeView) As Boolean
        ' If the synthetic "Objects" root is selected, selection moves to its first child and
        ' False tells the caller to wait for that real node.
        If ultraTree.SelectedItem.header.text.Equals("Objects") Then
            CType(ultraTree.Items(0).Items(0), TreeViewItem).IsSelected = True
            Return False
        Else
            Return True
        End If
    End Function

    Protected Sub PopulateDetailsAboutNode(ByVal treeNode As TreeViewItem, ByVal xmlNode As XmlNode)
        SetControlValues(xmlNode, treeNode)
    End Sub

    ''' <summary>
    ''' Set whether export or import object
    ''' </summary>
    Protected Sub ChangeUltraCell(ByVal node As XElement, ByVal iCol As Integer, ByVal strCell As String, ByVal strKey As String)
        ' Writes a grid edit back to the definition: iCol 1 is the flag column, iCol 2 the
        ' customized-name column, and any other column is ignored.
        If ActiveDefElement Is Nothing Then
            Exit Sub
        End If

        If iCol = 1 Then

            ' The cell text (e.g. "True") is converted to Boolean and stored as Yes/No.
            If CType(strCell, Boolean) Then
                strCell = FlarenetFramework.Common.en_YesNo.Yes.ToString
            Else
                strCell = FlarenetFramework.Common.en_YesNo.No.ToString
            End If

            ' node must have a child named strKey, since First throws when there is none.
            Dim objResult As XElement = node.Elements(strKey).First
            SetExportImport(objResult, strCell)

        ElseIf iCol = 2 Then
            ' a customized item was changed  
            XmlUtility.SetAttributeValue(ActiveDefElement.Elements(strKey).FirstOrDefault, FlarenetFramework.Common.en_Attribute.customizedname.ToString, strCell)

        End If
    End Sub

    Protected Function GetXElement(ByVal treenode As TreeViewItem) As XElement
        ' The tag is a relative path such as "A/B", so this selects Root/A/B.
        Return exportImport.DefDocument.Root.XPathSelectElement(CType(treenode.Tag, String))
    End Function

    Protected Sub ExportImportAll(ByVal element As XElement)
        ' Every grid row is checked even when no child element matches its name. Matching trims
        ' names and ignores case, so the row "Name" updates a child element called "name".
        For Each Row As DataRow In dtFieldDetails.Rows
            Row(1) = True
            Dim strName As String = Row.Item(0).ToString.Trim
            Dim node As XElement = (From el In element.Elements Where String.Compare(el.Name.ToString.Trim, strName, True) = 0 Select el).FirstOrDefault
            If node IsNot Nothing Then
                SetExportImport(node, FlarenetFramework.Common.en_YesNo.Yes.ToString)
            End If
        Next
    End Sub

    Protected Sub ClearAll(ByVal element As XElement)
        For Each Row As DataRow In dtFieldDetails.Rows
            ' Mirror of ExportImportAll: unchecks every row and sets each matching element to No.
            Row(1) = False
            Dim strName As String = Row.Item(0).ToString.Trim
            Dim node As XElement = (From el In element.Elements Where String.Compare(el.Name.ToString.Trim, strName, True) = 0 Select el).FirstOrDefault
            If node IsNot Nothing Then
                SetExportImport(node, FlarenetFramework.Common.en_YesNo.No.ToString)
            End If
        Next
    End Sub


    Private Sub PopulateTree(ByVal fatherNode As XElement, ByVal nodes As ItemCollection, ByVal path As String)
        Dim node As TreeViewItem = Nothing
        For Each el As XElement In fatherNode.Elements

            ' Only elements with children become tree nodes; leaf elements appear as grid rows
            ' through SaveFieldDetails.
            If el.HasElements Then
                node = New TreeViewItem

                Dim tx As New TextBlock

                tx.Text = el.Name.ToString()
                node.Header = tx

                ' Top-level nodes get the bare name, deeper ones the parent path plus "/": child B
                ' under A gets "A/B". This is the path GetXElement feeds to XPath.
                If String.IsNullOrEmpty(path) Then
                    node.Tag = el.Name.ToString()
                Else
                    node.Tag = path + "/" + el.Name.ToString()
                End If

                nodes.Add(node)

                ' Bold marks the nodes that the definition currently flags for export or import.
                If exportImport.IsExportOrImport(el) Then
                    SetNodeBold(node, True)
                End If

                PopulateTree(el, node.Items, node.Tag)
            End If

        Next
    End Sub

    Protected Overridable Sub SetExportImport(ByVal node As XElement, ByVal strValue As String)

    End Sub

    Protected Sub SetControlValues(ByVal node As XmlNode, ByVal treenode As TreeViewItem)
        ' SaveTarget runs before the rows are cleared, so a derived class can record the newly
        ' selected node first.
        SaveTarget(node, treenode)
        dtFieldDetails.Rows.Clear()
        ' A node without children leaves the grid empty.
        If node.HasChildNodes Then
            SaveFieldDetails(node)
        End If
    End Sub

    Protected Sub SaveFieldDetails(ByVal node As XmlNode)
        Dim row As DataRow
        For Each xn As XmlNode In node.ChildNodes
            ' Nested children are skipped here because they already appear as tree nodes.
            If Not xn.HasChildNodes Then
                row = dtFieldDetails.NewRow

                row.Item(0) = xn.Name

                If IsExportImport(xn) Then
                    row.Item(1) = True
                Else
                    row.Item(1) = False
                End If

                row.Item(2) = exportImport.GetAttribute(xn, FlarenetFramework.Common.en_Attribute.customizedname.ToString)
                ' Description comes from the resource key "Property_" plus the element name, e.g.
                ' "Property_Name".
                row.Item(3) = ResourceHelper.GetString("Property_" + xn.Name)
                dtFieldDetails.Rows.Add(row)
            End If
        Next
    End Sub

End Class
