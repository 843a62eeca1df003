' Lets the user edit the view model's list of scenario mapping rules in a grid whose combo editors
' take their items from the view model's rule and scenario-type lists. One row, flagged by
' MaskType, is the blank entry row at the end. Once its criterion is set and its Flarenet scenario
' is known, it becomes a normal row and a new blank row is added, with DisplayID renumbered.
' Removal renumbers the rows too. Most edit handlers end with ReEvaluateCommand so the OK button's
' enabled state is worked out again, and the ShowRuleResult command lists the simulator scenarios
' a rule matches.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Controls
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.Helpers
Imports System.Windows.Controls.Primitives


Public Class AutoMapDialog
    Public eventSetter As System.Windows.EventSetter
    Public Property ViewModel As AutoMapDialogViewModel
    ''' <summary>
    ''' Set only while a row is being removed, so focus and text handlers fired by the list change
    ''' return early instead of adding a new blank row.
    ''' </summary>
    Private IsRemoving As Boolean = False
    Private Shared _ShowRuleResultCommand As New System.Windows.Input.RoutedUICommand
    Public Shared Property ShowRuleResultCommand() As System.Windows.Input.RoutedUICommand
        Get
            Return _ShowRuleResultCommand
        End Get
        Set(ByVal value As System.Windows.Input.RoutedUICommand)
            _ShowRuleResultCommand = value
        End Set
    End Property

    ''' <summary>
    ''' ViewModel must be assigned before InitData, because InitData reads its lists straight away.
    ''' </summary>
    Public Sub New(ByVal viewModel As AutoMapDialogViewModel)
        ' This call is required by the designer.
        InitializeComponent()

        Me.ViewModel = viewModel
        InitData()
    End Sub

    Private Sub InitData()
        ' Both providers are resources of the grid; DirectCast throws if either is missing or of
        ' another type.
        Dim ruleItemsProvider As ComboBoxItemsProvider = DirectCast(Me.xdg_AutoMap.FindResource("RuleItemsProvider"), ComboBoxItemsProvider)
        Dim criterionItemsProvider As ComboBoxItemsProvider = DirectCast(Me.xdg_AutoMap.FindResource("CriterionItemsProvider"), ComboBoxItemsProvider)

        ruleItemsProvider.ItemsSource = ViewModel.ScenarioMappingRuleList
        criterionItemsProvider.ItemsSource = ViewModel.HysysScenarioTypeList


        ' Edits are committed on each cell change or when focus leaves, so the row objects are
        ' current when validation runs.
        xdg_AutoMap.UpdateMode = UpdateMode.OnCellChangeOrLostFocus
        xdg_AutoMap.RecordLoadMode = RecordLoadMode.PreloadRecords
        xdg_AutoMap.RecordContainerGenerationMode = ItemContainerGenerationMode.Virtualize
        xdg_AutoMap.DataSourceResetBehavior = DataSourceResetBehavior.DiscardExistingRecords
        xdg_AutoMap.DataSource = ViewModel.MappingItemList
        ' The OK button's bindings resolve against the mapping list itself, which
        ' ReEvaluateCommand later re-reads.
        btn_OK.DataContext = ViewModel.MappingItemList
    End Sub


    ''' <summary>
    ''' The dialog closes first, and then the view model applies the new rules to the import.
    ''' </summary>
    Private Sub btn_OK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
        Me.ViewModel.UpdateNewRulesToImportHysysPSV()
    End Sub
    ''' <summary>
    ''' Numbers every row from 1, turns any masked row into a normal one (keeping the last such
    ''' row), and adds a new masked row using the first rule and the next number. With three rows
    ''' where the third is masked, the rows become 1, 2 and 3 with none masked, and the new blank
    ''' row is 4. The former blank row is then made active and scrolled into view, and the view
    ''' model's scenario lists are refreshed. It throws if ScenarioMappingRuleList is empty.
    ''' </summary>
    Private Sub AddNewBlankRowAtBehand()

        Dim maskitem As ScenarioMappingRuleItem = Nothing
        Dim originId As Integer = 1
        For Each item As ScenarioMappingRuleItem In ViewModel.MappingItemList
            item.DisplayID = originId
            originId = originId + 1
            If item.MaskType Then
                item.MaskType = False
                maskitem = item
            End If
        Next

        Dim blankRowItem As New ScenarioMappingRuleItem(Nothing, ViewModel.ScenarioMappingRuleList(0), Nothing)
        blankRowItem.MaskType = True
        blankRowItem.DisplayID = originId
        ViewModel.MappingItemList.Add(blankRowItem)

        Dim targeRcd As DataRecord = Nothing

        If maskitem IsNot Nothing Then targeRcd = Me.xdg_AutoMap.GetRecordFromDataItem(maskitem, True)

        If targeRcd IsNot Nothing Then
            targeRcd.IsActive = True
            xdg_AutoMap.BringCellIntoView(targeRcd.Cells(0))
            xdg_AutoMap.ActiveDataItem = maskitem
        End If
        ViewModel.DynamicUpdateFntScenarioList()
    End Sub

    ''' <summary>
    ''' The clicked TextBlock's Tag carries the row item to remove. Marking the event handled keeps
    ''' the click from reaching the cell underneath.
    ''' </summary>
    Private Sub xte_Remove_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
        Me.IsRemoving = True
        Dim targeItem As ScenarioMappingRuleItem = CType(CType(sender, TextBlock).Tag, ScenarioMappingRuleItem)
        ViewModel.MappingItemList.Remove(targeItem)

        ' Renumbers the rows left after removal, so removing row 2 of 4 leaves the rows 1, 2 and
        ' 3.
        Dim disID As Integer = 1
        For Each item As ScenarioMappingRuleItem In ViewModel.MappingItemList
            item.DisplayID = disID
            disID = disID + 1
        Next

        Me.IsRemoving = False
        ReEvaluateCommand()
    End Sub

    ''' <summary>
    ''' Only normal rows are listed. A blank or empty criterion gives "No match found" straight
    ''' away.
    ''' </summary>
    Private Sub ShowRuleResultCMD_Executed(sender As System.Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim targetItem As ScenarioMappingRuleItem = CType(e.Parameter, ScenarioMappingRuleItem)
        If targetItem IsNot Nothing AndAlso targetItem.MaskType = False Then
            Me.lb_MatchedScenarios.Items.Clear()
            Me.tb_SelectScenario.Text = Nothing
            Me.tb_SelectScenario.Text = targetItem.FntScenario
            Dim Rule As String = targetItem.Rule
            Dim criterion As String = targetItem.Criterion
            If (String.IsNullOrEmpty(criterion)) Then
                Me.lb_MatchedScenarios.Items.Add("No match found")
                Exit Sub
            End If

            ' Every scenario of every PSV map is tested. "Type is" needs the scenario type to
            ' equal the criterion, and "Name contains" needs the name to contain it, both ignoring
            ' case. A criterion of "fire" matches the name "External Fire". Each match is shown as
            ' "PSV | scenario | type".
            If Not (ViewModel Is Nothing Or ViewModel.hysysPSVObject Is Nothing) Then
                For Each hyPSV As FlarenetFramework.SimulatorFntPSVMap In ViewModel.hysysPSVObject.PSVMaps
                    For Each hyScenario As FlarenetFramework.SimulatorFntPSVScenarioMap In hyPSV.ScenarioMaps
                        Dim concludedOnceScenarioAdded As Integer = 0

                        If String.Equals(Rule, "Type is") AndAlso Not hyScenario.SimulatorScenarioName Is Nothing AndAlso hyScenario.SimulatorScenarioType IsNot Nothing AndAlso String.Equals(criterion.ToLower(), hyScenario.SimulatorScenarioType.ToLower()) Then
                            Me.lb_MatchedScenarios.Items.Add(String.Format("{0}   |   {1}   |   {2}", hyPSV.SimulatorPSVName, hyScenario.SimulatorScenarioName, hyScenario.SimulatorScenarioType))
                        End If

                        If concludedOnceScenarioAdded = 0 AndAlso String.Equals(Rule, "Name contains") AndAlso Not hyScenario.SimulatorScenarioName Is Nothing AndAlso hyScenario.SimulatorScenarioName.ToLower().Contains(criterion.ToLower()) Then
                            Me.lb_MatchedScenarios.Items.Add(String.Format("{0}   |   {1}   |   {2}", hyPSV.SimulatorPSVName, hyScenario.SimulatorScenarioName, hyScenario.SimulatorScenarioType))
                        End If
                    Next
                Next
            End If

            ' No match under either rule still leaves one line of feedback in the list.
            If Me.lb_MatchedScenarios.Items.Count = 0 Then
                Me.lb_MatchedScenarios.Items.Add("No match found")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The command is enabled only for a non-null row that is not the blank entry row; a parameter
    ''' of another type throws at the cast.
    ''' </summary>
    Private Sub ShowRuleResultCMD_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.Handled = True
        If e.Parameter Is Nothing Then
            e.CanExecute = False
            Exit Sub
        End If
        Dim targetItem As ScenarioMappingRuleItem = CType(e.Parameter, ScenarioMappingRuleItem)
        If targetItem Is Nothing Then
            e.CanExecute = False
            Exit Sub
        End If
        If targetItem.MaskType Then
            e.CanExecute = False
            Exit Sub
        End If
        e.CanExecute = True
    End Sub
    ''' <summary>
    ''' Walks up the visual tree from the label to the nearest Grid named "parentGrid", whose Tag
    ''' holds a ToggleButton whose Tag holds the target editor. The label's Tag text is copied into
    ''' that editor and the toggle is unchecked. If no such grid is found, nothing happens.
    ''' </summary>
    Private Sub Label_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim srcLabel As Label = CType(sender, Label)
        Dim parent As DependencyObject = srcLabel
        Dim parentGrid As Grid = Nothing
        While (parent IsNot Nothing)

            If TypeOf parent Is Grid Then
                parentGrid = CType(parent, Grid)
                If (parentGrid.Name = "parentGrid") Then
                    Exit While
                Else
                    parentGrid = Nothing
                End If
            End If
            parent = VisualTreeHelper.GetParent(parent)
        End While
        If parentGrid IsNot Nothing Then
            Dim srcToggle As ToggleButton = CType(parentGrid.Tag, ToggleButton)
            CType(srcToggle.Tag, XamTextEditor).Text = CType(srcLabel.Tag, String)
            srcToggle.IsChecked = False

            ReEvaluateCommand()
        End If

    End Sub

    ''' <summary>
    ''' Only a rule change made while the drop-down is open clears the row's criterion, because the
    ''' criterion is read according to the rule.
    ''' </summary>
    Private Sub Rule_tb_ValuePresenter_SelectedItemChanged_Rule(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        Dim targetEditor As XamComboEditor = CType(sender, XamComboEditor)
        If targetEditor.IsDropDownOpen Then
            CType(targetEditor.Tag, ScenarioMappingRuleItem).Criterion = Nothing
            ReEvaluateCommand()
        End If
    End Sub

    ''' <summary>
    ''' Editing a row's properties leaves the collection reference unchanged, so the IsEnabled
    ''' binding never updates itself; UpdateTarget reads the source again and runs its converter.
    ''' Nothing happens if the button has no such binding.
    ''' </summary>
    Public Sub ReEvaluateCommand()
        Dim bindingExpression As System.Windows.Data.BindingExpression = Me.btn_OK.GetBindingExpression(System.Windows.UIElement.IsEnabledProperty)
        If bindingExpression IsNot Nothing Then bindingExpression.UpdateTarget()
    End Sub

    Private Sub xte_Criterion_LostKeyboardFocus(sender As System.Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        If Me.IsRemoving Then Exit Sub
        Dim xte As XamTextEditor = CType(sender, XamTextEditor)
        If xte Is Nothing Then Exit Sub
        Dim rlitem As ScenarioMappingRuleItem = CType(xte.Tag, ScenarioMappingRuleItem)
        If rlitem Is Nothing Then Exit Sub
        ' The blank row is promoted only when it has a criterion and its scenario is in the view
        ' model's Flarenet list. Focus then returns to the editor.
        If rlitem.MaskType And rlitem.Criterion IsNot Nothing And Me.ViewModel.FlarenetScenarioList.Contains(rlitem.FntScenario) Then
            AddNewBlankRowAtBehand()
            xte.Focus()
        End If
        ReEvaluateCommand()
    End Sub

    Private Sub xte_Criterion_TextChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of String))

        If Me.IsRemoving Then Exit Sub
        Dim xte As XamTextEditor = CType(sender, XamTextEditor)

        ' Editable editors only revalidate. Only read-only editors go on to check whether the
        ' blank row can be promoted.
        If xte Is Nothing Or (Not xte.IsReadOnly) Then

            ReEvaluateCommand()

            Exit Sub
        End If

        Dim rlitem As ScenarioMappingRuleItem = CType(xte.Tag, ScenarioMappingRuleItem)
        If rlitem Is Nothing Then Exit Sub

        If rlitem.MaskType And rlitem.Criterion IsNot Nothing And rlitem.MaskType And rlitem.Criterion IsNot Nothing And Me.ViewModel.FlarenetScenarioList.Contains(rlitem.FntScenario) Then
            AddNewBlankRowAtBehand()
        End If

        ReEvaluateCommand()
    End Sub

    Private Sub MixCellStyleScenario_tb_ValuePresenter_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Me.IsRemoving Then Exit Sub
        Dim targeEditor As XamComboEditor = CType(sender, XamComboEditor)
        If targeEditor Is Nothing Then Exit Sub

        Dim rlitem As ScenarioMappingRuleItem = CType(targeEditor.Tag, ScenarioMappingRuleItem)
        If rlitem Is Nothing Then Exit Sub
        ' A row with no scenario list to check against is left unchanged.
        If rlitem.FntScenarioList Is Nothing OrElse rlitem.FntScenarioList.Count = 0 Then Exit Sub

        ' A normal row whose chosen scenario is not in its own list has that scenario cleared.
        If rlitem.MaskType = False And Not rlitem.FntScenarioList.Contains(rlitem.FntScenario) Then
            rlitem.FntScenario = Nothing
            Exit Sub
        End If

        If rlitem.MaskType And rlitem.Criterion IsNot Nothing And rlitem.MaskType And rlitem.Criterion IsNot Nothing And Me.ViewModel.FlarenetScenarioList.Contains(rlitem.FntScenario) Then

            AddNewBlankRowAtBehand()
        End If

    End Sub

    Private Sub MixCellStyleScenario_tb_ValuePresenter_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs)
        If Me.IsRemoving Then Exit Sub
        Dim targeEditor As XamComboEditor = CType(sender, XamComboEditor)
        ' A key pressed while the combo is in edit mode with focus inside opens its drop-down.
        If targeEditor IsNot Nothing AndAlso (targeEditor.IsKeyboardFocusWithin And targeEditor.IsInEditMode) Then targeEditor.IsDropDownOpen = True
    End Sub

    Private Sub MixCellStyleScenario_tb_ValuePresenter_SelectedItemChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Object))
        ViewModel.DynamicUpdateFntScenarioList()
    End Sub

    Private Sub MixCellStyleScenario_tb_ValuePresenter_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Object))
        ReEvaluateCommand()
    End Sub
End Class
