Imports System.Drawing
Imports System.IO
Imports System.Text
Imports FlarenetFramework

''' <summary>Components and compositions, solver options, preferences and the application configuration.</summary>
<Collection("FlarenetApplication")>
Public Class ComponentsTests

    ''' <summary>
    ''' The basis is set before the fractions so they are read in that basis; setting it afterwards
    ''' would convert them, as the basis test below shows.
    ''' </summary>
    Private Function NewComposition(c As FlarenetCase, basis As Common.en_Basis, ParamArray fractions As Double()) As Composition
        Dim comp As New Composition()
        comp.Basis.Value = basis
        For i = 0 To fractions.Length - 1
            comp.Fraction(i) = fractions(i)
        Next
        Return comp
    End Function

    ' --- Compositions ---

    <Fact>
    Public Sub Basis_ConvertsMoleAndMassBothWays()
        Dim c = NewCaseWithParaffins()
        Dim comp = NewComposition(c, Common.en_Basis.MoleFraction, 0.5, 0, 0.5)
        ' The expected values fit component weights of 16, 30 and 44, so 0.5 * 16 + 0.5 * 44 = 30.
        Assert.Equal(30, comp.MolWt, 9)
        comp.Basis.Value = Common.en_Basis.Mass
        ' Switching to mass converts the stored fractions: 0.5 * 16 = 8 and 0.5 * 44 = 22, each
        ' over 30, give 16/60 and 44/60, and MolWt stays 30.
        Assert.Equal(16 / 60, comp.Fraction(0), 9)
        Assert.Equal(44 / 60, comp.Fraction(2), 9)
        Assert.Equal(30, comp.MolWt, 9)
        comp.Basis.CopyValue("MolecularWeight", Common.en_Units.DEFAULT)
        ' Copying to the molecular-weight basis gives mole fractions again; rounding to 9 places
        ' absorbs the error of the round trip.
        Assert.Equal({0.5, 0, 0.5}, comp.FractionArray.Select(Function(f) Math.Round(f, 9)))
    End Sub

    <Fact>
    Public Sub CompositionFromMolWt_MixesTheBracketingComponents()
        Dim c = NewCaseWithParaffins()
        Dim comp = NewComposition(c, Common.en_Basis.MolecularWeight, 1, 0, 0)
        ' 37 lies halfway between the 30 and 44 components, so a 50/50 mix of them gives 0.5 * 30
        ' + 0.5 * 44 = 37, which is returned.
        Assert.Equal(37.0, comp.CompositionFromMolWt(37, Common.en_FluidType.Paraffin, False, True))
        Assert.Equal({0, 0.5, 0.5}, comp.FractionArray.Select(Function(f) Math.Round(f, 9)))
        ' 60 is above the heaviest paraffin, so the result is capped at 44 and leaves the
        ' composition as that component alone.
        Assert.Equal(44.0, comp.CompositionFromMolWt(60, Common.en_FluidType.Paraffin, False, True))
        comp.Fraction(0) = 1
        comp.Normalise()
        ' The call before left equal amounts in the first and third slots, so normalising splits
        ' them 1:1.
        Assert.Equal({0.5, 0, 0.5}, comp.FractionArray)
    End Sub

    <Fact>
    Public Sub AddingAndRemovingComponents_ResizesEveryComposition()
        Dim c = NewCaseWithParaffins()
        Dim comp = NewComposition(c, Common.en_Basis.MoleFraction, 0.2, 0.3, 0.5)
        c.CompManager.Add(New Component(True, "Hypo"))
        ' Adding a component appends a zero fraction to each existing composition, including the
        ' solver's PVT basis composition.
        Assert.Equal({0.2, 0.3, 0.5, 0}, comp.FractionArray)
        Assert.Equal(4, c.CurrentSolver.Dynamic.PVT.BasisComposition.FractionArray.Length)
        c.CompManager.Remove(c.GetComponents()(1))
        ' Removing the second component drops its fraction without renormalising, so the rest sum
        ' to 0.7.
        Assert.Equal({0.2, 0.5, 0}, comp.FractionArray)
    End Sub

    <Theory>
    <InlineData(Component.Basis.ModelDefined)>
    <InlineData(Component.Basis.Mass)>
    <InlineData(Component.Basis.Source)>
    Public Sub CombineComponents_FoldsEveryCompositionOnTheBasisAndDropsThem(basis As Component.Basis)
        Dim c = NewCaseWithParaffins()
        Dim molar = NewComposition(c, Common.en_Basis.MoleFraction, 0.5, 0.3, 0.2)
        Dim mass = NewComposition(c, Common.en_Basis.Mass, 0.2, 0.3, 0.5)
        Dim methane = c.GetComponents()(0)
        c.CompManager.CombineComponents(methane, New List(Of Component) From {c.GetComponents()(2)}, basis)

        Assert.Equal({"Methane", "Ethane"}, c.GetComponents().Select(Function(x) x.Name))
        ' Expected kept fraction of each composition, in its own basis.
        Dim molarKept = 0.7, massKept = 0.7
        ' By default each composition keeps 0.5 + 0.2 or 0.2 + 0.5: ModelDefined folds on moles,
        ' Mass on mass, and Source on each composition's own basis. Only the conversion cases
        ' differ: Mass gives 1.05 / (1.05 + 0.3) ≈ 0.778 for the molar one, and ModelDefined gives
        ' 0.3818 / 0.6818 = 0.56 for the mass one.
        If basis = Component.Basis.Mass Then
            ' molar: w ∝ 8, 9, 8.8 → mass-folded 16.8 : 9 → back to moles
            molarKept = (16.8 / 16) / (16.8 / 16 + 9 / 30.0)
        ElseIf basis = Component.Basis.ModelDefined Then
            ' mass: x ∝ 0.2/16, 0.3/30, 0.5/44 → mole-folded → back to mass
            Dim x0 = 0.2 / 16 + 0.5 / 44, x1 = 0.3 / 30
            ' The folded moles count as methane, so they convert back to mass at 16, not at the
            ' propane weight.
            massKept = x0 * 16 / (x0 * 16 + x1 * 30)
        End If
        Assert.Equal(molarKept, molar.Fraction(0), 9)
        Assert.Equal(1 - molarKept, molar.Fraction(1), 9)
        Assert.Equal(massKept, mass.Fraction(0), 9)
        ' The composition shrinks to two entries because the folded component is removed from
        ' every composition.
        Assert.Equal(2, mass.FractionArray.Length)
    End Sub

    ' --- Components ---

    <Fact>
    Public Sub ValidateHypoData_NamesMissingDataOfHypotheticalsOnly()
        Dim hypo As New Component(True, "C7*")
        ' A hypothetical with no data fails validation, and the message names the missing
        ' molecular weight.
        Dim ex = Assert.Throws(Of Exceptions.DataInvalidException)(Sub() hypo.ValidateHypoData())
        Assert.Contains("Molecular Weight", ex.Message)
        ' A non-hypothetical component passes with no data given.
        Call New Component(False, "Water").ValidateHypoData()

        hypo.MolWt.InternalValue = 100.2
        hypo.NBP.InternalValue = 98.4
        ' Molecular weight and boiling point are enough for the estimate to succeed and fill what
        ' validation needs.
        Assert.True(hypo.EstimateUnknown())
        hypo.ValidateHypoData()

        Dim copy = DirectCast(hypo.Clone(), Component)
        copy.MolWt.InternalValue = 50
        hypo.CopyFrom(copy)
        ' CopyFrom takes the values of the clone and leaves the component hypothetical.
        Assert.Equal(50.0, hypo.MolWt.InternalValue)
        Assert.True(hypo.Hypothetical)
    End Sub

    ' --- Solver options ---

    <Fact>
    Public Sub PVTTable_DefaultBoundsAndCancelRestore()
        Dim c = NewCaseWithParaffins()
        Dim dyn = c.CurrentSolver.Dynamic
        Dim pvt = dyn.PVT
        ' The clone is taken before any change so it can act as the state a cancel goes back to.
        Dim snapshot = DirectCast(pvt.Clone(), PVTTable)
        pvt.MinPressure.InternalValue = 1
        pvt.MaxTemperature.InternalValue = 1
        pvt.BasisComposition.Fraction(1) = 1
        pvt.SetDefaultTableBounds()
        ' Resetting the defaults brings both pressure and temperature bounds back to 50–2000 and
        ' -100–300, in internal units.
        Assert.Equal({50.0, 2000.0, -100.0, 300.0}, {pvt.MinPressure.InternalValue, pvt.MaxPressure.InternalValue, pvt.MinTemperature.InternalValue, pvt.MaxTemperature.InternalValue})
        ' A minimum above the maximum gives a message in the first slot, while a valid pair gives
        ' two empty strings.
        Assert.NotEqual("", dyn.Validate("PVTPressureBounds", New Object() {"300", "200"}, 0)(0))
        Assert.Equal({"", ""}, dyn.Validate("PVTPressureBounds", New Object() {"100", "200"}, 0))

        pvt.MaxPressure.InternalValue = 5
        pvt.CopyFrom(snapshot)
        Assert.Equal(2000.0, pvt.MaxPressure.InternalValue)
        ' Copying the snapshot back restores both the bounds and the basis composition that was
        ' changed above.
        Assert.Equal(0.0, pvt.BasisComposition.Fraction(1))
    End Sub

    ' --- Preferences and configuration (files in a temporary settings folder) ---

    Private Sub InSettingsFolder(test As Action)
        Dim saved = XmlUtility.SettingsFolder
        ' SettingsFolder is shared static state, so each test gets its own new temporary folder
        ' and leaves the real settings alone.
        XmlUtility.SettingsFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Try
            test()
        Finally
            ' The Finally block deletes the folder and puts the old path back even when the test
            ' fails.
            If Directory.Exists(XmlUtility.SettingsFolder) Then Directory.Delete(XmlUtility.SettingsFolder, True)
            XmlUtility.SettingsFolder = saved
        End Try
    End Sub

    <Fact>
    Public Sub Preferences_SavedAndReadBackAsDefaults()
        InSettingsFolder(
            Sub()
                Dim p As New Preference()
                ' An empty folder holds no settings file, so loading reports False.
                Assert.False(p.LoadSettings())
                p.Units = Common.en_Units.British
                p.DatabaseComponents = "components.mdb"
                p.PfdFontStyle = FontStyle.Bold Or FontStyle.Italic
                p.PfdFontColor = Color.Red
                p.DefaultCsRoughness.InternalValue = 0.05
                p.CustomerLabelList.Add(New CustomerLabel() With {.LabelName = "Mine"})
                p.CustomerLabelList.Last().LabelUnitList.Add("Pressure")
                p.SaveSettings()
                Dim formats = p.FormatDictionary("Composition")
                formats("Fraction") = "e3"
                XmlUtility.UpdateVariableFormatFile(p)
                ' Putting the value back in memory after the write means the "e3" read later can
                ' only come from the file.
                formats("Fraction") = "f4"

                Dim q As New Preference()
                Assert.True(q.LoadSettings())
                Assert.Equal(Common.en_Units.British, q.Units)
                Assert.Equal("components.mdb", q.DatabaseComponents)
                Assert.Equal(FontStyle.Bold Or FontStyle.Italic, q.PfdFontStyle)
                ' The colors are compared as ARGB because System.Drawing Color equality also
                ' compares names, and a red read back from ARGB is not equal to Color.Red.
                Assert.Equal(Color.Red.ToArgb(), q.PfdFontColor.ToArgb())
                Assert.Equal(0.05, q.DefaultCsRoughness.InternalValue)
                Assert.Equal({"Pressure"}, q.CustomerLabelList.Single(Function(l) l.LabelName = "Mine").LabelUnitList)
                Assert.Equal("e3", XmlUtility.GetFormat("Composition", "Fraction"))
                formats("Fraction") = "f4"

                Dim r As New Preference()
                r.CopyFrom(q)
                Assert.Equal("components.mdb", r.DatabaseComponents)
                ' CopyFrom gives the copy its own list with the same entries, rather than sharing
                ' q's list.
                Assert.NotSame(q.CustomerLabelList, r.CustomerLabelList)
                Assert.Equal(q.CustomerLabelList.Count, r.CustomerLabelList.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub AppConfiguration_KeepsThePasswordAsGiven()
        InSettingsFolder(
            Sub()
                ' A key that is not set yet reads as an empty string.
                Assert.Equal("", XmlUtility.GetAppConfigurationValue("AccessPassword"))
                ' PasswordEditor stores the Base64 text of the password and marks it unconfirmed.
                Dim encoded = Convert.ToBase64String(Encoding.Default.GetBytes("secret"))
                XmlUtility.SetAppConfigurationValue("AccessPassword", encoded)
                XmlUtility.SetAppConfigurationValue("IsDatabasePasswordConfirmed", "False")
                ' The configuration layer returns the stored text unchanged, so only the caller
                ' encodes and decodes the value.
                Assert.Equal(encoded, XmlUtility.GetAppConfigurationValue("AccessPassword"))
                Assert.Equal("secret", Encoding.Default.GetString(Convert.FromBase64String(XmlUtility.GetAppConfigurationValue("AccessPassword"))))
                Assert.Equal("False", XmlUtility.GetAppConfigurationValue("IsDatabasePasswordConfirmed"))
                ' Clearing leaves "" (no old password needed) and marks it confirmed.
                XmlUtility.SetAppConfigurationValue("AccessPassword", "")
                XmlUtility.SetAppConfigurationValue("IsDatabasePasswordConfirmed", "True")
                Assert.Equal("", XmlUtility.GetAppConfigurationValue("AccessPassword"))
                Assert.Equal("True", XmlUtility.GetAppConfigurationValue("IsDatabasePasswordConfirmed"))
            End Sub)
    End Sub

End Class
