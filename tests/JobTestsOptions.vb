Imports FlarenetFramework
Imports WpfDialogs

''' <summary>
''' Jobs of the option editors, through the model calls their code makes: calculation options,
''' the PVT composition of the solver options and the number formats.
''' </summary>
<Collection("FlarenetApplication")>
Public Class JobTestsOptions

    Private ReadOnly m_App As FlarenetApplication = FlarenetApplication.Instance
    Private ReadOnly m_Case As FlarenetCase = FlarenetApplication.Instance.NewCase()

    ' --- CalculationOptionsEditor ---

    <Fact>
    Public Sub CalculationOptions_OK_SavesTheComboChoicesByName()
        ' The combos hand over enum values (or their numbers); FormBase checks and saves them by PropertyName.
        Dim options = m_App.GetSolver()
        Assert.Equal("", options.Validate("VaporLiquidEquilibriumOption", Solver.en_OptionsVLE.IdealGas, 0))
        Assert.NotEqual("", options.Validate("EnthalpyOption", 9, 0))
        options.SetPropertyValue("VaporLiquidEquilibriumOption", Solver.en_OptionsVLE.IdealGas)
        options.SetPropertyValue("EnthalpyOption", CInt(Solver.en_OptionsEnthalpy.LeeKesler))
        options.SetPropertyValue("CalculateRatedFlowNodes", True)
        Assert.Equal(Solver.en_OptionsVLE.IdealGas, options.VaporLiquidEquilibriumOption)
        Assert.Equal(Solver.en_OptionsEnthalpy.LeeKesler, options.EnthalpyOption)
        Assert.True(options.CalculateRatedFlowNodes)
        Assert.Throws(Of Exceptions.DataInvalidException)(Sub() options.SetPropertyValue("EnthalpyOption", 9))
    End Sub

    <Fact>
    Public Sub CalculationOptions_OK_WritesDesignTemperaturesByPhaseAndChecksTheVapourFractionPair()
        ' The cs boxes are the vapour (carbon steel) limits, the ss boxes the liquid (stainless) ones, typed in display units.
        m_Case.SetCurrentUnit(en_Units.British)
        Dim options = m_App.GetSolver()
        options.MinTemp(en_Phase.F00_Vapor).Value = "-4"
        options.MaxTemp(en_Phase.F01_Liquid).Value = "1472"
        Assert.Equal(-20.0, options.CpDefaultMinTemperature.InternalValue, 9)
        Assert.Equal(800.0, options.SsDefaultMaxTemperature.InternalValue, 9)
        Assert.Equal(427.0, options.CpDefaultMaxTemperature.InternalValue)
        ' FormBase checks the pair as a group only when the group names the boxes' PropertyNames.
        Assert.Equal({"DefaultVaporFractionLowerLimit", "DefaultVaporFractionUpperLimit"}, options.CoupledProperties("DefaultVaporFractionLimits"))
        Assert.NotEqual("", options.Validate("DefaultVaporFractionLimits", New Object() {"0.95", "0.9"}, 0)(1))
    End Sub

    <Fact>
    Public Sub CalculationOptions_OK_RefillsTheUserAIVCurveFromTheGridRows()
        ' OK clears the solver's curve and adds a point per grid row, built from the rows' text cells.
        Dim options = m_App.GetSolver()
        options.CustomAIVCurve.Points.Add(New AIVCurvePt(10, 10))
        Dim rows As New DataTable()
        rows.Columns.Add("D/t", GetType(String))
        rows.Columns.Add("dB", GetType(String))
        rows.Rows.Add((50.5).ToString(), "162")
        rows.Rows.Add("100", "155")
        options.CustomAIVCurve.Points.Clear()
        For Each dr As DataRow In rows.Rows
            options.CustomAIVCurve.Points.Add(New AIVCurvePt(dr(0), dr(1)))
        Next
        Assert.Equal({50.5, 100.0}, options.CustomAIVCurve.Points.Select(Function(p) p.DiaOverThickness.InternalValue))
        Assert.Equal({162.0, 155.0}, options.CustomAIVCurve.Points.Select(Function(p) p.SoundPowerLevel.InternalValue))
    End Sub

    ' --- SolverOptionsEditor ---

    <Fact>
    Public Sub SolverOptions_ValveComposition_IsRememberedByTheSourcesName()
        ' The valve list pairs each source's name with its composition; picking one stores the
        ' composition's SourceName, by which the next opening finds the source again.
        Dim first = DirectCast(m_App.CreateNewUnitOperationObject(Me, GetType(ControlValve), True, True), ControlValve)
        Dim second = DirectCast(m_App.CreateNewUnitOperationObject(Me, GetType(ControlValve), True, True), ControlValve)
        Dim pvt = m_App.GetSolver().Dynamic.PVT
        Dim items = m_App.GetUnitOps().OfType(Of SourceBase)().Select(Function(src) New KeyValuePair(Of String, Composition)(src.Name, src.SrcData.Composition)).ToList()
        Dim picked = items(1).Value
        pvt.AssociatedSourceName = picked.SourceName
        pvt.CompositionSource = en_PVTTableCompositionSource.Valve
        pvt.BasisComposition = picked

        Dim again = (From p In m_App.GetUnitOps().OfType(Of SourceBase)() Where String.Compare(p.Name, pvt.AssociatedSourceName, True) = 0).FirstOrDefault()
        Assert.Same(second, again)
        Assert.Same(second.SrcData.Composition, pvt.BasisComposition)
    End Sub

    ' --- Number formats ---

    <Fact>
    Public Sub FormatEditor_UseDefault_GivesFourFixedDigitsAndCloses()
        ' OK keeps the choice; Use default gives fixed point with 4 digits; both close the editor.
        Dim model As New FormatEditorViewModel(False, 3)
        Dim closed = 0
        AddHandler model.CloseWindowRequested, Sub() closed += 1
        model.OKCommand.Execute(Nothing)
        Assert.False(model.IsFixedPoint)
        Assert.Equal(3, model.Digits)
        model.UseDefaultCommand.Execute(Nothing)
        Assert.True(model.IsFixedPoint)
        Assert.Equal(4, model.Digits)
        Assert.Equal(2, closed)
    End Sub

    <Fact>
    Public Sub VariableFormats_ShowDisplayNamesAndTheCommittedFormatIsUsed()
        ' Each class of FormatDictionary lists its variables by display name; Close writes the
        ' edited format into the dictionary, which the values are then shown in.
        Dim formats = m_App.GetPreferences().FormatDictionary
        Dim names = Pipe.PropertyDisplayNameDictionaryOne()
        Assert.Equal(formats("Pipe").Keys, names.Keys)
        Assert.Equal(FnetResources.ResourcesProperty.Property_InternalDiameter, names("InternalDiameter"))
        Assert.Equal("Fittings Loss Offset", names("FittingsLossOffset"))
        Dim header As New Pipe()
        Try
            formats("Pipe")("InternalDiameter") = "e3"
            Assert.Equal(154.06.ToString("e3"), header.FormatValue("InternalDiameter", 154.06))
        Finally
            formats("Pipe")("InternalDiameter") = "f2"
        End Try
    End Sub

    <Fact>
    Public Sub VariableFormats_ListTheResultAndSourceVariables_FrictionFactorWithFourDecimals()
        ' The table lists default-format variables too; the pipe's results show 0.0142, not 0.01.
        Assert.Contains("PresProp", Result.PropertyDisplayNameDictionaryOne().Keys)
        Assert.Contains("InletPressure", SourceData.PropertyDisplayNameDictionaryOne().Keys)
        Assert.Equal(0.0142.ToString("f4"), New Result() With {.FrictionFactor = 0.0142}.GetPropertyValue("FrictionFactor", BaseObject.StageType.Calculated))
    End Sub

End Class
