' Drives a six-step dialog that prepares scenarios for dynamic runs. Each Next or Back click moves
' the shared stepIndex by one, and ShowOrHideControls then shows the matching step grid and
' buttons. Entering step 3 switches the solver to hydraulics only, step 4 applies the tracking
' combo to the solver, step 5 binds the details grid, and step 6 runs updateScenario. The scenario
' grids all bind to the same allScenarios collection, whose Update flags are cleared on open and
' read at step 6. Cancelling before step 6 may restore the solver engine saved on open.
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports System.Collections.ObjectModel
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Documents
Imports Infragistics.Windows.Editors
Imports Infragistics.Windows.Ribbon
Imports AspenTech.Visualisation.CommonShell
Imports System.Globalization
Imports System.Windows.Markup
Imports System.Threading
Imports FnetResources
Imports FlarenetInfrastructure

Public Partial Class DynamicAssistantWizard
    Inherits DialogBase

    ''' <summary>
    ''' Scenario collection fetched in OnInitialized; the scenarios, details and final grids all
    ''' bind to this same object, and updateScenario and the final-grid notes read their flags from
    ''' it.
    ''' </summary>
    Dim allScenarios As ObservableCollection(Of Scenario)
    ''' <summary>
    ''' Shared, so one counter serves every instance of the dialog; OnInitialized resets it to 1 on
    ''' each open, and Next and Back change it by one before acting on the new value.
    ''' </summary>
    Private Shared stepIndex As Integer = 0
    Public Shared ReadOnly UpdateCheckCommand As RoutedUICommand = New RoutedUICommand

    Public Event UpdateScenarioEvent(ByVal scenarios As List(Of Scenario))
    ''' <summary>
    ''' Shared event: handlers subscribe on the class and hear of a cancel from any instance, with
    ''' the dialog passed as sender.
    ''' </summary>
    Public Shared Event DynamicAssistantWizardCanceled(ByVal sender As Object)

    Private m_MainWindow As CommonShellWindow = Nothing
    ''' <summary>
    ''' Solver engine captured on open; Cancel restores it only if the engine has since changed and
    ''' no scenario is ready for dynamics.
    ''' </summary>
    Private m_EngineBeforeLoading As en_SolverOption

    Public Property MainWindow() As CommonShellWindow
        Get
            Return Me.m_MainWindow
        End Get
        Set(ByVal value As CommonShellWindow)
            Me.m_MainWindow = value
        End Set
    End Property


    ''' <summary>
    ''' OnInitialized runs from within InitializeComponent, so m_MainWindow is still Nothing at that
    ''' point; it is first needed by the source double-click handler.
    ''' </summary>
    Public Sub New(ByVal mainWindow As AspenTech.Visualisation.CommonShell.CommonShellWindow)

        Me.InitializeComponent()
        Me.m_MainWindow = mainWindow
    End Sub

    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)

        DynamicAssistantWizard.stepIndex = 1

        ' save current engine
        m_EngineBeforeLoading = FlarenetApplication.Instance.GetSolver().SolverEngine

        'Set Default "Off" for all scenarions
        allScenarios = FlarenetApplication.Instance.GetScenarios()
        ' Every scenario starts with Update off, so at step 6 only scenarios whose Update is set
        ' after opening are processed.
        For Each sce As Scenario In allScenarios
            sce.Update = False
        Next

        InitializeScenariosDataGrid()

        'StepIndex 1 : display "Next" button
        ShowOrHideControls(stepIndex)

        'Step4
        InitializeControls()

    End Sub

    ''' <summary>
    ''' Back is visible only on steps 4 to 6, so this moves 4 to 3, 5 to 4 or 6 to 5; returning to 5
    ''' rebinds the details grid so it shows the flags as they now stand, including any
    ''' CollectDetailedResults values set by updateScenario.
    ''' </summary>
    Private Sub btPre_Click(sender As Object, e As RoutedEventArgs)
        stepIndex = stepIndex - 1

        If stepIndex = 5 Then 'StepIndex 4 : Pre cannot be changed or removed
            GetScenariosDetailsGrid()
        End If

        ShowOrHideControls(stepIndex)
    End Sub

    Private Sub btNext_Click(sender As Object, e As RoutedEventArgs)
        stepIndex = stepIndex + 1

        ' Each action runs on entering its step. Step 3 is only entered from step 2, because Back
        ' is hidden on 3, whereas going back from 4 to 3 and forward again reapplies the tracking
        ' choice.
        If stepIndex = 3 Then 'StepIndex 2: Turn Solver to HSGreen
            ChangeSolverToHydr()

        ElseIf stepIndex = 4 Then 'StepIndex 3: Change Tracking Status

            ChangeTrackingStatus()

        ElseIf stepIndex = 5 Then 'GetScenariosDetailsGrid
            GetScenariosDetailsGrid()

        ElseIf stepIndex = 6 Then ' Check Step 6
            btNext.IsEnabled = False
            ' Step 6 is only shown through GenerateScenariosFinalDataGrid, which calls
            ' ShowOrHideControls(6); this call does not do so directly.
            updateScenario()
            btNext.IsEnabled = True

        End If

        ' When updateScenario raises UpdateScenarioEvent instead of showing the final grid, the
        ' dialog keeps the step 5 layout until GenerateScenariosFinalDataGrid is called.
        If stepIndex <> 6 Then 'The last setup (stepIndex = 5) which collectDetailResult = True, No change and Update table since there is No next step
            ShowOrHideControls(stepIndex)
        End If

    End Sub

    Private Sub btCancel_Click(sender As Object, e As RoutedEventArgs)
        ' On step 6 the button reads Finish, so closing keeps all changes and raises no cancel
        ' event.
        If stepIndex = 6 Then
            'Close
        Else

            ' Example: the engine was switched to hydraulics only at step 3 and no scenario is
            ' ready for dynamics, so the saved engine comes back; if any scenario is ready, the
            ' new engine is kept.
            If (FlarenetApplication.Instance.GetSolver().SolverEngine <> m_EngineBeforeLoading AndAlso isAnyScenarioReady() = False) Then
                FlarenetApplication.Instance.GetSolver().SolverEngine = m_EngineBeforeLoading
            End If

            RaiseEvent DynamicAssistantWizardCanceled(Me)

        End If

        Me.Close()

    End Sub


    Private Sub xamDataGrid_FieldLayoutInitialized(ByVal sender As System.Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)
        CustomizeGrid(e.FieldLayout)
    End Sub

    Private Sub CustomizeGrid(ByVal fieldLayout As Infragistics.Windows.DataPresenter.FieldLayout)
        ' Sets keyboard input to US English, then sets each grid's Language from the thread
        ' culture, which WPF uses when formatting numbers and dates in bound cells.
        System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = CultureInfo.GetCultureInfo("en-US")

        Me.dataGridScenariosDetails.Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
        Me.dataGridSourceData.Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
        Me.dataGridScenarios.Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

    End Sub
    ' Update scenarios 
    Private Sub InitializeScenariosDataGrid()
        ' Clearing DataSource first makes the grid rebind even though the same collection object
        ' is assigned again.
        Me.dataGridScenarios.DataSource = Nothing
        Me.dataGridScenarios.DataSource = Me.allScenarios
    End Sub


    Public Sub GenerateScenariosFinalDataGrid()
        Me.dataGridScenariosFinal.DataSource = Nothing
        Me.dataGridScenariosFinal.DataSource = Me.allScenarios
        ' This is the only path that brings up the step 6 layout.
        ShowOrHideControls(6)
    End Sub

    ''' <summary>
    ''' Step 6 hides Next and relabels Cancel as Finish; Back is hidden on steps 1 to 3. A value
    ''' outside 1 to 6 still sets the buttons but leaves every step grid as it was.
    ''' </summary>
    Public Sub ShowOrHideControls(ByVal stepNo As Integer)
        'Buttons
        If (stepNo = 6) Then
            btNext.Visibility = Visibility.Hidden
            btCancel.Content = "Finish"
        Else
            btNext.Visibility = Visibility.Visible
            btCancel.Content = "Cancel"
        End If


        'Grids
        If stepNo = 1 Then
            btPre.Visibility = Visibility.Hidden
            gridStep1.Visibility = Visibility.Visible
            gridStep2.Visibility = Visibility.Hidden
            gridStep3.Visibility = Visibility.Hidden
            gridStep4.Visibility = Visibility.Hidden
            gridStep5.Visibility = Visibility.Hidden
            gridStep6.Visibility = Visibility.Hidden

        ElseIf stepNo = 2 Then
            btPre.Visibility = Visibility.Hidden
            gridStep1.Visibility = Visibility.Hidden
            gridStep2.Visibility = Visibility.Visible
            gridStep3.Visibility = Visibility.Hidden
            gridStep4.Visibility = Visibility.Hidden
            gridStep5.Visibility = Visibility.Hidden
            gridStep6.Visibility = Visibility.Hidden
            ' Step 2 refreshes its solver indicator from the live engine each time it is shown.
            CheckStep2()

        ElseIf stepNo = 3 Then
            btPre.Visibility = Visibility.Hidden
            gridStep1.Visibility = Visibility.Hidden
            gridStep2.Visibility = Visibility.Hidden
            gridStep3.Visibility = Visibility.Visible
            gridStep4.Visibility = Visibility.Hidden
            gridStep5.Visibility = Visibility.Hidden
            gridStep6.Visibility = Visibility.Hidden

        ElseIf stepNo = 4 Then
            btPre.Visibility = Visibility.Visible
            gridStep1.Visibility = Visibility.Hidden
            gridStep2.Visibility = Visibility.Hidden
            gridStep3.Visibility = Visibility.Hidden
            gridStep4.Visibility = Visibility.Visible
            gridStep5.Visibility = Visibility.Hidden
            gridStep6.Visibility = Visibility.Hidden

        ElseIf stepNo = 5 Then
            btPre.Visibility = Visibility.Visible
            gridStep1.Visibility = Visibility.Hidden
            gridStep2.Visibility = Visibility.Hidden
            gridStep3.Visibility = Visibility.Hidden
            gridStep4.Visibility = Visibility.Hidden
            gridStep5.Visibility = Visibility.Visible
            gridStep6.Visibility = Visibility.Hidden

        ElseIf stepNo = 6 Then
            btPre.Visibility = Visibility.Visible
            gridStep1.Visibility = Visibility.Hidden
            gridStep2.Visibility = Visibility.Hidden
            gridStep3.Visibility = Visibility.Hidden
            gridStep4.Visibility = Visibility.Hidden
            gridStep5.Visibility = Visibility.Hidden
            gridStep6.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub CheckStep2()
        ' Shows the green image when the engine is already hydraulics only and the red one
        ' otherwise, so exactly one of the two is visible.
        If FlarenetApplication.Instance.GetSolver().SolverEngine = en_SolverOption.eHydraulicsOnly Then 'Switched to HydraulicsOnly

            'HSGreenY
            Me.imageHSGreenY.Visibility = Visibility.Visible
            'HSRedN
            Me.imageHSRedN.Visibility = Visibility.Collapsed

        Else
            'HSGreenY
            Me.imageHSGreenY.Visibility = Visibility.Collapsed
            'HSRedN
            Me.imageHSRedN.Visibility = Visibility.Visible
        End If

    End Sub

    Private Sub ChangeTrackingStatus()
        ' Any selection other than "Off" turns tracking on.
        If (comBoxTracking.SelectedItem = "Off") Then
            FlarenetApplication.Instance.GetSolver().Dynamic.CompositionalTracking = en_YesNo.eNo
        Else
            FlarenetApplication.Instance.GetSolver().Dynamic.CompositionalTracking = en_YesNo.eYes
        End If
    End Sub

    'Switch solver to HydraulicsOnly
    Private Sub ChangeSolverToHydr()
        ' The wait cursor covers only the SolverOption assignment; afterwards the indicator is set
        ' to green directly, without reading the engine back as CheckStep2 does.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        FlarenetApplication.Instance.SolverOption = en_SolverOption.eHydraulicsOnly

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        'HSGreenY
        Me.imageHSGreenY.Visibility = Visibility.Visible
        'HSRedN
        Me.imageHSRedN.Visibility = Visibility.Collapsed
    End Sub

    Private Sub InitializeControls()

        Dim strList As New List(Of String)()
        strList.Add("Off")
        strList.Add("On")

        ' Items are plain strings, so SelectedItem is set and compared by the text "Off" or "On".
        Me.comBoxTracking.ItemsSource = strList

        ' Any value other than eNo shows "On".
        If FlarenetApplication.Instance.GetSolver().Dynamic.CompositionalTracking = en_YesNo.eNo Then
            Me.comBoxTracking.SelectedItem = "Off"
        Else
            Me.comBoxTracking.SelectedItem = "On"
        End If

        RefreshSourcesGrid()

        ' handledEventsToo is True, so the handler still runs when the grid itself marks the
        ' double-click as handled.
        dataGridSourceData.AddHandler(Control.MouseDoubleClickEvent, New MouseButtonEventHandler(AddressOf DoubleClickSourceDataGrid), True)
    End Sub

    Private Sub RefreshSourcesGrid()
        Me.DataGridSourceData.DataSource = Nothing
        Dim SourceList As New List(Of SourceBase)()
        ' Only unit operations of type SourceBase are listed, and a new list is built each time,
        ' which gives the grid a fresh object to bind.
        For Each U As SourceBase In FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)()
            SourceList.Add(U)
        Next
        Me.DataGridSourceData.DataSource = SourceList
    End Sub

    Private Sub DoubleClickSourceDataGrid(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Runs only when the grid has an active record. Its data item is cast to SourceBase and
        ' published as a one-item operation list with IsDynamicSource set to "DynamicSource".
        If Me.DataGridSourceData.ActiveRecord Is Nothing = False Then

            Dim args = New ShowUnitOperationsEditorEventArgs()
            Dim source As SourceBase = CType(CType(DataGridSourceData.ActiveRecord, DataRecord).DataItem, SourceBase)
            Dim ops = New List(Of UnitOperationBase)
            ops.Add(source)
            args.Operations = ops
            args.IsDynamicSource = "DynamicSource"
            ' Needs MainWindow to be set, because the editor request goes through its event
            ' aggregator.
            MainWindow.EventAggregator.GetEvent(Of ShowUnitOperationsEditorEvent)().Publish(args)


            ' Rebuilds the source list after publishing, so the grid shows the sources as they
            ' stand at that point.
            RefreshSourcesGrid()
        End If


    End Sub

    Private Sub GetScenariosDetailsGrid()
        Me.dataGridScenariosDetails.DataSource = Nothing
        Me.dataGridScenariosDetails.DataSource = Me.allScenarios
    End Sub

    ''' <summary>
    ''' Stops at the first scenario that is ready for dynamics; an empty collection gives False.
    ''' </summary>
    Private Function isAnyScenarioReady() As Boolean

        Dim isAnyScenarioDynaReady As Boolean = False
        For Each sce As Scenario In allScenarios
            If sce.IsReadyForDynamics Then
                isAnyScenarioDynaReady = True
                Exit For
            End If
        Next

        Return isAnyScenarioDynaReady
    End Function

    Private Sub updateScenario()

        ' Example: A (Update on, detail on, not ready) and B (Update on, detail off, ready) are
        ' both added and get detailed results turned on; C (Update on, detail on, ready) and D
        ' (Update off) are not added.
        Dim scenariosToUpdate As List(Of Scenario) = New List(Of Scenario)()

        For Each sce As Scenario In allScenarios
            'If user select Off, but scenario don't collectDetailResult, let enable the collectDetailResult when user click Finish
            If (sce.CollectDetailedResults = False And sce.Update = True) Or (sce.IsReadyForDynamics = False And sce.Update = True) Then
                sce.CollectDetailedResults = True ' Enable "CollectDetailedResults"
                scenariosToUpdate.Add(sce)

            End If
        Next

        ' A non-empty list goes out in UpdateScenarioEvent; an empty one shows the final grid at
        ' once.
        If scenariosToUpdate.Count > 0 Then
            RaiseEvent UpdateScenarioEvent(scenariosToUpdate)
        Else
            GenerateScenariosFinalDataGrid()
        End If
    End Sub

    ''' <summary>
    ''' Matches each row to scenarios by its Name cell and writes a note into noteField. The note is
    ''' "no detail" when detailed results are off, "no steady state" when they are on but the
    ''' scenario is not ready, and "no active dynamic sources" when it is ready but has none. The
    ''' three conditions cannot overlap, so a ready scenario with detail on and active sources gets
    ''' no note here. When scenarios share a name, a later match overwrites an earlier note if it
    ''' sets one.
    ''' </summary>
    Private Sub dataGridScenariosFinal_InitializeRecord(ByVal sender As Object, ByVal e As InitializeRecordEventArgs)

        If TypeOf e.Record Is DataRecord Then
            Dim record = CType(e.Record, DataRecord)

            Dim name As String = record.Cells.Item("Name").Value.ToString

            For Each sce As Scenario In allScenarios
                If (sce.Name = name) Then
                    If sce.CollectDetailedResults = False Then
                        record.Cells.Item("noteField").Value = FnetResources.Resources.DA_Scenario_NoDetail
                    End If

                    If sce.CollectDetailedResults = True And sce.IsReadyForDynamics = False Then
                        record.Cells.Item("noteField").Value = FnetResources.Resources.DA_Scenario_NoSteadyState
                    End If

                    If sce.CollectDetailedResults = True And sce.IsReadyForDynamics = True And sce.HasActiveDynamicSources = False Then
                        record.Cells.Item("noteField").Value = FnetResources.Resources.DA_Scenario_NoDynActiveSources
                    End If

                End If

            Next

        End If

    End Sub

    Private Sub dataGridScenariosDetails_FieldLayoutInitialized(ByVal sender As System.Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)

        ' Gives column headers extra height, centred and wrapping, so long field labels have room
        ' to wrap.
        e.FieldLayout.FieldSettings.LabelHeight = 40
        dataGridScenariosDetails.FieldSettings.LabelTextAlignment = System.Windows.TextAlignment.Center
        dataGridScenariosDetails.FieldSettings.LabelTextWrapping = TextWrapping.Wrap

    End Sub
End Class
