Imports System.Collections.ObjectModel
Imports FlarenetFramework

''' <summary>The flowsheet labels and saved views that LabelsEditor, ManageViewport and SaveViewport edit in the preferences.</summary>
<Collection("FlarenetApplication")>
Public Class LabelsAndViewsTests

    ''' <summary>
    ''' Checks three things: every default label is locked, each default label has one to three
    ''' units drawn from the editor's unit kinds, and a label built in code starts unlocked and
    ''' empty.
    ''' </summary>
    <Fact>
    Public Sub DefaultLabels_AreLockedWithAtMostThreeUnitsOfTheEditorsKinds()
        ' The unit kinds the editor offers: every display type but the placeholders and headers (same test as LabelsEditor).
        Dim kinds = Common.GetEnumItems(GetType(Common.en_DisplayLabelType)).Where(Function(f) f.Value <> Common.en_DisplayLabelType.empty_unit And f.Value <> Common.en_DisplayLabelType.none And f.Value <> Common.en_DisplayLabelType.precision_header And f.Value <> Common.en_DisplayLabelType.engineering_header And f.Value <> Common.en_DisplayLabelType.label_header And f.Value <> Common.en_DisplayLabelType.customer_header).Select(Function(f) f.Description).ToList()
        ' After the six excluded values are filtered out, exactly six descriptions remain, so
        ' adding a display type to the enum changes this count and breaks the test.
        Assert.Equal(6, kinds.Count)
        Assert.Contains("Mass Flow", kinds)
        ' A Preference built directly, with no case involved, already carries the default label
        ' list.
        Dim labels = New Preference().CustomerLabelList
        Assert.NotEmpty(labels)
        For Each label In labels
            Assert.True(label.Locked)
            Assert.InRange(label.LabelUnitList.Count, 1, 3)
            ' Units are compared with enum descriptions such as "Mass Flow", so a label stores its
            ' units as description text, not as enum values.
            Assert.All(label.LabelUnitList, Sub(u) Assert.Contains(u, kinds))
        Next
        ' Only labels supplied by Preference come locked; a label created here has Locked False
        ' and no units.
        Dim custom As New CustomerLabel With {.LabelName = "Custom1"}
        Assert.False(custom.Locked)
        Assert.Empty(custom.LabelUnitList)
    End Sub

    <Fact>
    Public Sub NewCase_KeepsLockedLabelsAndViews_InItsOwnCopy()
        ' DefaultPreferences is shared by every test in the collection, so the view added here
        ' must be removed in the Finally block.
        Dim defaults = FlarenetApplication.Instance.DefaultPreferences
        ' The view is added before NewCase so that the case's preferences must carry it over.
        defaults.ViewPortsList.Add(New ViewPort With {.Name = "Overview"})
        Try
            FlarenetApplication.Instance.NewCase()
            Dim prefs = FlarenetApplication.Instance.GetPreferences()
            ' NotSame shows that the case holds its own Preference object rather than the defaults
            ' themselves.
            Assert.NotSame(defaults, prefs)
            Assert.Equal(defaults.CustomerLabelList.Select(Function(l) l.LabelName), prefs.CustomerLabelList.Select(Function(l) l.LabelName))
            Assert.True(prefs.CustomerLabelList.All(Function(l) l.Locked))
            Assert.Equal("Overview", prefs.ViewPortsList.Single().Name)
            ' The case's edits stay in the case.
            prefs.CustomerLabelList(0).LabelUnitList.Add("pressure")
            prefs.CustomerLabelList.Add(New CustomerLabel With {.LabelName = "Custom1"})
            prefs.ViewPortsList(0).Name = "Plant"
            ' Expecting 1 means the first default label holds one unit; if the case had shared
            ' that unit list, the "pressure" added above would make it 2.
            Assert.Equal(1, defaults.CustomerLabelList(0).LabelUnitList.Count)
            Assert.DoesNotContain(defaults.CustomerLabelList, Function(l) l.LabelName = "Custom1")
            Assert.Equal("Overview", defaults.ViewPortsList(0).Name)
        Finally
            ' Clearing returns the shared defaults to an empty view list for later tests in the
            ' collection, which also start cases from them.
            defaults.ViewPortsList.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub SavedViews_RenameAndMoveInPlace_AsManageViewportDoes()
        ' The assertions below expect exactly A, B and C, so the new case's view list must start
        ' empty.
        FlarenetApplication.Instance.NewCase()
        Dim views = FlarenetApplication.Instance.GetPreferences().ViewPortsList
        For Each name In {"A", "B", "C"}
            views.Add(New ViewPort With {.Name = name})
        Next
        ' Rename: the list box shows the new name through PropertyChanged.
        Dim changed As String = Nothing
        ' The handler sits on views(1), but the rename goes through a fresh GetPreferences()
        ' lookup, so both must reach the same list and the same ViewPort.
        AddHandler views(1).PropertyChanged, Sub(s, e) changed = e.PropertyName
        FlarenetApplication.Instance.GetPreferences().ViewPortsList(1).Name = "Plant"
        Assert.Equal("Name", changed)
        ' Move up: Remove, then Insert at the old index less one.
        Dim moved = views(2)
        views.Remove(moved)
        ' Worked example: [A, Plant, C] becomes [A, Plant] once C is removed, and inserting C at
        ' index 1 gives [A, C, Plant].
        views.Insert(2 - 1, moved)
        Assert.Equal({"A", "C", "Plant"}, views.Select(Function(v) v.Name))
        ' Move down from the first place.
        moved = views(0)
        views.Remove(moved)
        ' [A, C, Plant] becomes [C, Plant] once A is removed, and inserting A at index 1 gives [C,
        ' A, Plant].
        views.Insert(0 + 1, moved)
        Assert.Equal({"C", "A", "Plant"}, views.Select(Function(v) v.Name))
        views.Remove(views(2))
        ' Reading the list again through GetPreferences confirms that the moves and the removal
        ' landed in the case's own list.
        Assert.Equal({"C", "A"}, FlarenetApplication.Instance.GetPreferences().ViewPortsList.Select(Function(v) v.Name))
    End Sub

End Class
