' Holds the state of a dialog that edits rules linking Flarenet scenarios to Hysys scenarios,
' either by a case-insensitive name substring or by scenario type, and applies those rules to an
' IImportPSV object. The constructor builds the rule rows from the object's saved rules and adds
' one blank row flagged by MaskType. DynamicUpdateFntScenarioList then narrows each row's choices
' so that scenarios picked by other rows are hidden. UpdateNewRulesToImportHysysPSV saves the
' non-blank rows as rules, clears the automatic scenario names and gathers every matching PSV
' scenario into MappingItemToUpdate records. It then applies them and asks through a confirmation
' dialog before replacing a manual mapping.
Imports System.Collections.ObjectModel
Imports FlarenetFramework

Public Class AutoMapDialogViewModel


    ''' <summary>
    ''' May be Nothing. In that case the constructor builds only the blank row, and
    ''' UpdateNewRulesToImportHysysPSV neither changes anything nor sets IsRulesUpdated.
    ''' </summary>
    Public hysysPSVObject As IImportPSV

    ''' <summary>
    ''' Rule rows shown in the grid. Rows with MaskType set are skipped when selections are
    ''' gathered, when rules are saved and when matches are searched.
    ''' </summary>
    Public MappingItemList As ObservableCollection(Of ScenarioMappingRuleItem) = New ObservableCollection(Of ScenarioMappingRuleItem)

    Public HysysScenarioTypeList As ObservableCollection(Of String) = New ObservableCollection(Of String)

    ''' <summary>
    ''' Names of all Flarenet scenarios, filled once in the constructor. Each row's FntScenarioList
    ''' is filtered from this list.
    ''' </summary>
    Public FlarenetScenarioList As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Item 0 ("Name contains") is the default rule of the blank row. The text "Type is" is
    ''' compared literally in UpdateNewRulesToImportHysysPSV, so changing either string changes how
    ''' rules match.
    ''' </summary>
    Public ScenarioMappingRuleList As List(Of String) = New List(Of String)

    'register whether the rules already update to HyPSV
    Public IsRulesUpdated As Boolean = False

    ''' <summary>
    ''' The order of steps matters here. The option lists come first, then the saved rules, then the
    ''' blank row, and the scenario filtering runs last because it reads every row.
    ''' </summary>
    Public Sub New(hysysPSVObject As IImportPSV)

        'fill mapping rules between flarenet scenarios with Hysys scenarios
        ScenarioMappingRuleList.Add("Name contains")
        ScenarioMappingRuleList.Add("Type is")
        Dim flareScenariaUIData = New AutoMapUIDataSource
        ' The criterion picker of the rule grid lists these scenario types.
        HysysScenarioTypeList = flareScenariaUIData.FlareScenarios

        'initialize flarent scenarios repository
        For Each _scenario In FlarenetApplication.Instance.GetScenarios
            FlarenetScenarioList.Add(_scenario.Name)
        Next

        'Initialize ScenarioMappingRule List
        Dim id = 1
        Me.hysysPSVObject = hysysPSVObject
        If hysysPSVObject IsNot Nothing Then
            If hysysPSVObject.ScenarioMappingRuleList IsNot Nothing Then
                For Each scenarioMapRule As ScenarioMappingRule In hysysPSVObject.ScenarioMappingRuleList
                    Dim mapItem = New ScenarioMappingRuleItem(scenarioMapRule.FntScenario, scenarioMapRule.Rule, scenarioMapRule.Criterion)
                    mapItem.DisplayID = id
                    id += 1

                    MappingItemList.Add(mapItem)
                Next
            End If

        End If

        ' The blank row has no scenario and no criterion. Because MaskType is True, it is never
        ' saved as a rule and it never yields matches.
        Dim emptyMappingItem = New ScenarioMappingRuleItem(Nothing, Nothing, Nothing)
        emptyMappingItem.DisplayID = id
        emptyMappingItem.MaskType = True
        emptyMappingItem.Rule = ScenarioMappingRuleList(0)
        MappingItemList.Add(emptyMappingItem)

        ' Runs only after all rows exist, because each row's choices depend on what the other rows
        ' have selected.
        DynamicUpdateFntScenarioList()
    End Sub

    ''' <summary>
    ''' Works in two passes. The first collects the scenario chosen on each non-blank row. The
    ''' second rebuilds every row's choice list. Example: with scenarios A, B and C, where row 1
    ''' picked A and row 2 picked B, row 1 offers A and C, row 2 offers B and C, and the blank row
    ''' offers only C. It must be called again after any selection changes.
    ''' </summary>
    Public Sub DynamicUpdateFntScenarioList()

        'update scenario selection box base on previous selection
        Dim selectedFntScenarios = New List(Of String)
        For Each mapitem As ScenarioMappingRuleItem In MappingItemList
            If Not mapitem.MaskType Then
                selectedFntScenarios.Add(mapitem.FntScenario)
            End If
        Next

        For Each mapitem As ScenarioMappingRuleItem In MappingItemList
            If Not mapitem.MaskType Then
                Dim fntScenarioList = New ObservableCollection(Of String)
                For Each _scenario As String In FlarenetScenarioList
                    ' And binds tighter than Or, so this reads as (the row's own choice and a
                    ' known scenario) Or not chosen by any row. Both operators evaluate both
                    ' sides.
                    If String.Equals(_scenario, mapitem.FntScenario) And FlarenetScenarioList.Contains(mapitem.FntScenario) Or Not selectedFntScenarios.Contains(_scenario) Then
                        fntScenarioList.Add(_scenario)
                    End If
                Next
                mapitem.FntScenarioList = fntScenarioList
            Else
                'update last mapping item
                Dim fntScenarioList_ = New ObservableCollection(Of String)
                For Each _scenario As String In FlarenetScenarioList
                    If Not selectedFntScenarios.Contains(_scenario) Then
                        fntScenarioList_.Add(_scenario)
                    End If
                Next
                mapitem.FntScenarioList = fntScenarioList_
            End If
        Next

    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: replace the rules, clear the automatic names, collect the
    ''' matches, then apply them. All matches, and their conflict flags, are gathered before any
    ''' mapping is changed.
    ''' </summary>
    Public Sub UpdateNewRulesToImportHysysPSV()
        If hysysPSVObject IsNot Nothing Then
            'Update Scenario Mapping Rules
            hysysPSVObject.ScenarioMappingRuleList = New ObservableCollection(Of IScenarioMappingRule)
            For Each MappingItem As ScenarioMappingRuleItem In MappingItemList
                If Not MappingItem.MaskType Then
                    Dim newRule = New ScenarioMappingRule(MappingItem.FntScenario, MappingItem.Rule, MappingItem.Criterion)
                    hysysPSVObject.ScenarioMappingRuleList.Add(newRule)
                End If
            Next

            'Update PSVMaps of hyPSV
            For Each psvMap As SimulatorFntPSVMap In hysysPSVObject.PSVMaps
                For Each scenariomap As SimulatorFntPSVScenarioMap In psvMap.ScenarioMaps
                    scenariomap.ClearAutoScenarioNames()
                Next
            Next

            'Update updateCandidates List
            Dim updateCandidates = New List(Of MappingItemToUpdate)()
            For Each MappingItem As ScenarioMappingRuleItem In MappingItemList
                ' Rows with an empty criterion produce no matches, but they are still saved as
                ' rules above.
                If Not MappingItem.MaskType And Not String.IsNullOrEmpty(MappingItem.Criterion) Then
                    Dim Rule = MappingItem.Rule
                    Dim Criterion = MappingItem.Criterion
                    Dim fntScenName = MappingItem.FntScenario

                    ' Any rule text other than "Type is" is treated as name-contains.
                    Dim scTypeRule As Boolean
                    If String.Equals(Rule, "Type is") Then
                        scTypeRule = True
                    Else
                        scTypeRule = False
                    End If

                    'get mapping relationship for each PSV in HyPSV
                    For Each psvMap As SimulatorFntPSVMap In hysysPSVObject.PSVMaps
                        For Each psvScenarioMap As SimulatorFntPSVScenarioMap In psvMap.ScenarioMaps
                            ' A type rule needs the whole type to match, ignoring case: "fire"
                            ' matches the type "Fire" but not "Fire Case". A name rule matches a
                            ' substring, ignoring case: "fire" matches "Pool Fire". A single PSV
                            ' scenario can yield several candidates if several rows match it.
                            If scTypeRule AndAlso psvScenarioMap.SimulatorScenarioName IsNot Nothing AndAlso psvScenarioMap.SimulatorScenarioType IsNot Nothing AndAlso String.Equals(Criterion.ToLower, psvScenarioMap.SimulatorScenarioType.ToLower) Then
                                ' The conflict flag is computed now, before any candidate is
                                ' applied, and is not refreshed later.
                                updateCandidates.Add(New MappingItemToUpdate(psvMap, psvMap.SimulatorPSVName, psvScenarioMap.SimulatorScenarioName, fntScenName, OverridesExistingMap(psvMap, fntScenName)))

                            ElseIf Not scTypeRule AndAlso psvScenarioMap.SimulatorScenarioName IsNot Nothing AndAlso psvScenarioMap.SimulatorScenarioName.ToLower.Contains(Criterion.ToLower) Then
                                updateCandidates.Add(New MappingItemToUpdate(psvMap, psvMap.SimulatorPSVName, psvScenarioMap.SimulatorScenarioName, fntScenName, OverridesExistingMap(psvMap, fntScenName)))

                            End If
                        Next
                    Next
                End If
            Next

            ' Set from the confirmation dialog. Once set, each flag governs every later
            ' conflicting candidate without asking again.
            Dim noToAll As Boolean = False
            Dim yesToAll As Boolean = False
            ' Candidates without a conflict are always applied. Conflicting ones are applied after
            ' removing the manual mapping under yes-to-all, skipped under no-to-all, and otherwise
            ' decided one at a time through the dialog.
            For Each MapItemToUpdate As MappingItemToUpdate In updateCandidates
                If yesToAll Then

                    If MapItemToUpdate.IsConflitWithManuallySet Then
                        'Remove Conflict Manual Mapping
                        Dim conflictSCPSVMaps = MapItemToUpdate.hysysPSV.ScenarioMaps.FindAll(Function(scMap) scMap.HasFntScenarioMapping(MapItemToUpdate.fntScenName))
                        For Each item As SimulatorFntPSVScenarioMap In conflictSCPSVMaps
                            item.RemoveFntScenarioName(MapItemToUpdate.fntScenName)
                        Next

                        hysysPSVObject.SetAutoScenarioMaps(MapItemToUpdate.hysysPSV.SimulatorPSVName, MapItemToUpdate.HysysScenarioName, MapItemToUpdate.fntScenName)

                    Else
                        hysysPSVObject.SetAutoScenarioMaps(MapItemToUpdate.hysysPSV.SimulatorPSVName, MapItemToUpdate.HysysScenarioName, MapItemToUpdate.fntScenName)
                    End If

                Else
                    If noToAll Then
                        If Not MapItemToUpdate.IsConflitWithManuallySet Then
                            hysysPSVObject.SetAutoScenarioMaps(MapItemToUpdate.hysysPSV.SimulatorPSVName, MapItemToUpdate.HysysScenarioName, MapItemToUpdate.fntScenName)

                        End If
                    Else
                        If Not MapItemToUpdate.IsConflitWithManuallySet Then
                            hysysPSVObject.SetAutoScenarioMaps(MapItemToUpdate.hysysPSV.SimulatorPSVName, MapItemToUpdate.HysysScenarioName, MapItemToUpdate.fntScenName)

                        Else
                            Dim vm = New AutoMapConfirmMessageBoxViewModel(MapItemToUpdate)
                            Dim dialog = New AutoMapConfirmMessageBox(vm)
                            ' Modal. The result is read once the dialog closes. Any result other
                            ' than the three handled below leaves this candidate unapplied and
                            ' does not affect later ones.
                            dialog.ShowDialog()
                            Select Case vm.confirmMessageBoxResult
                                Case ConfirmMessageBoxResult.Yes
                                    Dim conflictSCPSVMaps = MapItemToUpdate.hysysPSV.ScenarioMaps.FindAll(Function(scMap) scMap.HasFntScenarioMapping(MapItemToUpdate.fntScenName))
                                    For Each item As SimulatorFntPSVScenarioMap In conflictSCPSVMaps
                                        item.RemoveFntScenarioName(MapItemToUpdate.fntScenName)
                                    Next

                                    hysysPSVObject.SetAutoScenarioMaps(MapItemToUpdate.hysysPSV.SimulatorPSVName, MapItemToUpdate.HysysScenarioName, MapItemToUpdate.fntScenName)

                                ' The candidate that raised the dialog is also skipped.
                                Case ConfirmMessageBoxResult.NoToAll
                                    noToAll = True
                                Case ConfirmMessageBoxResult.YesToAll
                                    yesToAll = True
                                    Dim conflictSCPSVMaps_ = MapItemToUpdate.hysysPSV.ScenarioMaps.FindAll(Function(scMap) scMap.HasFntScenarioMapping(MapItemToUpdate.fntScenName))
                                    For Each item As SimulatorFntPSVScenarioMap In conflictSCPSVMaps_
                                        item.RemoveFntScenarioName(MapItemToUpdate.fntScenName)
                                    Next
                                    hysysPSVObject.SetAutoScenarioMaps(MapItemToUpdate.hysysPSV.SimulatorPSVName, MapItemToUpdate.HysysScenarioName, MapItemToUpdate.fntScenName)

                            End Select
                        End If
                    End If
                End If
            Next

            ' Set only when a PSV object was present.
            IsRulesUpdated = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the first scenario map of this PSV that maps fntScenName does not
    ''' hold it as an automatic mapping, meaning it is a manual mapping. No mapping, or an automatic
    ''' one, gives False.
    ''' </summary>
    Private Function OverridesExistingMap(psvMap As SimulatorFntPSVMap, fntScenName As String)
        Dim existScenMap = psvMap.ScenarioMaps.Find(Function(scMap) scMap.HasFntScenarioMapping(fntScenName))
        If existScenMap IsNot Nothing Then
            If Not existScenMap.HasAutoScenarioMapping(fntScenName) Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function

End Class

''' <summary>
''' One rule match waiting to be applied, fixed at construction. The apply loop reads the PSV name
''' through hysysPSV rather than through HysysPSVName.
''' </summary>
Public Class MappingItemToUpdate
    Private _HysysPSVName As String
    Private _HysysScenarioName As String
    Private _fntScenName As String
    Private _IsConflitWithManuallySet As Boolean

    Private _hysysPSV As SimulatorFntPSVMap

    Public ReadOnly Property HysysPSVName As String
        Get
            Return _HysysPSVName
        End Get
    End Property

    Public ReadOnly Property HysysScenarioName As String
        Get
            Return _HysysScenarioName
        End Get
    End Property

    Public ReadOnly Property fntScenName As String
        Get
            Return _fntScenName
        End Get
    End Property

    Public ReadOnly Property IsConflitWithManuallySet As Boolean
        Get
            Return _IsConflitWithManuallySet
        End Get
    End Property

    Public ReadOnly Property hysysPSV As SimulatorFntPSVMap
        Get
            Return _hysysPSV
        End Get

    End Property

    Public Sub New(hysysPSV As SimulatorFntPSVMap, HysysPSVName As String, HysysScenarioName As String, fntScenName As String, IsConflitWithManuallySet As Boolean)
        _hysysPSV = hysysPSV
        _HysysPSVName = HysysPSVName
        _HysysScenarioName = HysysScenarioName
        _fntScenName = fntScenName
        _IsConflitWithManuallySet = IsConflitWithManuallySet
    End Sub
End Class
