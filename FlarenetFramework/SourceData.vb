Namespace FlarenetFramework

    ''' <summary>
    ''' One source's data in one scenario: the relieving or inlet conditions, the fluid, the rating
    ''' choices, and the results of the last calculation with their problem flags. Editors reach
    ''' the inputs by name as "SrcData.X" on the source.
    ''' </summary>
    Partial Public Class SourceData
        Inherits BaseObject

        ''' <summary>
        ''' Kept as a registered variable, not a plain field, so it is reached by name with the
        ''' other inputs. CopyFrom copies it through CopyValuesFrom, with no line of its own; the
        ''' Ignored property only forwards to its Value.
        ''' </summary>
        Private ReadOnly m_Ignored As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("Ignored", False))

        Public Property Ignored As Boolean
            Get
                Return m_Ignored.Value
            End Get
            Set(value As Boolean)
                m_Ignored.Value = value
            End Set
        End Property

        ''' <summary>
        ''' Not registered with AddVar, so CopyFrom copies it with Composition.CopyFrom and Clone
        ''' gives the copy a cloned one. It is not ReadOnly because Clone must assign the copy's
        ''' field.
        ''' </summary>
        Private m_Composition As New Composition()

        ''' <summary>
        ''' Held internally in kPa, the SI pressure unit of UnitConversion, and empty until typed.
        ''' Calculate copies it to InletPresTotalCalc. DewPoint gives no value while it is empty or
        ''' not above zero, since it divides it by 101.325 kPa inside a logarithm.
        ''' </summary>
        Public ReadOnly Property InletPressure As DoubleSimVar = AddVar(New DoubleSimVar("InletPressure", en_UnitEnum.Pressure, EmptyValue, 0))
        Private ReadOnly m_UserSpecifiedRelievingPressure As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("UserSpecifiedRelievingPressure", False))
        Private ReadOnly m_Contingency As SimVarBase(Of en_Contingency) = AddVar(New SimVarBase(Of en_Contingency)("Contingency", en_Contingency.Operating))
        ''' <summary>
        ''' Its meaning follows InletTempSpecType. With Actual it is the inlet temperature in C.
        ''' With Superheat it is degrees above the estimated dew point, so 10 with a dew point of 45
        ''' C gives 55 C in CurrentInletTemperature.
        ''' </summary>
        Public ReadOnly Property InletTemperature As DoubleSimVar = AddVar(New DoubleSimVar("InletTemperature", en_UnitEnum.Temperature, EmptyValue))
        Public ReadOnly Property InletTempSpecType As SimVarBase(Of en_InletTempSpec) = AddVar(New SimVarBase(Of en_InletTempSpec)("InletTempSpecType", en_InletTempSpec.Actual))
        Public ReadOnly Property OutletTemperature As DoubleSimVar = AddVar(New DoubleSimVar("OutletTemperature", en_UnitEnum.Temperature, EmptyValue))
        ''' <summary>
        ''' Starts at 0, not empty, so Calculate gives a molar flow of 0 rather than no value when
        ''' nothing is typed. With a mol wt of 20, 1000 kg/h gives 50 kgmole/h. Typed values are
        ''' tested against RatedFlow by CheckMassFlow.
        ''' </summary>
        Public ReadOnly Property MassFlow As DoubleSimVar = AddVar(New DoubleSimVar("MassFlow", en_UnitEnum.MassFlow, 0, 0) With {.Check = AddressOf CheckMassFlow})
        ''' <summary>
        ''' Starts empty. While it stays empty, CheckMassFlow accepts any mass flow, but
        ''' CheckRatedFlow still compares every typed rated flow with the stored mass flow.
        ''' </summary>
        Public ReadOnly Property RatedFlow As DoubleSimVar = AddVar(New DoubleSimVar("RatedFlow", en_UnitEnum.MassFlow, EmptyValue, 0) With {.Check = AddressOf CheckRatedFlow})
        Public ReadOnly Property UserSpecifiedRatedFlow As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("UserSpecifiedRatedFlow", False))
        Public ReadOnly Property AllowableBackpressure As DoubleSimVar = AddVar(New DoubleSimVar("AllowableBackpressure", en_UnitEnum.Pressure, EmptyValue, 0))
        Public ReadOnly Property UserSpecifiedBackpressure As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("UserSpecifiedBackpressure", False))
        Public ReadOnly Property BackPressure As DoubleSimVar = AddVar(New DoubleSimVar("BackPressure", en_UnitEnum.Pressure, EmptyValue, 0))
        Private ReadOnly m_RatingPhase As SimVarBase(Of en_PSVPhase) = AddVar(New SimVarBase(Of en_PSVPhase)("RatingPhase", en_PSVPhase.Vapour))
        Public ReadOnly Property SizingMethod As SimVarBase(Of en_PSVRatingMethod) = AddVar(New SimVarBase(Of en_PSVRatingMethod)("SizingMethod", en_PSVRatingMethod.API520Vapour))
        ''' <summary>
        ''' Its unit is None, so the LiquidCd property reads and writes InternalValue directly, with
        ''' no unit conversion.
        ''' </summary>
        Private ReadOnly m_LiquidCd As DoubleSimVar = AddVar(New DoubleSimVar("LiquidCd", en_UnitEnum.None, 0.65, 0, 1))
        Public ReadOnly Property CpCv As DoubleSimVar = AddVar(New DoubleSimVar("CpCv", en_UnitEnum.None, 1.4, 1))
        Public ReadOnly Property Compressibility As DoubleSimVar = AddVar(New DoubleSimVar("Compressibility", en_UnitEnum.None, 1, 0))
        Public ReadOnly Property VapourFraction As DoubleSimVar = AddVar(New DoubleSimVar("VapourFraction", en_UnitEnum.None, EmptyValue, 0, 1))
        Public ReadOnly Property VapourMolWt As DoubleSimVar = AddVar(New DoubleSimVar("VapourMolWt", en_UnitEnum.None, EmptyValue, 0))

        ''' <summary>The results, blanked by ClearResults.</summary>
        Private Shared ReadOnly ResultNames As String() = {"MolarFlow", "StaticPresDropForSummary", "TotalPresDropForSummary", "StaticPresDrop",
            "NonRecoverablePresDrop", "InletPresTotalCalc", "Tempincalc", "InletVelocity", "PresCalc", "PresTotalCalc", "TempCalc", "VelCalc",
            "MachNo", "RhoV2Calc", "SPLCalc"}

        ''' <summary>
        ''' Each result from here to SPLCalc is named exactly as in ResultNames. ClearResults finds
        ''' them through PropertyByName and casts each to DoubleSimVar, so every ResultNames entry
        ''' must name one of these DoubleSimVar results.
        ''' </summary>
        Public ReadOnly Property MolarFlow As DoubleSimVar = AddVar(New DoubleSimVar("MolarFlow", en_UnitEnum.MolarFlow, EmptyValue))
        Public ReadOnly Property StaticPresDropForSummary As DoubleSimVar = AddVar(New DoubleSimVar("StaticPresDropForSummary", en_UnitEnum.DeltaPressure, EmptyValue))
        Public ReadOnly Property TotalPresDropForSummary As DoubleSimVar = AddVar(New DoubleSimVar("TotalPresDropForSummary", en_UnitEnum.DeltaPressure, EmptyValue))
        Public ReadOnly Property StaticPresDrop As DoubleSimVar = AddVar(New DoubleSimVar("StaticPresDrop", en_UnitEnum.DeltaPressure, EmptyValue))
        Public ReadOnly Property NonRecoverablePresDrop As DoubleSimVar = AddVar(New DoubleSimVar("NonRecoverablePresDrop", en_UnitEnum.DeltaPressure, EmptyValue))
        Public ReadOnly Property InletPresTotalCalc As DoubleSimVar = AddVar(New DoubleSimVar("InletPresTotalCalc", en_UnitEnum.Pressure, EmptyValue))
        Public ReadOnly Property Tempincalc As DoubleSimVar = AddVar(New DoubleSimVar("Tempincalc", en_UnitEnum.Temperature, EmptyValue))
        Public ReadOnly Property InletVelocity As DoubleSimVar = AddVar(New DoubleSimVar("InletVelocity", en_UnitEnum.Velocity, EmptyValue))
        Public ReadOnly Property PresCalc As DoubleSimVar = AddVar(New DoubleSimVar("PresCalc", en_UnitEnum.Pressure, EmptyValue))
        Public ReadOnly Property PresTotalCalc As DoubleSimVar = AddVar(New DoubleSimVar("PresTotalCalc", en_UnitEnum.Pressure, EmptyValue))
        Public ReadOnly Property TempCalc As DoubleSimVar = AddVar(New DoubleSimVar("TempCalc", en_UnitEnum.Temperature, EmptyValue))
        Public ReadOnly Property VelCalc As DoubleSimVar = AddVar(New DoubleSimVar("VelCalc", en_UnitEnum.Velocity, EmptyValue))
        Public ReadOnly Property MachNo As DoubleSimVar = AddVar(New DoubleSimVar("MachNo", en_UnitEnum.None, EmptyValue))
        Public ReadOnly Property RhoV2Calc As DoubleSimVar = AddVar(New DoubleSimVar("RhoV2Calc", en_UnitEnum.RVS, EmptyValue))
        Public ReadOnly Property SPLCalc As DoubleSimVar = AddVar(New DoubleSimVar("SPLCalc", en_UnitEnum.Noise, EmptyValue))

        ''' <summary>
        ''' The problem flags are plain properties, not registered variables. CopyFrom copies each
        ''' one by hand and ClearResults lowers each one by hand, so a new flag needs a line in
        ''' both.
        ''' </summary>
        Public Property HasProblemDp As Boolean
        Public Property HasProblemPres As Boolean
        Public Property HasProblemTemp As Boolean
        Public Property HasProblemVel As Boolean
        Public Property HasProblemMach As Boolean
        Public Property HasProblemChoke As Boolean
        Public Property HasProblemRhoV2 As Boolean

        ''' <summary>The name of the scenario the data belongs to.</summary>
        Public Property ScenarioName As String = String.Empty

        ''' <summary>
        ''' Always the instance held in m_Composition. CopyFrom copies into that instance rather
        ''' than replacing it, so a caller keeping this reference sees the copied composition.
        ''' </summary>
        Public ReadOnly Property Composition As Composition
            Get
                Return m_Composition
            End Get
        End Property

        ''' <summary>The relieving pressure is typed in rather than worked out from the MAWP.</summary>
        Public Property UserSpecifiedRelievingPressure As Boolean
            Get
                Return m_UserSpecifiedRelievingPressure.Value
            End Get
            Set(value As Boolean)
                m_UserSpecifiedRelievingPressure.Value = value
            End Set
        End Property

        Public Property Contingency As en_Contingency
            Get
                Return m_Contingency.Value
            End Get
            Set(value As en_Contingency)
                m_Contingency.Value = value
            End Set
        End Property

        Public Property RatingPhase As en_PSVPhase
            Get
                Return m_RatingPhase.Value
            End Get
            Set(value As en_PSVPhase)
                m_RatingPhase.Value = value
            End Set
        End Property

        ''' <summary>The liquid discharge coefficient.</summary>
        Public Property LiquidCd As Double
            Get
                Return m_LiquidCd.InternalValue
            End Get
            Set(value As Double)
                m_LiquidCd.InternalValue = value
            End Set
        End Property

        ''' <summary>The composition's mol wt; on the mol-wt basis, setting it fits the composition to it (in its fluid type).</summary>
        Public Property MolWt As Double
            Get
                Return m_Composition.MolWt
            End Get
            Set(value As Double)
                ' On any basis other than MolecularWeight the assignment is ignored, so reading
                ' MolWt back may not give the value just set.
                If m_Composition.Basis.Value = en_Basis.MolecularWeight Then m_Composition.CompositionFromMolWt(value, m_Composition.FluidType, False, True)
            End Set
        End Property

        ''' <summary>Takes all of other's values and composition; the scenario name stays.</summary>
        Public Sub CopyFrom(other As SourceData)
            ' Copying onto itself returns at once.
            If other Is Me Then Return
            ' Copies the registered variables. The composition and the problem flags are not among
            ' them and follow by hand.
            CopyValuesFrom(other)
            m_Composition.CopyFrom(other.Composition)
            HasProblemDp = other.HasProblemDp
            HasProblemPres = other.HasProblemPres
            HasProblemTemp = other.HasProblemTemp
            HasProblemVel = other.HasProblemVel
            HasProblemMach = other.HasProblemMach
            HasProblemChoke = other.HasProblemChoke
            HasProblemRhoV2 = other.HasProblemRhoV2
        End Sub

        ''' <summary>A copy with its own values and composition.</summary>
        Public Overrides Function Clone() As Object
            Dim copy = DirectCast(MyBase.Clone(), SourceData)
            ' Puts a cloned composition in place of whatever MyBase.Clone left in m_Composition,
            ' so the copy and this object edit different compositions.
            copy.m_Composition = DirectCast(m_Composition.Clone(), Composition)
            Return copy
        End Function

        ''' <summary>Blanks the results and lowers the problem flags.</summary>
        Public Sub ClearResults()
            ' Results go to EmptyValue, not 0, so a cleared result reads as no value rather than
            ' as a computed zero.
            For Each name In ResultNames
                DirectCast(PropertyByName(name), DoubleSimVar).InternalValue = EmptyValue
            Next
            HasProblemDp = False
            HasProblemPres = False
            HasProblemTemp = False
            HasProblemVel = False
            HasProblemMach = False
            HasProblemChoke = False
            HasProblemRhoV2 = False
        End Sub

        ''' <summary>A typed mass flow must not exceed the rated flow, when one is set (display units).</summary>
        Private Shared Function CheckMassFlow(owner As BaseObject, value As Object) As String
            Dim data = DirectCast(owner, SourceData)
            ' The typed value is compared only when RatedFlow holds a value. Both stored flows are
            ' passed as Value, the display units the typed text is in.
            Return FlowMessage(value, data.RatedFlow.InternalValue <> EmptyValue, data.MassFlow.Value, data.RatedFlow.Value, True)
        End Function

        ''' <summary>A typed rated flow must not be below the mass flow (display units).</summary>
        Private Shared Function CheckRatedFlow(owner As BaseObject, value As Object) As String
            Dim data = DirectCast(owner, SourceData)
            ' Always compares, so a typed rated flow below the stored mass flow gets the message
            ' even when no rated flow was set before.
            Return FlowMessage(value, True, data.MassFlow.Value, data.RatedFlow.Value, False)
        End Function

        ''' <summary>The violation when the typed value (mass or rated flow) and the other stored one clash; "" for no number.</summary>
        Private Shared Function FlowMessage(value As Object, compare As Boolean, mass As Double, rated As Double, isMass As Boolean) As String
            Dim number As Double
            ' With compare False, or text that is not a number, no message is given.
            If Not compare OrElse Not Double.TryParse(Convert.ToString(value), number) Then Return String.Empty
            ' The typed number replaces the value being edited and the other flow stays as stored.
            ' With a stored rated flow of 500, a typed mass flow of 600 gives 600 > 500 and the
            ' violation. A typed 500 passes, since equal flows are allowed.
            If isMass Then mass = number Else rated = number
            Return If(mass > rated, FnetResources.ResourcesMessage.Message_RatedFlow_Violation, String.Empty)
        End Function

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            ' Keyed by the class name. NameOf keeps the key in step with the class name if the
            ' class is renamed.
            Return DisplayNames(NameOf(SourceData))
        End Function

    End Class

    ''' <summary>The relief case: the allowed overpressure depends on it.</summary>
    Public Enum en_Contingency
        ''' <summary>
        ''' Operating is the default of the Contingency variable.
        ''' </summary>
        Operating = 0
        Fire = 1
    End Enum

    ''' <summary>The inlet temperature is given as such, or as degrees above the dew point.</summary>
    Public Enum en_InletTempSpec
        ''' <summary>
        ''' Actual is the default of InletTempSpecType. Only Superheat makes CurrentInletTemperature
        ''' add the dew point.
        ''' </summary>
        Actual
        Superheat
    End Enum

End Namespace
