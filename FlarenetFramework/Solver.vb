Namespace FlarenetFramework

    ''' <summary>
    ''' The case's calculation options: rated flow, thermodynamics, default relief-valve rating
    ''' methods, default design temperatures, AIV screening, and the dynamic solver's options.
    ''' The edit boxes reach the options by name.
    ''' </summary>
    Public Class Solver
        Inherits BaseObject

        ''' <summary>How a source's outlet temperature is found with the VLE method.</summary>
        Public Enum en_OutletTempVLE
            ''' <summary>
            ''' Neither this enum nor en_OutletTempEnthalpy gives explicit values, so Isothermal is
            ''' 0 and Isenthalpic is 1.
            ''' </summary>
            Isothermal
            Isenthalpic
        End Enum

        ''' <summary>How a source's outlet temperature is found with the enthalpy method.</summary>
        Public Enum en_OutletTempEnthalpy
            Isothermal
            Isenthalpic
        End Enum

        ''' <summary>Vapour-liquid equilibrium method; 0 is ideal gas.</summary>
        Public Enum en_OptionsVLE
            ''' <summary>
            ''' Only IdealGas is numbered. The members after it count on from it, so PengRobinson is
            ''' 1, SoaveRedlichKwong is 2 and VapourPressure is 3.
            ''' </summary>
            IdealGas = 0
            PengRobinson
            SoaveRedlichKwong
            VapourPressure
        End Enum

        ''' <summary>
        ''' The enthalpy methods use the same numbering as en_OptionsVLE: IdealGas 0, PengRobinson
        ''' 1, SoaveRedlichKwong 2 and LeeKesler 3.
        ''' </summary>
        Public Enum en_OptionsEnthalpy
            IdealGas = 0
            PengRobinson
            SoaveRedlichKwong
            LeeKesler
        End Enum

        ''' <summary>
        ''' Each option is registered through AddVar under the name of the public property that
        ''' wraps it, and the edit boxes find options by that name. Renaming a property or its var
        ''' string alone therefore separates them.
        ''' </summary>
        Private ReadOnly m_CalculateRatedFlowTailPipes As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("CalculateRatedFlowTailPipes", False))
        Private ReadOnly m_CalculateRatedFlowNodes As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("CalculateRatedFlowNodes", False))
        ''' <summary>
        ''' The default is PengRobinson, not the 0 value IdealGas. A new case therefore starts on an
        ''' equation of state.
        ''' </summary>
        Private ReadOnly m_VLE As SimVarBase(Of en_OptionsVLE) = AddVar(New SimVarBase(Of en_OptionsVLE)("VaporLiquidEquilibriumOption", en_OptionsVLE.PengRobinson))
        Private ReadOnly m_Enthalpy As SimVarBase(Of en_OptionsEnthalpy) = AddVar(New SimVarBase(Of en_OptionsEnthalpy)("EnthalpyOption", en_OptionsEnthalpy.PengRobinson))
        Private ReadOnly m_OutletTempVLE As SimVarBase(Of en_OutletTempVLE) = AddVar(New SimVarBase(Of en_OutletTempVLE)("SourceOutletTemperatureDeterminationVLE", en_OutletTempVLE.Isenthalpic))
        ''' <summary>
        ''' The var name ends in HTRH, like its public property
        ''' SourceOutletTemperatureDeterminationHTRH, not like the enum. Any lookup by name must use
        ''' that spelling.
        ''' </summary>
        Private ReadOnly m_OutletTempEnthalpy As SimVarBase(Of en_OutletTempEnthalpy) = AddVar(New SimVarBase(Of en_OutletTempEnthalpy)("SourceOutletTemperatureDeterminationHTRH", en_OutletTempEnthalpy.Isenthalpic))
        Private ReadOnly m_UsePipeRoughness As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("UsePipeRoughnessForFitting", en_YesNo.Yes))
        Private ReadOnly m_AIVScreening As SimVarBase(Of en_AIVScreeningSelection) = AddVar(New SimVarBase(Of en_AIVScreeningSelection)("AIVScreeningSelection", en_AIVScreeningSelection.FixedAPI))
        Private ReadOnly m_AIVMixedPhase As SimVarBase(Of en_AIVMixedPhaseOption) = AddVar(New SimVarBase(Of en_AIVMixedPhaseOption)("AIVMixedPhaseOption", en_AIVMixedPhaseOption.ReportOutletToSource))
        Private ReadOnly m_SolverEngine As SimVarBase(Of en_SolverOption) = AddVar(New SimVarBase(Of en_SolverOption)("SolverEngine", en_SolverOption.eSteadyState))

        ''' <summary>The default rating methods: each offers its list of methods and holds the chosen one.</summary>
        Public ReadOnly Property DefaultLiquidMethods As RatingMethodVar = AddVar(New RatingMethodVar("DefaultLiquidMethods", en_PSVRatingMethod.API520Liquid, en_PSVRatingMethod.SystemDesigner))
        ''' <summary>
        ''' Sizing.DefaultMethods returns this list for the TwoPhase phase. UpdateRelievingPhase
        ''' gives TwoPhase when the vapour fraction is strictly between 0 and 1.
        ''' </summary>
        Public ReadOnly Property DefaultFlashingMethods As RatingMethodVar = AddVar(New RatingMethodVar("DefaultFlashingMethods", en_PSVRatingMethod.Omega, en_PSVRatingMethod.SystemDesigner, en_PSVRatingMethod.API520Liquid))
        ''' <summary>
        ''' This is a plain SimVarBase, not a RatingMethodVar, so it holds one method and offers no
        ''' list. DefaultMethods never returns it.
        ''' </summary>
        Public ReadOnly Property DefaultTwoPhaseTransitionMethods As SimVarBase(Of en_PSVRatingMethod) = AddVar(New SimVarBase(Of en_PSVRatingMethod)("DefaultTwoPhaseTransitionMethods", en_PSVRatingMethod.Omega))
        ''' <summary>
        ''' A steam phase put into its System Designer form comes back from BasePhase as Vapour.
        ''' From then on it draws on DefaultVaporMethods, not this list.
        ''' </summary>
        Public ReadOnly Property DefaultSteamMethods As RatingMethodVar = AddVar(New RatingMethodVar("DefaultSteamMethods", en_PSVRatingMethod.API520Steam, en_PSVRatingMethod.SystemDesigner))
        ''' <summary>
        ''' This is the Case Else branch of DefaultMethods. Any phase that is not Liquid, TwoPhase
        ''' or Steam is rated from this list, including one with no vapour fraction given.
        ''' </summary>
        Public ReadOnly Property DefaultVaporMethods As RatingMethodVar = AddVar(New RatingMethodVar("DefaultVaporMethods", en_PSVRatingMethod.API520Vapour, en_PSVRatingMethod.SystemDesigner))
        Public ReadOnly Property DefaultSteamVaporFractionLimit As DoubleSimVar = AddVar(New DoubleSimVar("DefaultSteamVaporFractionLimit", en_UnitEnum.None, 0.9, 0, 1))
        ''' <summary>
        ''' The lower limit must stay strictly below the upper limit by the coupled rule added in
        ''' the constructor. The defaults of 0.9 and 1 pass; setting both to 1 raises the rule's
        ''' message.
        ''' </summary>
        Public ReadOnly Property DefaultVaporFractionLowerLimit As DoubleSimVar = AddVar(New DoubleSimVar("DefaultVaporFractionLowerLimit", en_UnitEnum.None, 0.9, 0, 1))
        Public ReadOnly Property DefaultVaporFractionUpperLimit As DoubleSimVar = AddVar(New DoubleSimVar("DefaultVaporFractionUpperLimit", en_UnitEnum.None, 1, 0, 1))

        ''' <summary>Default design temperatures: carbon steel (vapour index) and stainless steel (liquid index).</summary>
        Public ReadOnly Property CpDefaultMinTemperature As DoubleSimVar = AddVar(New DoubleSimVar("CpDefaultMinTemperature", en_UnitEnum.Temperature, -29))
        Public ReadOnly Property CpDefaultMaxTemperature As DoubleSimVar = AddVar(New DoubleSimVar("CpDefaultMaxTemperature", en_UnitEnum.Temperature, 427))
        Public ReadOnly Property SsDefaultMinTemperature As DoubleSimVar = AddVar(New DoubleSimVar("SsDefaultMinTemperature", en_UnitEnum.Temperature, -196))
        Public ReadOnly Property SsDefaultMaxTemperature As DoubleSimVar = AddVar(New DoubleSimVar("SsDefaultMaxTemperature", en_UnitEnum.Temperature, 816))

        ''' <summary>
        ''' AIV calculation is off by default, so a new case does no AIV work until this is set.
        ''' </summary>
        Public ReadOnly Property AIVCalculate As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("AIVCalculate", False))
        ''' <summary>The share of the rated flow AIV is screened at, %.</summary>
        Public ReadOnly Property AIVFlowBasis As DoubleSimVar = AddVar(New DoubleSimVar("AIVFlowBasis", en_UnitEnum.None, 100, 0))
        Public ReadOnly Property PsvGasFlowRateLimit As DoubleSimVar = AddVar(New DoubleSimVar("PsvGasFlowRateLimit", en_UnitEnum.None, 0, 0))
        ''' <summary>
        ''' The default is 10 %, held between 0 and 100.
        ''' </summary>
        Public ReadOnly Property PsvGasFlowRatePercentageLimit As DoubleSimVar = AddVar(New DoubleSimVar("PsvGasFlowRatePercentageLimit", en_UnitEnum.None, 10, 0, 100))
        ''' <summary>
        ''' Sizing's vapour density multiplies pressure by 1000 with R = 8314.46 J/(kmol·K), which
        ''' treats internal pressure as kPa. In that unit the default 101.325 is one standard
        ''' atmosphere.
        ''' </summary>
        Public ReadOnly Property AtmosphericPressure As DoubleSimVar = AddVar(New DoubleSimVar("AtmosphericPressure", en_UnitEnum.Pressure, 101.325, 0))

        ''' <summary>The user's AIV curve (D/t against sound power level).</summary>
        Public ReadOnly Property CustomAIVCurve As New AIVCurve()
        ''' <summary>
        ''' Set only in the constructor. Solver.ResetDynamics works on its integrator time and its
        ''' data loggers.
        ''' </summary>
        Public ReadOnly Property Dynamic As DynamicSolver

        ''' <summary>
        ''' Friend, so only this assembly creates a Solver. The dynamic solver is built from the
        ''' same component list the case is given.
        ''' </summary>
        Friend Sub New(components As ComponentList)
            Dynamic = New DynamicSolver(components)
            ' The rule reads the two named vars in the order listed and gives OrderedRule's
            ' message when the lower limit is not below the upper.
            AddCoupledRule("DefaultVaporFractionLimits", {"DefaultVaporFractionLowerLimit", "DefaultVaporFractionUpperLimit"}, OrderedRule("The lower vapour fraction limit must be below the upper limit."))
        End Sub

        Public Property CalculateRatedFlowTailPipes As Boolean
            Get
                Return m_CalculateRatedFlowTailPipes.Value
            End Get
            Set(value As Boolean)
                m_CalculateRatedFlowTailPipes.Value = value
            End Set
        End Property

        Public Property CalculateRatedFlowNodes As Boolean
            Get
                Return m_CalculateRatedFlowNodes.Value
            End Get
            Set(value As Boolean)
                m_CalculateRatedFlowNodes.Value = value
            End Set
        End Property

        ''' <summary>Rated flow is calculated for tail pipes.</summary>
        Public ReadOnly Property RatedFlowTailPipe As Boolean
            Get
                ' This reads the same stored value as CalculateRatedFlowTailPipes, so the two
                ' properties cannot differ.
                Return CalculateRatedFlowTailPipes
            End Get
        End Property

        Public Property VaporLiquidEquilibriumOption As en_OptionsVLE
            Get
                Return m_VLE.Value
            End Get
            Set(value As en_OptionsVLE)
                m_VLE.Value = value
            End Set
        End Property

        Public Property EnthalpyOption As en_OptionsEnthalpy
            Get
                Return m_Enthalpy.Value
            End Get
            Set(value As en_OptionsEnthalpy)
                m_Enthalpy.Value = value
            End Set
        End Property

        Public Property SourceOutletTemperatureDeterminationVLE As en_OutletTempVLE
            Get
                Return m_OutletTempVLE.Value
            End Get
            Set(value As en_OutletTempVLE)
                m_OutletTempVLE.Value = value
            End Set
        End Property

        Public Property SourceOutletTemperatureDeterminationHTRH As en_OutletTempEnthalpy
            Get
                Return m_OutletTempEnthalpy.Value
            End Get
            Set(value As en_OutletTempEnthalpy)
                m_OutletTempEnthalpy.Value = value
            End Set
        End Property

        ''' <summary>
        ''' A read-only alias for SourceOutletTemperatureDeterminationVLE. EnthalpySourceOutletTemp
        ''' below is the same kind of alias for the enthalpy option.
        ''' </summary>
        Public ReadOnly Property VleSourceOutletTemp As en_OutletTempVLE
            Get
                Return SourceOutletTemperatureDeterminationVLE
            End Get
        End Property

        Public ReadOnly Property EnthalpySourceOutletTemp As en_OutletTempEnthalpy
            Get
                Return SourceOutletTemperatureDeterminationHTRH
            End Get
        End Property

        ''' <summary>
        ''' Yes by default, stored as en_YesNo rather than Boolean.
        ''' </summary>
        Public Property UsePipeRoughnessForFitting As en_YesNo
            Get
                Return m_UsePipeRoughness.Value
            End Get
            Set(value As en_YesNo)
                m_UsePipeRoughness.Value = value
            End Set
        End Property

        Public Property AIVScreeningSelection As en_AIVScreeningSelection
            Get
                Return m_AIVScreening.Value
            End Get
            Set(value As en_AIVScreeningSelection)
                m_AIVScreening.Value = value
            End Set
        End Property

        Public Property AIVMixedPhaseOption As en_AIVMixedPhaseOption
            Get
                Return m_AIVMixedPhase.Value
            End Get
            Set(value As en_AIVMixedPhaseOption)
                m_AIVMixedPhase.Value = value
            End Set
        End Property

        Public Property SolverEngine As en_SolverOption
            Get
                Return m_SolverEngine.Value
            End Get
            Set(value As en_SolverOption)
                m_SolverEngine.Value = value
            End Set
        End Property

        ''' <summary>The default minimum design temperature: carbon steel for F00_Vapor, stainless steel for F01_Liquid.</summary>
        Public ReadOnly Property MinTemp(phase As en_Phase) As DoubleSimVar
            Get
                ' Only F00_Vapor selects carbon steel; every other phase value falls to stainless
                ' steel. F00_Vapor therefore gets -29 and 427, and anything else gets -196 and
                ' 816.
                Return If(phase = en_Phase.F00_Vapor, CpDefaultMinTemperature, SsDefaultMinTemperature)
            End Get
        End Property

        Public ReadOnly Property MaxTemp(phase As en_Phase) As DoubleSimVar
            Get
                Return If(phase = en_Phase.F00_Vapor, CpDefaultMaxTemperature, SsDefaultMaxTemperature)
            End Get
        End Property

        ''' <summary>The case's messages: level (2 = warning), category and text, in the order given.</summary>
        Public ReadOnly Property Messages As New List(Of Tuple(Of Integer, String, String))

        ''' <summary>
        ''' Messages are appended with no check, so the same message added twice appears twice.
        ''' </summary>
        Public Sub AddMessage(level As Integer, category As String, text As String)
            Messages.Add(Tuple.Create(level, category, text))
        End Sub

        ''' <summary>A coupled rule: the first of two numbers must be below the second.</summary>
        Friend Shared Function OrderedRule(message As String) As Func(Of Object(), String())
            ' v holds the coupled values in rule order. If either is not numeric, for example
            ' empty, the rule passes with two empty strings. One string is returned for each
            ' value.
            Return Function(v)
                       ' Equal values also fail, since the test is >=. For v = {1, 0.9}, 1 >= 0.9
                       ' is true and the message is returned for both values.
                       If IsNumeric(v(0)) AndAlso IsNumeric(v(1)) AndAlso CDbl(v(0)) >= CDbl(v(1)) Then Return {message, message}
                       Return {"", ""}
                   End Function
        End Function

    End Class

    ''' <summary>
    ''' A chosen default rating method and the methods offered for it; it converts to the list
    ''' of offered methods.
    ''' </summary>
    Public Class RatingMethodVar
        Inherits SimVarBase(Of en_PSVRatingMethod)

        ''' <summary>
        ''' At least one method must be passed, because methods(0) becomes the starting chosen
        ''' value. An empty ParamArray throws before Methods is set.
        ''' </summary>
        Public Sub New(propertyName As String, ParamArray methods As en_PSVRatingMethod())
            MyBase.New(propertyName, methods(0))
            ' ToList copies the ParamArray, so a caller's array is not shared with this var.
            Me.Methods = methods.ToList()
        End Sub

        ''' <summary>
        ''' The property is read-only, but the list it returns is mutable. Adding or removing
        ''' entries changes what GetValidSizingMethods offers and what ValidateSizingMethodSelection
        ''' accepts.
        ''' </summary>
        Public ReadOnly Property Methods As List(Of en_PSVRatingMethod)

        ''' <summary>
        ''' The conversion hands back the Methods list itself, not a copy, so changes through it
        ''' reach this var.
        ''' </summary>
        Public Shared Widening Operator CType(var As RatingMethodVar) As List(Of en_PSVRatingMethod)
            Return var.Methods
        End Operator

    End Class

    ''' <summary>The user's AIV screening curve.</summary>
    Public Class AIVCurve
        ''' <summary>
        ''' Points starts empty, and the points are kept in the order they are added.
        ''' </summary>
        Public ReadOnly Property Points As IList(Of AIVCurvePt) = New List(Of AIVCurvePt)
    End Class

    ''' <summary>One point of the AIV curve: pipe D/t and the sound power level (dB) allowed there.</summary>
    Public Class AIVCurvePt
        Inherits BaseObject

        ''' <summary>
        ''' D/t carries no unit; the sound power level uses the Noise unit.
        ''' </summary>
        Public ReadOnly Property DiaOverThickness As DoubleSimVar = AddVar(New DoubleSimVar("DiaOverThickness", en_UnitEnum.None, 0))
        Public ReadOnly Property SoundPowerLevel As DoubleSimVar = AddVar(New DoubleSimVar("SoundPowerLevel", en_UnitEnum.Noise, 0))

        ''' <summary>
        ''' The values are written to InternalValue directly, so they are taken as already in
        ''' internal units.
        ''' </summary>
        Public Sub New(diaOverThickness As Double, soundPowerLevel As Double)
            Me.DiaOverThickness.InternalValue = diaOverThickness
            Me.SoundPowerLevel.InternalValue = soundPowerLevel
        End Sub

    End Class

End Namespace
