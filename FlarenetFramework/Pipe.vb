Namespace FlarenetFramework

    ''' <summary>The medium around a pipe, for the external heat transfer.</summary>
    Public Enum en_ExternalMedium
        ''' <summary>
        ''' Air is the first member (value 0) and is the medium a new pipe starts with (see
        ''' m_ExternalMedium).
        ''' </summary>
        Air
        Water
    End Enum

    ''' <summary>The single-phase friction factor correlation.</summary>
    Public Enum en_FrictionFactorMethod
        ''' <summary>
        ''' Round is the correlation a new pipe starts with (see m_FrictionFactorMethod).
        ''' </summary>
        Round
        Chen
    End Enum

    ''' <summary>
    ''' A pipe, linking a node at each of its ends (Upstream, Downstream). Its own inputs are each
    ''' reached by name from the pipe editor: dimensions and size (material or class, nominal
    ''' size, schedule, inside diameter and wall), the AIV branch connection, fittings and losses,
    ''' heat transfer and calculation methods. Lengths are stored in m, small lengths (diameters,
    ''' wall, roughness) in mm.
    ''' </summary>
    Public Class Pipe
        Inherits UnitOperationBase

        ''' <summary>
        ''' Each input is wrapped in a named variable and registered through AddVar as the field
        ''' initialiser runs. The second argument is the default a new pipe takes. The name string
        ''' is the key that Validate later resolves member names against (see names(i) in Validate),
        ''' so it must stay equal to the name used in CoupledProperties groups.
        ''' </summary>
        Private ReadOnly m_Tailpipe As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("Tailpipe", False))
        Private ReadOnly m_Material As SimVarBase(Of en_Material) = AddVar(New SimVarBase(Of en_Material)("Material", en_Material.CarbonSteel))
        Private ReadOnly m_UsePipeClass As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("UsePipeClass", en_YesNo.No))
        Private ReadOnly m_Sizeable As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("Sizeable", en_YesNo.Yes))
        ''' <summary>
        ''' DefaultSize() is called with its defaults (carbon steel, no class), so a new pipe gets
        ''' "12 inch" schedule "40" when that row exists, else the first carbon steel size. It reads
        ''' the open case's size list if a case exists, else one shared table list built on first
        ''' use. Nominal size, schedule, inside diameter and wall each call it separately, so each
        ''' field repeats the lookup.
        ''' </summary>
        Private ReadOnly m_NominalDiameter As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("NominalDiameter", PipeSizeList.DefaultSize.Nominal) With {.Required = True})
        Private ReadOnly m_Schedule As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("Schedule", PipeSizeList.DefaultSize.Schedule) With {.Required = True})
        Private ReadOnly m_HasPointoffailure As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("HasPointoffailure", False))
        Private ReadOnly m_BranchConnection As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("BranchConnection", False))
        Private ReadOnly m_SmallBoreConnection As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("SmallBoreConnection", False))
        Private ReadOnly m_WeldoletConnection As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("WeldoletConnection", False))
        Private ReadOnly m_DuplexMaterial As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("DuplexMaterial", False))
        Private ReadOnly m_OverrideStdAttenuation As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("OverrideStdAttenuation", False))
        ''' <summary>
        ''' Empty means no branch size has been chosen.
        ''' </summary>
        Private ReadOnly m_AIVBranchNominalDiameter As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("AIVBranchNominalDiameter", String.Empty))
        Private ReadOnly m_ExternalMedium As SimVarBase(Of en_ExternalMedium) = AddVar(New SimVarBase(Of en_ExternalMedium)("ExternalMedium", en_ExternalMedium.Air))
        Private ReadOnly m_HeatTransferEnabled As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("HeatTransferEnabled", en_YesNo.No))
        Private ReadOnly m_ExternalRadiativeHTC As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("ExternalRadiativeHTC", en_YesNo.No))
        Private ReadOnly m_MultipleElementCalculation As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("MultipleElementCalculation", en_YesNo.No))
        Private ReadOnly m_InsulationName As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("InsulationName", String.Empty))
        Private ReadOnly m_VLEMethod As SimVarBase(Of en_VLEMethod) = AddVar(New SimVarBase(Of en_VLEMethod)("VLEMethod", en_VLEMethod.UseModelDefault))
        Private ReadOnly m_HorizontalPipes As SimVarBase(Of en_HorizontalPressureMethod) = AddVar(New SimVarBase(Of en_HorizontalPressureMethod)("HorizontalPipes", en_HorizontalPressureMethod.BeggsBrill))
        Private ReadOnly m_InclinedPipes As SimVarBase(Of en_InclinedPressureMethod) = AddVar(New SimVarBase(Of en_InclinedPressureMethod)("InclinedPipes", en_InclinedPressureMethod.BeggsBrill))
        Private ReadOnly m_VerticalPipes As SimVarBase(Of en_VerticalPressureMethod) = AddVar(New SimVarBase(Of en_VerticalPressureMethod)("VerticalPipes", en_VerticalPressureMethod.BeggsBrill))
        Private ReadOnly m_FrictionFactorMethod As SimVarBase(Of en_FrictionFactorMethod) = AddVar(New SimVarBase(Of en_FrictionFactorMethod)("FrictionFactorMethod", en_FrictionFactorMethod.Round))
        Private ReadOnly m_HoldUpCorrForBBPresDrop As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("HoldUpCorrForBBPresDrop", en_YesNo.No))
        Private ReadOnly m_StaticHeadContribution As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("StaticHeadContribution", en_YesNo.Yes))
        ''' <summary>
        ''' A plain field, not registered through AddVar, so it is not one of the named inputs. Only
        ''' SetEditIsMutipleStatus changes it, and Validate reads it.
        ''' </summary>
        Private m_EditIsMultiple As Boolean

#Region "Dimensions and size"

        ''' <summary>
        ''' The numbers after the default are limits on the value: one lower limit here, and lower
        ''' and upper on Emissivity and DampingFactor. Temperatures use -273.15 as the floor. Length
        ''' cannot go below 0.
        ''' </summary>
        Public ReadOnly Property Length As DoubleSimVar = AddVar(New DoubleSimVar("Length", en_UnitEnum.Length, 100, 0))
        ''' <summary>
        ''' No limit is given, so a negative change (the pipe running downward) is accepted.
        ''' </summary>
        Public ReadOnly Property ElevationChange As DoubleSimVar = AddVar(New DoubleSimVar("ElevationChange", en_UnitEnum.Length, 0))
        ''' <summary>
        ''' 0.0457 is in the small-length unit, i.e. mm as stored internally.
        ''' </summary>
        Public ReadOnly Property Roughness As DoubleSimVar = AddVar(New DoubleSimVar("Roughness", en_UnitEnum.SmallLength, 0.0457, 0))
        Public ReadOnly Property ThermalConductivity As DoubleSimVar = AddVar(New DoubleSimVar("ThermalConductivity", en_UnitEnum.Conductivity, 45, 0))
        Public ReadOnly Property AllowableMinTemperature As DoubleSimVar = AddVar(New DoubleSimVar("AllowableMinTemperature", en_UnitEnum.Temperature, -29, -273.15))
        Public ReadOnly Property AllowableMaxTemperature As DoubleSimVar = AddVar(New DoubleSimVar("AllowableMaxTemperature", en_UnitEnum.Temperature, 200, -273.15))
        ''' <summary>Looked up from the size tables, or typed when the nominal size is "-".</summary>
        Public ReadOnly Property InternalDiameter As DoubleSimVar = AddVar(New DoubleSimVar("InternalDiameter", en_UnitEnum.SmallLength, PipeSizeList.DefaultSize.InternalDiameter.InternalValue, 0))
        ''' <summary>
        ''' Taken from the same default size as the inside diameter, so a new pipe's wall matches
        ''' the schedule chosen in m_Schedule.
        ''' </summary>
        Public ReadOnly Property WallThickness As DoubleSimVar = AddVar(New DoubleSimVar("WallThickness", en_UnitEnum.SmallLength, PipeSizeList.DefaultSize.Thickness.InternalValue, 0))

        ''' <summary>The pipe ends at the flare or in the atmosphere.</summary>
        Public Property Tailpipe As Boolean
            Get
                ' The typed property only forwards to the registered variable. A value set here
                ' and one set by name through the editor are therefore the same state.
                Return m_Tailpipe.Value
            End Get
            Set(value As Boolean)
                m_Tailpipe.Value = value
            End Set
        End Property

        Public Property Material As en_Material
            Get
                Return m_Material.Value
            End Get
            Set(value As en_Material)
                m_Material.Value = value
            End Set
        End Property

        ''' <summary>Yes: the nominal sizes and schedules come from the case's pipe class.</summary>
        Public Property UsePipeClass As en_YesNo
            Get
                Return m_UsePipeClass.Value
            End Get
            Set(value As en_YesNo)
                m_UsePipeClass.Value = value
            End Set
        End Property

        ''' <summary>The sizing calculation may change the size.</summary>
        Public Property Sizeable As en_YesNo
            Get
                Return m_Sizeable.Value
            End Get
            Set(value As en_YesNo)
                m_Sizeable.Value = value
            End Set
        End Property

        ''' <summary>A nominal size of the size tables ("12 inch"), or "-" for a free inside diameter.</summary>
        Public Property NominalDiameter As String
            Get
                Return m_NominalDiameter.Value
            End Get
            Set(value As String)
                m_NominalDiameter.Value = value
            End Set
        End Property

        Public Property Schedule As String
            Get
                Return m_Schedule.Value
            End Get
            Set(value As String)
                m_Schedule.Value = value
            End Set
        End Property

#End Region

#Region "AIV"

        Public Property HasPointoffailure As Boolean
            Get
                Return m_HasPointoffailure.Value
            End Get
            Set(value As Boolean)
                m_HasPointoffailure.Value = value
            End Set
        End Property

        ''' <summary>A branch joins the pipe here; its size is AIVBranchNominalDiameter.</summary>
        Public Property BranchConnection As Boolean
            Get
                Return m_BranchConnection.Value
            End Get
            Set(value As Boolean)
                m_BranchConnection.Value = value
            End Set
        End Property

        Public Property SmallBoreConnection As Boolean
            Get
                Return m_SmallBoreConnection.Value
            End Get
            Set(value As Boolean)
                m_SmallBoreConnection.Value = value
            End Set
        End Property

        Public Property WeldoletConnection As Boolean
            Get
                Return m_WeldoletConnection.Value
            End Get
            Set(value As Boolean)
                m_WeldoletConnection.Value = value
            End Set
        End Property

        Public Property DuplexMaterial As Boolean
            Get
                Return m_DuplexMaterial.Value
            End Get
            Set(value As Boolean)
                m_DuplexMaterial.Value = value
            End Set
        End Property

        ''' <summary>Use CustomAIVAttenuation instead of the standard wall attenuation.</summary>
        Public Property OverrideStdAttenuation As Boolean
            Get
                Return m_OverrideStdAttenuation.Value
            End Get
            Set(value As Boolean)
                m_OverrideStdAttenuation.Value = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as EmptyValue, so until a value is typed there is no custom attenuation to use.
        ''' </summary>
        Public ReadOnly Property CustomAIVAttenuation As DoubleSimVar = AddVar(New DoubleSimVar("CustomAIVAttenuation", en_UnitEnum.Noise, EmptyValue, 0))

        ''' <summary>The nominal size of the branch.</summary>
        Public Property AIVBranchNominalDiameter As String
            Get
                Return m_AIVBranchNominalDiameter.Value
            End Get
            Set(value As String)
                m_AIVBranchNominalDiameter.Value = value
            End Set
        End Property

        ''' <summary>The outside diameter of the branch (inside diameter + 2 walls); -32767 without a branch.</summary>
        Public ReadOnly Property AIVBranchDiameter As DoubleSimVar = AddVar(New DoubleSimVar("AIVBranchDiameter", en_UnitEnum.SmallLength, EmptyValue, 0))

#End Region

#Region "Fittings and losses"

        ''' <summary>
        ''' Unitless with a default of 1 and a floor of 0.
        ''' </summary>
        Public ReadOnly Property LengthMultiplier As DoubleSimVar = AddVar(New DoubleSimVar("LengthMultiplier", en_UnitEnum.None, 1, 0))
        ''' <summary>K = FittingsLossOffset + FittingsLossMultiply * ft; the sums over Fittings when there are any.</summary>
        Public ReadOnly Property FittingsLossOffset As DoubleSimVar = AddVar(New DoubleSimVar("FittingsLossOffset", en_UnitEnum.None, 0, 0))
        ''' <summary>
        ''' Worked example of the formula above: offset 0.5, multiply 30 and ft 0.015 give K = 0.5 +
        ''' 30 × 0.015 = 0.95. With both left at 0, K is 0.
        ''' </summary>
        Public ReadOnly Property FittingsLossMultiply As DoubleSimVar = AddVar(New DoubleSimVar("FittingsLossMultiply", en_UnitEnum.None, 0, 0))
        ''' <summary>
        ''' Clone and CopyFrom both rebuild this list from clones of the fittings rather than
        ''' reusing the source's Fitting objects.
        ''' </summary>
        Public ReadOnly Property Fittings As New List(Of Fitting)

        ''' <summary>A copy with its own copies of the fittings.</summary>
        Public Overrides Function Clone() As Object
            ' The base clone runs first. After it, the list is replaced so that changing the
            ' copy's fittings does not change this pipe's.
            Dim copy = DirectCast(MyBase.Clone(), Pipe)
            ' _Fittings is the backing field of the ReadOnly auto-property, the only way to give
            ' the copy a new list. Each fitting's Clone is handed the new pipe, not this one.
            copy._Fittings = Fittings.Select(Function(f) DirectCast(f.Clone(copy), Fitting)).ToList()
            Return copy
        End Function

        ''' <summary>Also takes copies of source's fittings.</summary>
        Public Overrides Sub CopyFrom(source As UnitOperationBase, Optional keepIdentity As Boolean = True)
            ' The base copy runs before the fittings are touched. source must be a Pipe; any other
            ' UnitOperationBase makes the DirectCast on the next lines throw after the base copy
            ' has already been applied.
            MyBase.CopyFrom(source, keepIdentity)
            ' Existing fittings are dropped, not merged, so afterwards this pipe holds exactly
            ' clones of source's fittings, each handed Me.
            Fittings.Clear()
            Fittings.AddRange(DirectCast(source, Pipe).Fittings.Select(Function(f) DirectCast(f.Clone(Me), Fitting)))
        End Sub

#End Region

#Region "Heat transfer"

        Public Property ExternalMedium As en_ExternalMedium
            Get
                Return m_ExternalMedium.Value
            End Get
            Set(value As en_ExternalMedium)
                m_ExternalMedium.Value = value
            End Set
        End Property

        ''' <summary>The temperature of the medium around the pipe.</summary>
        Public ReadOnly Property Temperature As DoubleSimVar = AddVar(New DoubleSimVar("Temperature", en_UnitEnum.Temperature, 15, -273.15))
        ''' <summary>
        ''' The default is 5 in the velocity unit, with a floor of 0.
        ''' </summary>
        Public ReadOnly Property WindVelocity As DoubleSimVar = AddVar(New DoubleSimVar("WindVelocity", en_UnitEnum.Velocity, 5, 0))

        Public Property HeatTransferEnabled As en_YesNo
            Get
                Return m_HeatTransferEnabled.Value
            End Get
            Set(value As en_YesNo)
                m_HeatTransferEnabled.Value = value
            End Set
        End Property

        Public Property ExternalRadiativeHTC As en_YesNo
            Get
                Return m_ExternalRadiativeHTC.Value
            End Get
            Set(value As en_YesNo)
                m_ExternalRadiativeHTC.Value = value
            End Set
        End Property

        ''' <summary>
        ''' Held between 0 and 1, with 0.9 as the default.
        ''' </summary>
        Public ReadOnly Property Emissivity As DoubleSimVar = AddVar(New DoubleSimVar("Emissivity", en_UnitEnum.None, 0.9, 0, 1))

        Public Property MultipleElementCalculation As en_YesNo
            Get
                Return m_MultipleElementCalculation.Value
            End Get
            Set(value As en_YesNo)
                m_MultipleElementCalculation.Value = value
            End Set
        End Property

        Public Property InsulationName As String
            Get
                Return m_InsulationName.Value
            End Get
            Set(value As String)
                m_InsulationName.Value = value
            End Set
        End Property

        ''' <summary>The insulation thickness.</summary>
        Public ReadOnly Property Thickness As DoubleSimVar = AddVar(New DoubleSimVar("Thickness", en_UnitEnum.SmallLength, 0, 0))
        ''' <summary>
        ''' 0.05 in the conductivity unit, the same unit as the pipe wall's ThermalConductivity
        ''' (default 45).
        ''' </summary>
        Public ReadOnly Property InsulationThermalConductivity As DoubleSimVar = AddVar(New DoubleSimVar("InsulationThermalConductivity", en_UnitEnum.Conductivity, 0.05, 0))
        ''' <summary>A fixed outlet temperature; -32767 = calculated.</summary>
        Public ReadOnly Property OutletTemperatureSpecification As DoubleSimVar = AddVar(New DoubleSimVar("OutletTemperatureSpecification", en_UnitEnum.Temperature, EmptyValue, -273.15))
        ''' <summary>A fixed heat duty; -32767 = calculated.</summary>
        Public ReadOnly Property Duty As DoubleSimVar = AddVar(New DoubleSimVar("Duty", en_UnitEnum.Energy, EmptyValue))

        ''' <summary>
        ''' True when the pressure-drop methods allow no heat transfer: the homogeneous model,
        ''' in any direction, carries no phase split to exchange heat by.
        ''' </summary>
        Public Function ShouldDisableHTX(horizontal As en_HorizontalPressureMethod, vertical As en_VerticalPressureMethod, inclined As en_InclinedPressureMethod) As Boolean
            ' Works on the methods passed in, not on HorizontalPipes, VerticalPipes and
            ' InclinedPipes, so a caller can test any combination before setting it. One
            ' Homogeneous is enough. For example, horizontal BeggsBrill, vertical Homogeneous and
            ' inclined BeggsBrill return True. All three BeggsBrill (the defaults) return False.
            Return horizontal = en_HorizontalPressureMethod.Homogeneous OrElse vertical = en_VerticalPressureMethod.Homogeneous OrElse inclined = en_InclinedPressureMethod.Homogeneous
        End Function

#End Region

#Region "Methods"

        Public Property VLEMethod As en_VLEMethod
            Get
                Return m_VLEMethod.Value
            End Get
            Set(value As en_VLEMethod)
                m_VLEMethod.Value = value
            End Set
        End Property

        Public Property HorizontalPipes As en_HorizontalPressureMethod
            Get
                Return m_HorizontalPipes.Value
            End Get
            Set(value As en_HorizontalPressureMethod)
                m_HorizontalPipes.Value = value
            End Set
        End Property

        Public Property InclinedPipes As en_InclinedPressureMethod
            Get
                Return m_InclinedPipes.Value
            End Get
            Set(value As en_InclinedPressureMethod)
                m_InclinedPipes.Value = value
            End Set
        End Property

        Public Property VerticalPipes As en_VerticalPressureMethod
            Get
                Return m_VerticalPipes.Value
            End Get
            Set(value As en_VerticalPressureMethod)
                m_VerticalPipes.Value = value
            End Set
        End Property

        ''' <summary>The number of calculation elements along the pipe.</summary>
        Public ReadOnly Property Elements As IntegerSimVar = AddVar(New IntegerSimVar("Elements", 1, 1))

        ''' <summary>
        ''' Chooses between the two members of en_FrictionFactorMethod, Round (the default) and
        ''' Chen.
        ''' </summary>
        Public Property FrictionFactorMethod As en_FrictionFactorMethod
            Get
                Return m_FrictionFactorMethod.Value
            End Get
            Set(value As en_FrictionFactorMethod)
                m_FrictionFactorMethod.Value = value
            End Set
        End Property

        Public Property HoldUpCorrForBBPresDrop As en_YesNo
            Get
                Return m_HoldUpCorrForBBPresDrop.Value
            End Get
            Set(value As en_YesNo)
                m_HoldUpCorrForBBPresDrop.Value = value
            End Set
        End Property

        Public Property StaticHeadContribution As en_YesNo
            Get
                Return m_StaticHeadContribution.Value
            End Get
            Set(value As en_YesNo)
                m_StaticHeadContribution.Value = value
            End Set
        End Property

        ''' <summary>
        ''' Held between 0 and 1, with 1 as the default.
        ''' </summary>
        Public ReadOnly Property DampingFactor As DoubleSimVar = AddVar(New DoubleSimVar("DampingFactor", en_UnitEnum.None, 1, 0, 1))

#End Region

        ''' <summary>The pipe's results; all -32767 before a solve.</summary>
        Public ReadOnly Property ResObj As New Result()

        ''' <summary>While on, a multiple edit is validated: "*" (unchanged) values pass.</summary>
        Public Sub SetEditIsMutipleStatus(status As Boolean)
            ' The flag stays as set until this is called again, so every Validate in between uses
            ' the multiple-edit rule. It must be turned off after the edit.
            m_EditIsMultiple = status
        End Sub

        ''' <summary>In a multiple edit, a group holding "*" checks only its changed members' own rules.</summary>
        Public Overrides Function Validate(groupKey As String, values As Object(), index As Integer) As String()
            ' Falls back to the base validation unless all three hold: a multiple edit is on,
            ' groupKey names a coupled group, and at least one value is the string "*". So a
            ' multiple edit in which every member of the group was changed still gets the full
            ' group check.
            If Not m_EditIsMultiple OrElse Not CoupledProperties.ContainsKey(groupKey) OrElse Not values.Contains("*") Then Return MyBase.Validate(groupKey, values, index)
            ' names and values are matched by position. The group must list at least as many names
            ' as values are passed, or names(i) throws.
            Dim names = CoupledProperties(groupKey)
            ' Each "*" yields "" (no error) and each changed value is checked alone by the
            ' per-name overload, so cross-member checks of the group are skipped. For example, if
            ' a group listed NominalDiameter and Schedule with values "*" and "80", the result is
            ' { "", Validate("Schedule", "80", index) }.
            Return values.Select(Function(v, i) If("*".Equals(v), String.Empty, Validate(names(i), v, index))).ToArray()
        End Function

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            ' NameOf(Pipe) gives the text "Pipe" when compiled, so the lookup key follows the
            ' class name if it is renamed.
            Return DisplayNames(NameOf(Pipe))
        End Function

    End Class

End Namespace
