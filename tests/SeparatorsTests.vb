Imports FlarenetFramework

''' <summary>Separators' no-vapour compositions, their snapshot and restore, and the tank heat-loss rules.</summary>
<Collection("FlarenetApplication")>
Public Class SeparatorsTests

    ''' <summary>A separator's composition as the editors fill it: fraction by fraction in the grid's order.</summary>
    Private Function NoVapour(sep As SeparatorBase, ParamArray fractions As Double()) As Composition
        ' Writes the fractions by index into the separator's own composition and returns that same
        ' object; the count must match the three components NewCaseWithParaffins sets up.
        For i = 0 To fractions.Length - 1
            sep.NoVaporComposition.Fraction(i) = fractions(i)
        Next
        Return sep.NoVaporComposition
    End Function

    Private Shared Function Rounded(values As Double()) As Double()
        ' Rounds to nine decimal places so floating-point error cannot fail the array comparisons.
        Return values.Select(Function(f) Math.Round(f, 9)).ToArray()
    End Function

    <Fact>
    Public Sub Normalise_ScalesTheFractionsToSumOne()
        NewCaseWithParaffins()
        Dim comp = NoVapour(New VerticalSeparator(), 2, 1, 1)
        ' Each fraction is divided by the sum: 2, 1 and 1 sum to 4, giving 0.5, 0.25 and 0.25.
        comp.Normalise()
        Assert.Equal({0.5, 0.25, 0.25}, Rounded(comp.FractionArray))
        comp = NoVapour(New HorizontalSeparator(), 0, 0, 0)
        ' All zeros stay zeros instead of causing a division by zero.
        comp.Normalise()
        Assert.Equal({0.0, 0.0, 0.0}, comp.FractionArray)
    End Sub

    <Fact>
    Public Sub Basis_MoleToMassToMole_GivesTheFractionsBack()
        NewCaseWithParaffins()
        Dim comp = NoVapour(New HorizontalSeparator(), 0.2, 0.3, 0.5)
        ' The editors' ChangeBasis: Basis.CopyValue(box value, default units).
        comp.Basis.CopyValue(Common.en_Basis.Mass, Common.en_Units.DEFAULT)
        Dim total = 0.2 * 16 + 0.3 * 30 + 0.5 * 44
        Assert.Equal(Rounded({0.2 * 16 / total, 0.3 * 30 / total, 0.5 * 44 / total}), Rounded(comp.FractionArray))
        comp.Basis.CopyValue(Common.en_Basis.MoleFraction, 0)
        Assert.Equal({0.2, 0.3, 0.5}, Rounded(comp.FractionArray))
        Assert.Equal(total, comp.MolWt, 9)
    End Sub

    <Fact>
    Public Sub CompositionFromMolWt_ReachesTheTargetWeight()
        NewCaseWithParaffins()
        Dim comp = NoVapour(New VerticalSeparator(), 1, 0, 0)
        ' Starting from the pure first component, the method returns the weight it reached and
        ' leaves MolWt at that value, for both flag settings.
        Assert.Equal(25.0, comp.CompositionFromMolWt(25, Common.en_FluidType.Paraffin, False, True))
        Assert.Equal(25.0, comp.MolWt, 9)
        Assert.Equal(40.0, comp.CompositionFromMolWt(40, Common.en_FluidType.Paraffin, True, True))
        Assert.Equal(40.0, comp.MolWt, 9)
    End Sub

    <Fact>
    Public Sub CopyFrom_RestoresTheSnapshotTakenOnOpen()
        NewCaseWithParaffins()
        Dim sep As New HorizontalSeparator With {.Name = "KO drum", .BodyDimension = en_BodyDimension.Body}
        sep.Diameter.InternalValue = 3
        NoVapour(sep, 0.2, 0.3, 0.5)
        ' Clone gives an independent snapshot: the edits below leave its fractions at 0.2, 0.3 and
        ' 0.5.
        Dim snapshot = DirectCast(sep.Clone(), HorizontalSeparator)

        sep.Name = "Edited"
        sep.Diameter.InternalValue = 4
        sep.BodyDimension = en_BodyDimension.Connections
        ' Switching the basis rescales the fractions before one of them is overwritten.
        sep.NoVaporComposition.Basis.CopyValue(Common.en_Basis.Mass, 0)
        sep.NoVaporComposition.Fraction(0) = 0.9
        Assert.Equal({0.2, 0.3, 0.5}, Rounded(snapshot.NoVaporComposition.FractionArray))

        ' CopyFrom restores the name, diameter, body dimension, mole basis and fractions from the
        ' snapshot.
        sep.CopyFrom(snapshot)
        Assert.Equal("KO drum", sep.Name)
        Assert.Equal(3.0, sep.Diameter.InternalValue)
        Assert.Equal(en_BodyDimension.Body, sep.BodyDimension)
        Assert.Equal(Common.en_Basis.MoleFraction, sep.NoVaporComposition.Basis.Value)
        Assert.Equal({0.2, 0.3, 0.5}, Rounded(sep.NoVaporComposition.FractionArray))
    End Sub

    <Fact>
    Public Sub TankValues_FollowTheirRules()
        NewCaseWithParaffins()
        ' PropertyByName(name).Validate returns "" for an accepted value and a message otherwise,
        ' and it takes both numbers and strings.
        Dim tank = New DynamicSourceBoundaryCondition().DynTank
        ' Thicknesses: not negative; the insulation may be left out (0), the metal may not.
        Assert.NotEqual("", tank.PropertyByName("MetalThk").Validate(-1.0))
        Assert.NotEqual("", tank.PropertyByName("MetalThk").Validate(0.0))
        Assert.Equal("", tank.PropertyByName("InsulationThk").Validate(0.0))
        ' Material data: positive numbers, never empty.
        For Each name In {"MetalConductivity", "MetalDensity", "MetalSpecificHeat", "InsulationConductivity", "InsulationDensity", "InsulationSpecificHeat"}
            Assert.NotEqual("", tank.PropertyByName(name).Validate(0.0))
            Assert.NotEqual("", tank.PropertyByName(name).Validate(""))
            Assert.NotEqual("", tank.PropertyByName(name).Validate("abc"))
            Assert.Equal("", tank.PropertyByName(name).Validate(12.5))
        Next
        ' Convection constants: C not negative, m between 0 and 1.
        For Each zone In {"VapWall", "LiqWall", "AirWall", "VapLiq"}
            ' Property names are built per zone, for example "VapWallC" and "VapWallm".
            Assert.NotEqual("", tank.PropertyByName(zone & "C").Validate(-0.1))
            Assert.Equal("", tank.PropertyByName(zone & "C").Validate(2.0))
            Assert.NotEqual("", tank.PropertyByName(zone & "m").Validate(1.5))
            Assert.Equal("", tank.PropertyByName(zone & "m").Validate(0.25))
        Next
    End Sub

    <Fact>
    Public Sub TankCopy_IsRestoredThroughTheBoundary()
        NewCaseWithParaffins()
        Dim boundary As New DynamicSourceBoundaryCondition()
        ' The clone copies the tank as well: it keeps 10.0 after the edit to 25, and CopyFrom on
        ' the boundary restores both the thickness and the UOption VaporWall.
        Dim snapshot = DirectCast(boundary.Clone(), DynamicSourceBoundaryCondition)
        boundary.DynTank.MetalThk.InternalValue = 25
        boundary.DynTank.UOption = Common.en_DynTankDetailedUOption.Overall
        Assert.Equal(10.0, snapshot.DynTank.MetalThk.InternalValue)
        boundary.CopyFrom(snapshot)
        Assert.Equal(10.0, boundary.DynTank.MetalThk.InternalValue)
        Assert.Equal(Common.en_DynTankDetailedUOption.VaporWall, boundary.DynTank.UOption)
    End Sub

End Class
