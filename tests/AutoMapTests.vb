Imports FlarenetFramework
Imports WpfDialogs

''' <summary>
''' The auto-map rule rows. The rule application, UpdateNewRulesToImportHysysPSV, names
''' the confirm window in its body, so Mono cannot compile it here (it loads PresentationFramework).
''' </summary>
<Collection("FlarenetApplication")>
Public Class AutoMapTests

    <Fact>
    Public Sub New_RowPerSavedRuleThenBlankRow_EachScenarioPickedByOneRowOnly()
        Dim c = FlarenetApplication.Instance.NewCase()
        c.ScenManager.AddScenario(c.ScenManager.CreateScenario("Fire", False))
        c.ScenManager.AddScenario(c.ScenManager.CreateScenario("Power", False))
        Dim importer As New ImportHysysPSV(Nothing)
        importer.ScenarioMappingRuleList.Add(New ScenarioMappingRule("Fire", "Name contains", "fire"))
        Dim vm As New AutoMapDialogViewModel(importer)
        ' One row is built per saved rule and then a blank row is added, with DisplayID counted
        ' from 1, so the single saved "Fire" rule gives IDs 1 and 2.
        Assert.Equal({1, 2}, vm.MappingItemList.Select(Function(r) r.DisplayID).ToArray())
        Dim saved = vm.MappingItemList(0)
        Dim blank = vm.MappingItemList(1)
        Assert.Equal({"Fire", "Name contains", "fire"}, {saved.FntScenario, saved.Rule, saved.Criterion})
        Assert.False(saved.MaskType)
        Assert.True(blank.MaskType)
        Assert.Equal("Name contains", blank.Rule)
        ' A row's choices leave out scenarios that other unmasked rows have picked but keep its
        ' own pick: the saved row still lists "Fire", while the blank row loses it.
        Assert.Equal({"Scenario 1", "Fire", "Power"}, saved.FntScenarioList.ToArray())
        ' The blank row is masked, so its own "Power" pick below does not count until MaskType is
        ' cleared.
        Assert.Equal({"Scenario 1", "Power"}, blank.FntScenarioList.ToArray())

        blank.FntScenario = "Power"
        blank.MaskType = False
        ' With the blank row unmasked and set to "Power", rebuilding the lists takes "Power" from
        ' the saved row's choices, and each scenario stays offered to one row only.
        vm.DynamicUpdateFntScenarioList()
        Assert.Equal({"Scenario 1", "Fire"}, saved.FntScenarioList.ToArray())
        Assert.Equal({"Scenario 1", "Power"}, blank.FntScenarioList.ToArray())
    End Sub

    <Fact>
    Public Sub New_WithoutImporter_OnlyTheBlankRow()
        FlarenetApplication.Instance.NewCase()
        Dim vm As New AutoMapDialogViewModel(Nothing)
        Assert.Single(vm.MappingItemList)
        Assert.True(vm.MappingItemList(0).MaskType)
        ' Without an importer there are no saved rules, yet the rule choices are still the two
        ' fixed rule kinds.
        Assert.Equal({"Name contains", "Type is"}, vm.ScenarioMappingRuleList.ToArray())
    End Sub

End Class
