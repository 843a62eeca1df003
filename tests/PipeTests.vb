Imports FlarenetFramework
Imports WpfDialogs

''' <summary>Pipe sizes and class, the inlet-pipe grid row, fittings and the pipe model.</summary>
<Collection("FlarenetApplication")>
Public Class PipeTests

    ''' <summary>
    ''' Formats a value with two decimals in the current culture, matching the text the segment
    ''' shows.
    ''' </summary>
    Private Shared Function F2(value As Double) As String
        Return value.ToString("f2")
    End Function

    ''' <summary>A grid row over the pipe, with the size lists the valve editors build (keys 0-1 tables, 2-3 class).</summary>
    Private Shared Function NewSegment(pipe As InletPipe, Optional isReliefValve As Boolean = False) As PipeSegment
        ' Reads the current case's PipeSizes, so every test calls NewCase before building a
        ' segment.
        Dim sizes = FlarenetApplication.Instance.CurrentCase.PipeSizes
        Dim classSizes = sizes.PipeClassList.Values.ToList()
        Dim nominals = DataServices.PipeDataService.GetNominalInfoFromNominalDataset()
        Dim lists As New Dictionary(Of Integer, IEnumerable(Of String))
        ' Key i holds the nominal list from nominal table i, and key i + 2 holds the pipe-class
        ' nominals for material value i. Table 1 pairs with StainlessSteel, as the size-table test
        ' checks.
        For i = 0 To 1
            Dim material = CType(i, Common.en_Material)
            ' "-" goes first as the no-size choice.
            lists(i) = {"-"}.Concat(nominals.Tables(i).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))).ToList()
            lists(i + 2) = classSizes.Where(Function(p) p.Material = material).Select(Function(p) p.Nominal).ToList()
        Next
        Return New PipeSegment(pipe, classSizes, sizes.AllPipeSizes, lists, isReliefValve)
    End Function

    ' --- Size tables and pipe class ---

    <Fact>
    Public Sub SizeTables_NominalAndSchedule_GiveInsideDiameterAndWall()
        Dim sizes = FlarenetApplication.Instance.NewCase().PipeSizes
        ' Single requires exactly one row for each material, nominal and schedule.
        Dim size = sizes.AllPipeSizes.Single(Function(p) p.Material = Common.en_Material.CarbonSteel AndAlso p.Nominal = "2 inch" AndAlso p.Schedule = "80")
        Assert.Equal(49.25, size.InternalDiameter.InternalValue, 2)
        Assert.Equal(5.54, size.Thickness.InternalValue, 2)
        Dim nominals = DataServices.PipeDataService.GetNominalInfoFromNominalDataset()
        Dim stainless = sizes.AllPipeSizes.Where(Function(p) p.Material = Common.en_Material.StainlessSteel).Select(Function(p) p.Nominal).Distinct()
        ' Nominal table 1 lists exactly the distinct stainless nominals, in the same order.
        Assert.Equal(stainless, nominals.Tables(1).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
        Dim schedules = DataServices.PipeDataService.GetScheduleDataset().Tables(0)
        ' Summing every carbon-steel inside diameter against column 2 of the schedule table, to
        ' six decimals, ties the size list to that table's rows.
        Assert.Equal(sizes.AllPipeSizes.Where(Function(p) p.Material = Common.en_Material.CarbonSteel).Sum(Function(p) p.InternalDiameter.InternalValue),
                     schedules.Rows.Cast(Of DataRow)().Sum(Function(r) CDbl(r(2))), 6)
    End Sub

    <Fact>
    Public Sub PipeClass_SetSchedule_NotUsedRemovesTheSize()
        Dim sizes = FlarenetApplication.Instance.NewCase().PipeSizes
        Dim key As New KeyValuePair(Of String, Common.en_Material)("4 inch", Common.en_Material.CarbonSteel)
        ' The class is keyed by a nominal and material pair; the default entry for "4 inch" carbon
        ' steel is schedule 40, class 150#.
        Assert.Equal("40", sizes.PipeClassList(key).Schedule)
        Assert.Equal("150#", sizes.PipeClassList(key).PipeClass)
        ' Setting a new schedule looks up the inside diameter again: schedule 80 gives 97.18.
        sizes.SetPipeSizeSchedule("4 inch", Common.en_Material.CarbonSteel, "80")
        Assert.Equal(97.18, sizes.PipeClassList(key).InternalDiameter.InternalValue, 2)
        ' Choosing Option_NotUsed removes the entry instead of storing that text.
        sizes.SetPipeSizeSchedule("4 inch", Common.en_Material.CarbonSteel, FnetResources.Resources.Option_NotUsed)
        Assert.False(sizes.PipeClassList.ContainsKey(key))
    End Sub

    <Fact>
    Public Sub PipeClassViewModel_OK_WritesTheChosenSchedules()
        Dim sizes = FlarenetApplication.Instance.NewCase().PipeSizes
        Dim model As New PipeClassWindowViewModel(sizes)
        Dim closed = False
        AddHandler model.CloseWindowRequest, Sub() closed = True
        ' The model opens on carbon steel, with rows keyed by nominal starting at "1 inch".
        Assert.Equal(Common.en_Material.CarbonSteel, model.SelectedMaterial)
        Assert.Equal("1 inch", model.ItemsSource(0).Key)
        Dim row = model.ItemsSource.Single(Function(t) t.Key = "4 inch")
        ' Value1 is the choice list, with Not Used first and then the schedules; Value2 is the
        ' current choice.
        Assert.Equal({FnetResources.Resources.Option_NotUsed, "40", "80"}, row.Value1)
        Assert.Equal("40", row.Value2)
        row.Value2 = "80"
        model.ItemsSource(0).Value2 = FnetResources.Resources.Option_NotUsed
        ' Switching material does not lose the carbon-steel edits: OK still writes them, as the
        ' checks after it show.
        model.SelectedMaterial = Common.en_Material.StainlessSteel
        Assert.Equal("10S", model.ItemsSource(0).Value2)
        ' OK writes the choices to the sizes and raises CloseWindowRequest.
        model.OKCommand.Execute(Nothing)
        Assert.True(closed)
        Assert.Equal("80", sizes.PipeClassList(New KeyValuePair(Of String, Common.en_Material)("4 inch", Common.en_Material.CarbonSteel)).Schedule)
        Assert.False(sizes.PipeClassList.ContainsKey(New KeyValuePair(Of String, Common.en_Material)("1 inch", Common.en_Material.CarbonSteel)))
    End Sub

    ' --- PipeSegment ---

    <Fact>
    Public Sub PipeSegment_SizeChoices_LookUpScheduleAndInsideDiameter()
        FlarenetApplication.Instance.NewCase()
        Dim segment = NewSegment(New InletPipe("P1", True))
        ' A new segment shows "12 inch" and 303.23.
        Assert.Equal("12 inch", segment.ND)
        Assert.Equal(F2(303.23), segment.ID)
        segment.ND = "2 inch"
        Assert.Equal({"40", "80"}, segment.ScheduleSource)
        ' The first schedule offered, 40, gives 52.51; choosing 80 gives 49.25, the same as the
        ' size table.
        Assert.Equal(F2(52.51), segment.ID)
        segment.Schedule = "80"
        Assert.Equal(F2(49.25), segment.ID)
        segment.Material = Common.en_Material.StainlessSteel
        ' A material change picks that material's first schedule, 10S, and its diameter, 54.79.
        Assert.Equal("10S", segment.Schedule)
        Assert.Equal(F2(54.79), segment.ID)
        segment.UsePipeClass = Common.en_YesNo.Yes
        ' With the pipe class in use, only the class's schedule for this size is offered.
        Assert.Equal({"10S"}, segment.ScheduleSource)
        segment.UsePipeClass = Common.en_YesNo.No
        segment.ND = "-"
        Assert.Equal({"-"}, segment.ScheduleSource)
        ' "-" offers only "-" and leaves the last diameter, 54.79, in place.
        Assert.Equal(F2(54.79), segment.ID)
    End Sub

    <Fact>
    Public Sub PipeSegment_CellChecks_RefuseBadValuesAndKeepTheOldOnes()
        FlarenetApplication.Instance.NewCase()
        Dim segment = NewSegment(New InletPipe("P1", True))
        segment.EleChange = "10"
        ' With an elevation change of 10, a length of 5 is refused and the stored Length stays
        ' "1", so ValidateData does not write the value.
        Assert.Equal("Invalid Length", segment.ValidateData("Length", "5"))
        Assert.Equal("1", segment.Length)
        Assert.Equal("", segment.ValidateData("Length", "20"))
        Assert.NotEqual("", segment.ValidateData("Length", "abc"))
        segment.Length = "20"
        ' With a length of 20, an elevation change of magnitude 30 is refused.
        Assert.Equal("Invalid Elevation Change", segment.ValidateData("EleChange", "-30"))
        Assert.NotEqual("", segment.ValidateData("K1", "-1"))
        Assert.NotEqual("", segment.ValidateData("ID", "-3"))
        Assert.Equal("", segment.ValidateData("Roughness", "0.05"))
    End Sub

    <Fact>
    Public Sub PipeSegment_WriteValueToFramework_WritesTheInletPipe()
        FlarenetApplication.Instance.NewCase()
        Dim pipe As New InletPipe("P1", True)
        Dim segment = NewSegment(pipe, True)
        segment.Length = "25"
        segment.EleChange = "-3"
        segment.Material = Common.en_Material.StainlessSteel
        segment.ND = "4 inch"
        segment.Schedule = "40S"
        segment.K1 = "0.5"
        segment.K2 = "44"
        segment.Sizeable = Common.en_YesNo.Yes
        ' WriteValueToFramework writes every cell into the InletPipe; the diameter for stainless
        ' "4 inch" 40S comes from the table as 102.26.
        segment.WriteValueToFramework()
        Assert.Equal(25.0, pipe.Length.Value)
        Assert.Equal(-3.0, pipe.ElevationChange.Value)
        Assert.Equal(Common.en_Material.StainlessSteel, pipe.Material)
        Assert.Equal("4 inch", pipe.NominalDiameter)
        Assert.Equal("40S", pipe.Schedule)
        Assert.Equal(102.26, pipe.InternalDiameter.Value, 2)
        Assert.Equal(0.5, pipe.KOffset.Value)
        Assert.Equal(44.0, pipe.KMultiply.Value)
        Assert.Equal(Common.en_YesNo.Yes, pipe.Sizeable)
    End Sub

    <Fact>
    Public Sub PipeSegment_CommaDecimalCulture_WritesBackTheValuesItShows()
        ' The thread culture is saved and restored in the Finally block, because the later tests
        ' parse and format with it.
        Dim saved = Threading.Thread.CurrentThread.CurrentCulture
        Try
            FlarenetApplication.Instance.NewCase()
            Dim pipe As New InletPipe("P1", True)
            pipe.Length.Value = 12.5
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            ' The segment formats and parses in the same culture, so under a comma-decimal culture
            ' 12.5 is written back as 12.5, not 125.
            NewSegment(pipe).WriteValueToFramework()
            Assert.Equal(12.5, pipe.Length.Value)
            ' The default roughness of 0.0457 also survives the round trip.
            Assert.Equal(0.0457, pipe.Roughness.Value, 6)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

    ' --- Fittings ---

    <Fact>
    Public Sub Fittings_KSums_AndClonesForAnotherOwner()
        FlarenetApplication.Instance.NewCase()
        Dim pipe As New InletPipe("P1", True)
        Dim table = DataServices.FittingsDataService.GetFittingTable()
        ' Each row of the fittings table becomes a Fitting owned by the pipe, built from the
        ' Description, id, Offset and Multiply columns.
        Dim fromTable = table.Rows.Cast(Of DataRow)().Select(Function(r) New Fitting(pipe, CStr(r("Description"))) With {.ID = CInt(r("id")), .KOffset = CDbl(r("Offset")), .KMultipler = CDbl(r("Multiply"))}).ToList()
        Dim elbow = fromTable.First(Function(f) f.Description.StartsWith("Elbow 90 deg standard"))
        Dim entrance = fromTable.First(Function(f) f.KOffset > 0)
        ' The elbow's clone for the same pipe is a separate object.
        pipe.Fittings = New List(Of Fitting) From {elbow, DirectCast(elbow.Clone(pipe), Fitting), entrance}
        Assert.NotSame(pipe.Fittings(0), pipe.Fittings(1))
        ' This equality holds only if the elbow row's offset is zero.
        Assert.Equal(entrance.KOffset, pipe.Fittings.Sum(Function(f) f.KOffset))
        ' Two elbows double the elbow multiplier, so the entrance row's multiplier must be zero.
        Assert.Equal(2 * elbow.KMultipler, pipe.Fittings.Sum(Function(f) f.KMultipler))
        ' Cloning the pipe clones its fittings and sets their owner to the copy.
        Dim copy = DirectCast(pipe.Clone(), InletPipe)
        Assert.NotSame(pipe.Fittings(0), copy.Fittings(0))
        Assert.Same(copy, copy.Fittings(0).Owner)
        Assert.Equal(elbow.Description, copy.Fittings(0).ToString())
    End Sub

    ' --- Pipe model ---

    <Fact>
    Public Sub Pipe_NewPipe_HasATableSizeAndRefusesBadValues()
        FlarenetApplication.Instance.NewCase()
        Dim pipe As New Pipe()
        Assert.Equal("12 inch", pipe.NominalDiameter)
        Assert.Equal(303.23, pipe.InternalDiameter.InternalValue, 2)
        ' The default nominal comes from the "Pipe" entry of DefaultValueDictionary.
        Assert.Equal("12 inch", DefaultValue.DefaultValueDictionary("Pipe")("NominalDiameter"))
        Assert.NotEqual("", pipe.Validate("Length", -1.0, 0))
        ' An emissivity of 2 is out of range.
        Assert.NotEqual("", pipe.Validate("Emissivity", 2.0, 0))
        ' A cleared whole-number box cannot be saved, so it is not valid either.
        Assert.NotEqual("", pipe.Validate("Elements", "", 0))
        ' Heat transfer is disabled with a Homogeneous horizontal method and enabled with
        ' BeggsBrill for all three methods.
        Assert.True(pipe.ShouldDisableHTX(Common.en_HorizontalPressureMethod.Homogeneous, Common.en_VerticalPressureMethod.BeggsBrill, Common.en_InclinedPressureMethod.BeggsBrill))
        Assert.False(pipe.ShouldDisableHTX(Common.en_HorizontalPressureMethod.BeggsBrill, Common.en_VerticalPressureMethod.BeggsBrill, Common.en_InclinedPressureMethod.BeggsBrill))
        pipe.Fittings.Add(New Fitting(pipe, "Elbow") With {.KMultipler = 30})
        Dim copy = DirectCast(pipe.Clone(), Pipe)
        Assert.NotSame(pipe.Fittings(0), copy.Fittings(0))
        Assert.Same(copy, copy.Fittings(0).Owner)
    End Sub

    <Fact>
    Public Sub Pipe_Roughness_ShownAndWrittenBackWithoutLosingIt()
        Dim c = FlarenetApplication.Instance.NewCase()
        Dim pipe As New Pipe()
        ' Roughness is shown with four decimals.
        Assert.Equal(0.0457.ToString("f4"), pipe.FormatValue("Roughness", pipe.Roughness))
        ' The pipe editor's material change writes the shown text back.
        c.SetCurrentUnit(Common.en_Units.British)
        ' Under British units the shown text is converted back on write, so only about three
        ' decimals of the stored 0.0457 are kept after rounding.
        pipe.SetPropertyValue("Roughness", pipe.FormatValue("Roughness", pipe.Roughness))
        Assert.Equal(0.0457, pipe.Roughness.InternalValue, 3)
    End Sub

    ' --- The case's pipes ---

    <Fact>
    Public Sub Case_AddAndRemovePipes_AsThePipeManagerDoes()
        Dim app = FlarenetApplication.Instance
        Dim c = app.NewCase()
        Dim pipe = CType(app.CreateNewUnitOperationObject(Me, GetType(Pipe), True, True), Pipe)
        Dim second = CType(app.CreateNewUnitOperationObject(Me, GetType(Pipe), True, True), Pipe)
        Assert.Equal({pipe, second}, app.GetUnitOps().OfType(Of Pipe)())
        Assert.NotEqual(pipe.Name, second.Name)
        Assert.True(c.IsDirty)
        Assert.False(pipe.Tailpipe)
        Dim changed As New List(Of String)
        ' The handler records the property names in the order they change.
        AddHandler pipe.PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)
        pipe.Tailpipe = True
        pipe.Name = "Header"
        Assert.Equal({"Tailpipe", "Name"}, changed)
        Dim node = CType(app.CreateNewUnitOperationObject(Me, GetType(Connector), True, True), Connector)
        pipe.UpstreamNodeValue = node
        ' After the commit, the node's only connection is the pipe.
        pipe.SaveConnectionsFromEditingToSaved()
        Assert.Same(pipe, node.GetAllConnectedConnections().Single().ParentUnitOperation)
        ' Removing the pipe through the application also releases the node's connection.
        app.RemoveUnitOperationObject(Me, pipe, False, False)
        Assert.DoesNotContain(pipe, app.GetUnitOps())
        Assert.Empty(node.GetAllConnectedConnections())
    End Sub

End Class
