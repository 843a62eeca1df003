Imports Infragistics.Windows.Ribbon
Imports FnetResources
Imports FlarenetFramework
Imports System.Linq
Imports Infragistics.Windows.Editors
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Collections.ObjectModel

'LabelsEditor
Partial Public Class LabelsEditor
    Inherits Window
    ''' <summary>
    ''' Working copy of the preference labels. The preference list itself is rewritten only when OK
    ''' is pressed.
    ''' </summary>
    Private _customLabelList As New ObservableCollection(Of CustomerLabel)

    ''' <summary>
    ''' get one list of string for all flowsheet lable names, only for the procedure or function. 
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly tmpLabelNameList As New List(Of String)

    ''' <summary>
    ''' Label to select when the window opens. After OK it holds the label that was chosen.
    ''' </summary>
    Private _currentIndex As Integer

    Public Property CurrentIndex() As Integer
        Get
            Return _currentIndex
        End Get
        Set(ByVal value As Integer)
            _currentIndex = value
        End Set
    End Property

    Public Sub New(ByVal index As Integer)

        ' copy the labels when the wizard is open.
        For Each label As CustomerLabel In FlarenetApplication.Instance.GetPreferences.CustomerLabelList
            ' The list and index are filled before InitializeComponent, because OnInitialized
            ' reads both.
            _customLabelList.Add(New CustomerLabel(label.LabelName, label.Locked, label.LabelUnitList))
        Next
        _currentIndex = index
        ' This call is needed by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Provides a way to add any tasks that need to executed after the UserControl has been initialized
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)

        ' Since this code will only get executed when customer change data engieering units, the code need get the label, select it automatically. The default is the last label.
        ' just add the unit into the new label. Get all of the enum items for display label types
        Dim unitsList As List(Of Common.EnumItem) = Common.GetEnumItems(GetType(Common.en_DisplayLabelType))
        ' Remove empty unit and customer unit
        Dim displayTypeEnumItems As New List(Of Common.EnumItem)
        ' Placeholder and header entries are dropped so that only real unit types can be added to
        ' a label.
        For Each enumItem In unitsList.Where(Function(f) f.Value <> Common.en_DisplayLabelType.empty_unit And f.Value <> Common.en_DisplayLabelType.none And f.Value <> Common.en_DisplayLabelType.precision_header And f.Value <> Common.en_DisplayLabelType.engineering_header And f.Value <> Common.en_DisplayLabelType.label_header And f.Value <> Common.en_DisplayLabelType.customer_header)
            displayTypeEnumItems.Add(enumItem)
        Next

        ' Sorted by description, so index 0 selects the alphabetically first unit.
        labelUnitsCom.ItemsSource = displayTypeEnumItems.OrderBy(Function(x) x.Description)
        labelUnitsCom.DisplayMemberPath = "Description"
        labelUnitsCom.ValuePath = "Value"
        labelUnitsCom.SelectedIndex = 0

        flowsheetLabels.ItemsSource = _customLabelList
        flowsheetLabels.DisplayMemberPath = "LabelName"
        flowsheetLabels.SelectedIndex = _currentIndex

        ' Binding to the selected label keeps the unit list in step with the selection. With
        ' nothing selected, the unit list shows nothing.
        Dim binding As New Binding
        binding.Source = flowsheetLabels
        binding.Path = New PropertyPath("SelectedItem.LabelUnitList")
        labelUnitList.SetBinding(ListBox.ItemsSourceProperty, binding)


        ' do not need clear, always in the initial.
        ' get one list of string for all flowsheet lable names, only for the procedure or function. 
        For Each clBase As CustomerLabel In flowsheetLabels.Items
            ' Names are stored in upper case so that duplicate checks ignore case. This list runs
            ' parallel to _customLabelList, and rename and delete depend on both sharing the same
            ' indices.
            tmpLabelNameList.Add(clBase.LabelName.ToUpper)
        Next
    End Sub

    ''' <summary>
    ''' Create default Customer Label Name.
    ''' </summary>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Private Function CreateCustomLabelName() As String
        Dim index As Integer = 1
        Dim newLabName As String = "Custom" & index

        ' The list is rescanned Count+1 times so that a name bumped past an earlier entry is
        ' checked again. For example, [Custom2, Custom1] first yields Custom2, then Custom3. This
        ' comparison ignores case.
        For i As Integer = 0 To _customLabelList.Count
            For Each tmpClBase As CustomerLabel In _customLabelList
                If String.Compare(tmpClBase.LabelName, newLabName, True) = 0 Then
                    index += 1
                    newLabName = "Custom" & index
                End If
            Next
        Next
        Return newLabName

    End Function
    ''' <summary>
    ''' Add action
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub AddLabelBtn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AddLabelBtn.Click
        Dim cl As New CustomerLabel

        cl.LabelName = CreateCustomLabelName()

        ' Ensures a unit list exists, so the count and contains checks in AddUnitBtn_Click do not
        ' fail.
        If cl.LabelUnitList Is Nothing Then
            cl.LabelUnitList = New ObservableCollection(Of String)
        End If
        _customLabelList.Add(cl)

        ' Appended at the end, matching the new label's index in _customLabelList.
        tmpLabelNameList.Add(cl.LabelName.ToUpper)
        flowsheetLabels.SelectedItem = cl
    End Sub

    ''' <summary>
    ''' Add the unit dispaly type into the selected label
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub AddUnitBtn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AddUnitBtn.Click
        If flowsheetLabels.SelectedItem IsNot Nothing Then
            ' A label holds at most three units. At the limit, the tip is shown and nothing is
            ' added.
            If _customLabelList(flowsheetLabels.SelectedIndex).LabelUnitList.Count >= 3 Then
                tbUnitCountTips.Visibility = Visibility.Visible
            Else
                tbUnitCountTips.Visibility = Visibility.Collapsed
                ' The combo value is the enum's numeric value. It is stored in the label as the
                ' enum's string form, and a unit already present is skipped without notice.
                Dim unitDisplayTypeStr = Common.EnumToString(CType(CType(labelUnitsCom.Value, Byte), Common.en_DisplayLabelType))
                If Not _customLabelList(flowsheetLabels.SelectedIndex).LabelUnitList.Contains(unitDisplayTypeStr) Then
                    _customLabelList(flowsheetLabels.SelectedIndex).LabelUnitList.Add(unitDisplayTypeStr)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Create contextMenu of Label, when right click the item.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ListBoxItem_MouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim curItem As ListBoxItem = TryCast(sender, ListBoxItem)
        If curItem IsNot Nothing Then
            ' Locked labels get no menu, so they cannot be renamed or deleted. The check uses the
            ' currently selected label.
            If _customLabelList(flowsheetLabels.SelectedIndex).Locked = False Then
                Dim cont As New ContextMenu

                Dim rename As New MenuItem
                rename.Name = "RenameMenu"
                rename.Header = "Rename"
                AddHandler rename.Click, AddressOf RenameMenu_Click

                Dim delete As New MenuItem
                delete.Name = "DeleteMenu"
                delete.Header = "Delete"
                AddHandler delete.Click, AddressOf DeleteMenu_Click

                cont.Items.Add(rename)
                cont.Items.Add(delete)

                ' The menu is rebuilt on every right-click and attached to the clicked item.
                curItem.ContextMenu = cont
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rename the selected label.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub RenameMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim tmpItem As CustomerLabel = TryCast(flowsheetLabels.SelectedItem, CustomerLabel)
        If tmpItem IsNot Nothing Then
            Dim tmpName As String = tmpItem.LabelName

            Dim lableEditor As New LableTextEditor(tmpItem.LabelName)
            lableEditor.ShowInTaskbar = False
            lableEditor.Owner = Me
            lableEditor.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner

            If lableEditor.ShowDialog = True Then
                ' The comparison ignores case, so a rename that changes only the case, such as
                ' "custom1" to "Custom1", is dropped.
                If String.Compare(tmpName, lableEditor.TextLabel, True) <> 0 Then
                    If tmpLabelNameList.Contains(lableEditor.TextLabel.ToUpper) Then
                        MessageBox.Show(ResourcesMessage.Message_Duplicate_ObjectName, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer)
                    Else
                        _customLabelList(flowsheetLabels.SelectedIndex).LabelName = lableEditor.TextLabel
                        ' Updates the parallel upper-case entry at the same index.
                        tmpLabelNameList(flowsheetLabels.SelectedIndex) = lableEditor.TextLabel.ToUpper
                    End If
                End If
            End If
            lableEditor = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Delete the selected label from the list.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DeleteMenu_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim tmpItem As CustomerLabel = TryCast(flowsheetLabels.SelectedItem, CustomerLabel)
        If tmpItem IsNot Nothing Then
            If _customLabelList.Contains(tmpItem) Then
                ' The name entry is removed first, while SelectedIndex still points at the deleted
                ' label. Removing from the bound collection changes the selection.
                tmpLabelNameList.RemoveAt(flowsheetLabels.SelectedIndex)
                _customLabelList.RemoveAt(flowsheetLabels.SelectedIndex)
            End If
            'update flowsheet Index.
            flowsheetLabels.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Create contextMenu of Unit, when right click the item.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub LabelUnitList_MouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If _customLabelList(flowsheetLabels.SelectedIndex).Locked = False Then
            Dim item As ListBoxItem = TryCast(sender, ListBoxItem)

            Dim cont As New ContextMenu

            Dim delete As New MenuItem
            delete.Name = "DeleteMenu"
            delete.Header = "Delete"
            AddHandler delete.Click, AddressOf DeleteUnit_Click

            cont.Items.Add(delete)
            item.ContextMenu = cont
        End If
    End Sub

    ''' <summary>
    ''' Delete unit from the customer label.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DeleteUnit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If flowsheetLabels.SelectedItem IsNot Nothing AndAlso labelUnitList.SelectedItem IsNot Nothing Then
            _customLabelList(flowsheetLabels.SelectedIndex).LabelUnitList.RemoveAt(labelUnitList.SelectedIndex)
        End If
    End Sub

    ''' <summary>
    ''' OK to save Customer Label and destory the dialog or window.
    ''' </summary>
    ''' <param name="sender">OJB</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OK_Btn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles OK_Btn.Click
        ' With nothing selected, the last label is used. An empty list gives -1.
        If flowsheetLabels.SelectedIndex < 0 Then
            _currentIndex = flowsheetLabels.Items.Count - 1
        Else
            _currentIndex = flowsheetLabels.SelectedIndex
        End If
        ' Preferences are replaced in full with the working list, in its current order.
        FlarenetApplication.Instance.GetPreferences.CustomerLabelList.Clear()
        For Each tmpLb As CustomerLabel In _customLabelList
            FlarenetApplication.Instance.GetPreferences.CustomerLabelList.Add(tmpLb)
        Next
        DialogResult = True
    End Sub

    ''' <summary>
    ''' A selected item list univised individual items controlled by each item's isSelected property.
    ''' </summary>
    ''' <param name="sender">OJB</param>
    ''' <param name="e">RoutedEventArgs</param>
    ''' <remarks></remarks>
    Private Sub flowsheetLabels_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If flowsheetLabels.SelectedIndex > -1 Then
            ' A label with three or fewer units hides the limit tip. A locked label cannot take
            ' new units.
            If _customLabelList(flowsheetLabels.SelectedIndex).LabelUnitList.Count <= 3 Then
                tbUnitCountTips.Visibility = Visibility.Hidden
            End If
            If _customLabelList(flowsheetLabels.SelectedIndex).Locked Then
                AddUnitBtn.IsEnabled = False
            Else
                AddUnitBtn.IsEnabled = True
            End If
        End If
    End Sub

End Class

'LabelNameEditor
Partial Public Class LableTextEditor
    Inherits Window
    ''' <summary>
    ''' Name prompt. TextLabel is set only when OK is accepted with non-blank text.
    ''' </summary>
    Private _textLabel As String
    Public Property TextLabel() As String
        Get
            Return _textLabel
        End Get
        Set(ByVal value As String)
            _textLabel = value
        End Set
    End Property

    Public Sub New(ByVal name As String)

        Me.InitializeComponent()
        lableText.Text = name

    End Sub
    
    Private Sub btn_OK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btn_OK.Click
        ' Whitespace-only names are rejected, but an accepted name is stored untrimmed.
        If lableText.Text.Trim.Length = 0 Then
            System.Windows.Forms.MessageBox.Show(ResourcesMessage.Message_EmptyLabelName, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, System.Windows.Forms.MessageBoxButtons.OK)
        Else
            TextLabel = lableText.Text
            DialogResult = True
        End If
    End Sub


End Class
