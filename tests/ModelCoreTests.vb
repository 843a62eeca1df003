Imports FlarenetFramework

''' <summary>The model core: validation rules, enum texts, AppendLine, formats and units.</summary>
<Collection("FlarenetApplication")>
Public Class ModelCoreTests

    ''' <summary>An object with a coupled group Low &lt;= High and a nested child.</summary>
    Private Class RangeObject
        Inherits BaseObject

        ''' <summary>
        ''' AddVar registers the variable so Validate and PropertyByName can find it by name; the
        ''' defaults of 0 and 1 mean a fresh object already satisfies Low &lt;= High.
        ''' </summary>
        Public ReadOnly Property Low As DoubleSimVar = AddVar(New DoubleSimVar("Low", Common.en_UnitEnum.None, 0))
        Public ReadOnly Property High As DoubleSimVar = AddVar(New DoubleSimVar("High", Common.en_UnitEnum.None, 1))
        ''' <summary>
        ''' Child is a plain property and is not registered, yet PropertyByName("Child.Low") still
        ''' reaches its variable through the dotted path.
        ''' </summary>
        Public Property Child As RangeObject

        Public Sub New()
            ' The rule returns one message per member, in the same order as the member names, and
            ' an empty string means that member is valid.
            AddCoupledRule("Range", {"Low", "High"}, Function(v) If(CDbl(v(0)) <= CDbl(v(1)), {"", ""}, {"Low above High", "High below Low"}))
        End Sub
    End Class

    Private Function NewScenario() As Scenario
        Return FlarenetApplication.Instance.NewCase().CurrentScenario
    End Function

    ' --- Validation rules (FormBase calls Validate by name and by group) ---

    <Fact>
    Public Sub Validate_ValueOutOfRange_GivesMessage()
        Dim s = NewScenario()
        ' The third argument is 0 in every call here. A negative pressure is refused, 250 passes,
        ' and non-numeric text is refused before any range check.
        Assert.NotEqual("", s.Validate("Pressure", -5.0, 0))
        Assert.Equal("", s.Validate("Pressure", 250.0, 0))
        Assert.NotEqual("", s.Validate("Pressure", "abc", 0))
    End Sub

    <Fact>
    Public Sub Validate_EmptyOrDuplicateName_GivesMessage()
        ' Other is added to the scenario manager so that its name is checked against the case's
        ' first scenario.
        Dim c = FlarenetApplication.Instance.NewCase()
        Dim other = c.ScenManager.CreateScenario("Other", False)
        c.ScenManager.AddScenario(other)
        Assert.NotEqual("", other.Validate("Name", "", 0))
        ' Reusing the first scenario's name produces a duplicate-name message.
        Assert.NotEqual("", other.Validate("Name", c.GetScenarios()(0).Name, 0))
        Assert.Equal("", other.Validate("Name", "Third", 0))
    End Sub

    <Fact>
    Public Sub Validate_CoupledGroup_ChecksMembersThenGroup()
        Dim o As New RangeObject With {.Child = New RangeObject()}
        Assert.Equal({"Low", "High"}, o.CoupledProperties("Range"))
        ' When Validate gets the group name and an object array, it returns a message array
        ' matching the members. Here 1 <= 2, so both messages are empty.
        Assert.Equal({"", ""}, o.Validate("Range", New Object() {1.0, 2.0}, 0))
        Assert.Equal({"Low above High", "High below Low"}, o.Validate("Range", New Object() {3.0, 2.0}, 0))
        ' "x" fails Low's own numeric check, so slot 0 gets a message even though the group rule
        ' could not compare the values.
        Dim messages = o.Validate("Range", New Object() {"x", 2.0}, 0)
        Assert.NotEqual("", messages(0))
        ' The dotted path resolves to the child's own DoubleSimVar instance, not to a copy.
        Assert.Same(o.Child.Low, o.PropertyByName("Child.Low"))
    End Sub

    <Fact>
    Public Sub Clone_HasOwnSimVars()
        Dim s = NewScenario()
        ' The clone gets a separate Name and separate sim variables, and its PropertyByName
        ' returns its own Pressure rather than the original's.
        Dim copy = DirectCast(s.Clone(), Scenario)
        copy.Name = "Copy"
        copy.Pressure.InternalValue = 300
        Assert.NotEqual("Copy", s.Name)
        Assert.NotEqual(300.0, s.Pressure.InternalValue)
        Assert.Same(copy.Pressure, copy.PropertyByName("Pressure"))
    End Sub

    ' --- Enums and texts ---

    <Fact>
    Public Sub EnumToString_AliasGivesCanonicalText()
        ' Alias enum values resolve to another member's resource text: Cast_Iron gives the
        ' CarbonSteel text and Molar gives the MolecularWeight text.
        Assert.Equal(FnetResources.ResourceHelper.GetString("CarbonSteel"), Common.EnumToString(Common.en_Material.Cast_Iron))
        Assert.Equal(FnetResources.ResourceHelper.GetString("MolecularWeight"), Common.EnumToString(Common.en_Basis.Molar))
        ' Files store these texts.
        Assert.Equal("Yes", Common.en_YesNo.eYes.ToString())
        Assert.Equal("No", Common.en_YesNo.en_No.ToString())
    End Sub

    <Fact>
    Public Sub AppendLine_SkipsEmptyText()
        Dim s As String = String.Empty
        ' AppendLine changes s in place; empty text and Nothing add nothing, not even a line
        ' break.
        s.AppendLine("")
        s.AppendLine(Nothing)
        Assert.Equal("", s)
        s.AppendLine("a")
        s.AppendLine("b")
        ' vbCrLf goes only between entries, with none leading or trailing.
        Assert.Equal("a" & vbCrLf & "b", s)
    End Sub

    ' --- Formats and units ---

    <Fact>
    Public Sub GetFormat_LooksUpTableOrDefault()
        ' The format is looked up by category and key, and an unknown key falls back to "f2".
        Assert.Equal("f4", XmlUtility.GetFormat("Composition", "Fraction"))
        Assert.Equal("f2", XmlUtility.GetFormat("Composition", "Unknown"))
        Dim s = NewScenario()
        Assert.Equal(12.3456.ToString("f2"), s.FormatValue("Pressure", 12.3456))
        ' -32767 comes back unchanged as the number itself, not as formatted text.
        Assert.Equal(-32767.0, s.FormatValue("Pressure", -32767.0))
    End Sub

    <Fact>
    Public Sub UnitConversion_ThereAndBack()
        ' Worked example: 1000 in the SI pressure unit gives 145.0377 British units, checked to
        ' four decimals. Converting back must give 1000 to nine decimals.
        Dim psi = UnitConversion.ConvertValueBetweenTwoUnitSets(1000, Common.en_UnitEnum.Pressure, Common.en_Units.SI, Common.en_Units.British)
        Assert.Equal(145.0377, psi, 4)
        Assert.Equal(1000, UnitConversion.ConvertValueBetweenTwoUnitSets(psi, Common.en_UnitEnum.Pressure, Common.en_Units.British, Common.en_Units.SI), 9)
        ' 100 becomes 212, so temperature conversion applies an offset as well as a factor.
        Assert.Equal(212, UnitConversion.ConvertValueBetweenTwoUnitSets(100, Common.en_UnitEnum.Temperature, Common.en_Units.SI, Common.en_Units.British), 9)
        ' An internal value of 250 reads as 2.5 bar, a factor of 100, and SetValueInSpecifiedUnit
        ' reverses it exactly.
        Assert.Equal(2.5, UnitConversion.GetValueInSpecifiedUnit(Common.en_Units.Pressure, 250, Common.en_UnitEnum.bar), 9)
        Assert.Equal(250, UnitConversion.SetValueInSpecifiedUnit(Common.en_Units.Pressure, 2.5, Common.en_UnitEnum.bar), 9)
    End Sub

    <Fact>
    Public Sub DoubleSimVar_ShowsCurrentUnitSet()
        Dim c = FlarenetApplication.Instance.NewCase()
        ' In the METRIC set, Value reads and writes pressure in bar while InternalValue keeps the
        ' stored number: 250 shows as 2.5, and writing 3 stores 300.
        c.SetCurrentUnit(Common.en_Units.METRIC)
        c.CurrentScenario.Pressure.InternalValue = 250
        Assert.Equal(2.5, c.CurrentScenario.Pressure.Value, 9)
        Assert.Equal("bar", XmlUtility.GetUnitString("Pressure"))
        c.CurrentScenario.Pressure.Value = 3
        Assert.Equal(300, c.CurrentScenario.Pressure.InternalValue, 9)
        c.CurrentScenario.Pressure.InternalValue = -32767
        ' -32767 bypasses conversion; with the factor of 100 applied it would read -327.67.
        Assert.Equal(-32767.0, c.CurrentScenario.Pressure.Value)
    End Sub

End Class
