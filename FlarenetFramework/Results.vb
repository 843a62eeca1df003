Namespace FlarenetFramework

    ''' <summary>
    ''' The results of one pipe or flare tip as the solver leaves them: plain values, -32767 where
    ''' none. Per-end values and problem flags are indexed 0 = upstream end, 1 = downstream end.
    ''' </summary>
    Public Class Result
        Inherits BaseObject

        ''' <summary>
        ''' Every scalar result starts at EmptyValue and is registered by AddVar. PropertyByName
        ''' then finds it by this name string and its unit type; a reader looking it up by name must
        ''' use exactly this string.
        ''' </summary>
        Private ReadOnly m_dP As DoubleSimVar = AddVar(New DoubleSimVar("dP", en_UnitEnum.DeltaPressure, EmptyValue))
        Private ReadOnly m_TotalPresDrop As DoubleSimVar = AddVar(New DoubleSimVar("TotalPresDrop", en_UnitEnum.DeltaPressure, EmptyValue))
        ''' <summary>
        ''' Noise has the same Noise unit type as the per-end SPL variables, so both are shown in
        ''' one unit.
        ''' </summary>
        Private ReadOnly m_Noise As DoubleSimVar = AddVar(New DoubleSimVar("Noise", en_UnitEnum.Noise, EmptyValue))
        ''' <summary>
        ''' FrictionFactor, Reynolds and MolWt are created with en_UnitEnum.None instead of a
        ''' physical unit type.
        ''' </summary>
        Private ReadOnly m_FrictionFactor As DoubleSimVar = AddVar(New DoubleSimVar("FrictionFactor", en_UnitEnum.None, EmptyValue))
        Private ReadOnly m_Reynolds As DoubleSimVar = AddVar(New DoubleSimVar("Reynolds", en_UnitEnum.None, EmptyValue))
        ''' <summary>
        ''' The equivalent length carries the Length unit type, like other lengths, so it converts
        ''' with the display unit set.
        ''' </summary>
        Private ReadOnly m_EquivlengthForPipeSummary As DoubleSimVar = AddVar(New DoubleSimVar("EquivlengthForPipeSummary", en_UnitEnum.Length, EmptyValue))
        Private ReadOnly m_Duty As DoubleSimVar = AddVar(New DoubleSimVar("Duty", en_UnitEnum.Energy, EmptyValue))
        Private ReadOnly m_WallTemperature As DoubleSimVar = AddVar(New DoubleSimVar("WallTemperature", en_UnitEnum.Temperature, EmptyValue))
        Private ReadOnly m_ExtTemperature As DoubleSimVar = AddVar(New DoubleSimVar("ExtTemperature", en_UnitEnum.Temperature, EmptyValue))
        Private ReadOnly m_HtcOverall As DoubleSimVar = AddVar(New DoubleSimVar("HtcOverall", en_UnitEnum.HeatTransferCoefficient, EmptyValue))
        Private ReadOnly m_HtcConvExternal As DoubleSimVar = AddVar(New DoubleSimVar("HtcConvExternal", en_UnitEnum.HeatTransferCoefficient, EmptyValue))
        Private ReadOnly m_HtcRadExt As DoubleSimVar = AddVar(New DoubleSimVar("HtcRadExt", en_UnitEnum.HeatTransferCoefficient, EmptyValue))
        Private ReadOnly m_HtcInternal As DoubleSimVar = AddVar(New DoubleSimVar("HtcInternal", en_UnitEnum.HeatTransferCoefficient, EmptyValue))
        ''' <summary>
        ''' The flow regime uses the same two-variable pattern as Ends, built by hand because it is
        ''' a string variable. Only index 0 is passed to AddVar, so a lookup of "FlowRegime" by name
        ''' reaches the upstream value. The downstream variable has the same name but has its Owner
        ''' set directly.
        ''' </summary>
        Private ReadOnly m_FlowRegime As SimVarBase(Of String)() = {AddVar(New SimVarBase(Of String)("FlowRegime", String.Empty)), New SimVarBase(Of String)("FlowRegime", String.Empty) With {.Owner = Me}}
        ''' <summary>
        ''' MassFlow and RatedFlow share the MassFlow unit type, so the two values can be compared
        ''' directly in any unit set.
        ''' </summary>
        Private ReadOnly m_MassFlow As DoubleSimVar = AddVar(New DoubleSimVar("MassFlow", en_UnitEnum.MassFlow, EmptyValue))
        Private ReadOnly m_RatedFlow As DoubleSimVar = AddVar(New DoubleSimVar("RatedFlow", en_UnitEnum.MassFlow, EmptyValue))
        Private ReadOnly m_MolarFlow As DoubleSimVar = AddVar(New DoubleSimVar("MolarFlow", en_UnitEnum.MolarFlow, EmptyValue))
        Private ReadOnly m_MolWt As DoubleSimVar = AddVar(New DoubleSimVar("MolWt", en_UnitEnum.None, EmptyValue))
        ''' <summary>
        ''' Each per-end array holds two separate variables with the same name and unit type. Index
        ''' 1 is reachable only through this array, so anything that walks the registered variables
        ''' sees only the upstream value.
        ''' </summary>
        Private ReadOnly m_PresProp As DoubleSimVar() = Ends("PresProp", en_UnitEnum.Pressure)
        Private ReadOnly m_PresTotal As DoubleSimVar() = Ends("PresTotal", en_UnitEnum.Pressure)
        Private ReadOnly m_Temperature As DoubleSimVar() = Ends("Temperature", en_UnitEnum.Temperature)
        Private ReadOnly m_Velocity As DoubleSimVar() = Ends("Velocity", en_UnitEnum.Velocity)
        Private ReadOnly m_MachNo As DoubleSimVar() = Ends("MachNo", en_UnitEnum.None)
        Private ReadOnly m_RhoV2 As DoubleSimVar() = Ends("RhoV2", en_UnitEnum.RVS)
        Private ReadOnly m_Energy As DoubleSimVar() = Ends("Energy", en_UnitEnum.Energy)
        Private ReadOnly m_SPL As DoubleSimVar() = Ends("SPL", en_UnitEnum.Noise)
        ''' <summary>
        ''' Each flag array is declared with upper bound 1, giving exactly two elements, index 0 and
        ''' 1. They are plain Booleans, not variables, so they start False, carry no name or unit,
        ''' and PropertyByName does not find them.
        ''' </summary>
        Private ReadOnly m_ProbTemp(1), m_ProbVelVap(1), m_ProbVelLiq(1), m_ProbMachNo(1), m_ProbRhoV2(1), m_ProbChoked(1) As Boolean

        ''' <summary>A var per end; the upstream one is registered, so PropertyByName gives the unit.</summary>
        Private Function Ends(name As String, unitType As en_UnitEnum) As DoubleSimVar()
            ' The downstream variable is never passed to AddVar; its Owner is set to this Result
            ' directly.
            Return {AddVar(New DoubleSimVar(name, unitType, EmptyValue)), New DoubleSimVar(name, unitType, EmptyValue) With {.Owner = Me}}
        End Function

        ''' <summary>
        ''' Scalar properties pass Value straight through. After a solve that leaves no value they
        ''' return EmptyValue, so test for it before doing arithmetic with the result.
        ''' </summary>
        Public Property MassFlow As Double
            Get
                Return m_MassFlow.Value
            End Get
            Set(value As Double)
                m_MassFlow.Value = value
            End Set
        End Property

        ''' <summary>
        ''' The rated flow sits beside MassFlow so both flows of one item can be reported from one
        ''' Result.
        ''' </summary>
        Public Property RatedFlow As Double
            Get
                Return m_RatedFlow.Value
            End Get
            Set(value As Double)
                m_RatedFlow.Value = value
            End Set
        End Property

        ''' <summary>
        ''' The molar flow has its own MolarFlow unit type and is stored independently of MassFlow
        ''' and MolWt; none of them is derived from the others here.
        ''' </summary>
        Public Property MolarFlow As Double
            Get
                Return m_MolarFlow.Value
            End Get
            Set(value As Double)
                m_MolarFlow.Value = value
            End Set
        End Property

        Public Property MolWt As Double
            Get
                Return m_MolWt.Value
            End Get
            Set(value As Double)
                m_MolWt.Value = value
            End Set
        End Property

        ''' <summary>Static pressure at an end.</summary>
        Public ReadOnly Property PresProp(index As Integer) As DoubleSimVar
            Get
                Return m_PresProp(index)
            End Get
        End Property

        ''' <summary>The same values as PresProp.</summary>
        Public ReadOnly Property PresStatic(index As Integer) As DoubleSimVar
            Get
                ' This returns the very same variable object as PresProp, so a write through
                ' either property shows in both.
                Return m_PresProp(index)
            End Get
        End Property

        Public ReadOnly Property PresTotal(index As Integer) As DoubleSimVar
            Get
                ' Total pressure is kept in its own array, apart from static pressure, with its
                ' own upstream and downstream variables.
                Return m_PresTotal(index)
            End Get
        End Property

        Public ReadOnly Property Temperature(index As Integer) As DoubleSimVar
            Get
                Return m_Temperature(index)
            End Get
        End Property

        Public ReadOnly Property Velocity(index As Integer) As DoubleSimVar
            Get
                Return m_Velocity(index)
            End Get
        End Property

        Public ReadOnly Property MachNo(index As Integer) As DoubleSimVar
            Get
                ' The Mach number is created with en_UnitEnum.None.
                Return m_MachNo(index)
            End Get
        End Property

        Public ReadOnly Property RhoV2(index As Integer) As DoubleSimVar
            Get
                ' RhoV2 uses the RVS unit type, the same one ChokeRhoV2 uses, so per-end and choke
                ' values display alike.
                Return m_RhoV2(index)
            End Get
        End Property

        Public ReadOnly Property Energy(index As Integer) As DoubleSimVar
            Get
                Return m_Energy(index)
            End Get
        End Property

        ''' <summary>Sound power level at an end.</summary>
        Public ReadOnly Property SPL(index As Integer) As DoubleSimVar
            Get
                ' SPL uses the same Noise unit type as the pipe-level Noise value.
                Return m_SPL(index)
            End Get
        End Property

        ''' <summary>The temperature at an end is outside the allowed range.</summary>
        Public Property ProbTemp(index As Integer) As Boolean
            Get
                ' Flag properties read and write the array element directly. Nothing in this class
                ' clears them between solves.
                Return m_ProbTemp(index)
            End Get
            Set(value As Boolean)
                m_ProbTemp(index) = value
            End Set
        End Property

        ''' <summary>The vapour velocity at an end is over its limit.</summary>
        Public Property ProbVelVap(index As Integer) As Boolean
            Get
                Return m_ProbVelVap(index)
            End Get
            Set(value As Boolean)
                m_ProbVelVap(index) = value
            End Set
        End Property

        ''' <summary>The liquid velocity at an end is over its limit.</summary>
        Public Property ProbVelLiq(index As Integer) As Boolean
            Get
                Return m_ProbVelLiq(index)
            End Get
            Set(value As Boolean)
                m_ProbVelLiq(index) = value
            End Set
        End Property

        ''' <summary>
        ''' The Mach number flag follows the same 0 = upstream, 1 = downstream indexing as MachNo.
        ''' </summary>
        Public Property ProbMachNo(index As Integer) As Boolean
            Get
                Return m_ProbMachNo(index)
            End Get
            Set(value As Boolean)
                m_ProbMachNo(index) = value
            End Set
        End Property

        Public Property ProbRhoV2(index As Integer) As Boolean
            Get
                Return m_ProbRhoV2(index)
            End Get
            Set(value As Boolean)
                m_ProbRhoV2(index) = value
            End Set
        End Property

        ''' <summary>The flow is choked at an end.</summary>
        Public Property ProbChoked(index As Integer) As Boolean
            Get
                ' The choked flag is per end. Details of an internal choke point are held
                ' separately in ChokeResultData.
                Return m_ProbChoked(index)
            End Get
            Set(value As Boolean)
                m_ProbChoked(index) = value
            End Set
        End Property

        ''' <summary>The noise at the pipe is over its limit.</summary>
        Public Property ProbNoise As Boolean

        ''' <summary>The flow regime is slug flow.</summary>
        Public Property ProbSlugs As Boolean

        ''' <summary>The pressure at a source the pipe serves is over its allowed back pressure.</summary>
        Public Property ProbSourcePres As Boolean

        ''' <summary>The outcome of the acoustic-induced-vibration screening; NA when not screened.</summary>
        Public Property ProbAIV As en_ScreeningResult

#Region "Results only a pipe has: pressure drop, noise, friction, heat transfer and flow regime"

        ''' <summary>The pressure drop along the pipe.</summary>
        Public Property dP As Double
            Get
                ' dP and TotalPresDrop are separate variables, both in DeltaPressure units;
                ' neither is computed from the other here.
                Return m_dP.Value
            End Get
            Set(value As Double)
                m_dP.Value = value
            End Set
        End Property

        Public Property TotalPresDrop As Double
            Get
                Return m_TotalPresDrop.Value
            End Get
            Set(value As Double)
                m_TotalPresDrop.Value = value
            End Set
        End Property

        Public Property Noise As Double
            Get
                Return m_Noise.Value
            End Get
            Set(value As Double)
                m_Noise.Value = value
            End Set
        End Property

        Public Property FrictionFactor As Double
            Get
                Return m_FrictionFactor.Value
            End Get
            Set(value As Double)
                m_FrictionFactor.Value = value
            End Set
        End Property

        Public Property Reynolds As Double
            Get
                Return m_Reynolds.Value
            End Get
            Set(value As Double)
                m_Reynolds.Value = value
            End Set
        End Property

        ''' <summary>The equivalent length (pipe and fittings).</summary>
        Public Property EquivlengthForPipeSummary As Double
            Get
                ' This is a single value for the whole pipe, not per end.
                Return m_EquivlengthForPipeSummary.Value
            End Get
            Set(value As Double)
                m_EquivlengthForPipeSummary.Value = value
            End Set
        End Property

        ''' <summary>
        ''' Duty carries the Energy unit type, the same as the per-end Energy variables.
        ''' </summary>
        Public Property Duty As Double
            Get
                Return m_Duty.Value
            End Get
            Set(value As Double)
                m_Duty.Value = value
            End Set
        End Property

        Public Property WallTemperature As Double
            Get
                Return m_WallTemperature.Value
            End Get
            Set(value As Double)
                m_WallTemperature.Value = value
            End Set
        End Property

        Public Property ExtTemperature As Double
            Get
                Return m_ExtTemperature.Value
            End Get
            Set(value As Double)
                m_ExtTemperature.Value = value
            End Set
        End Property

        Public Property HtcOverall As Double
            Get
                Return m_HtcOverall.Value
            End Get
            Set(value As Double)
                m_HtcOverall.Value = value
            End Set
        End Property

        Public Property HtcConvExternal As Double
            Get
                Return m_HtcConvExternal.Value
            End Get
            Set(value As Double)
                m_HtcConvExternal.Value = value
            End Set
        End Property

        Public Property HtcRadExt As Double
            Get
                Return m_HtcRadExt.Value
            End Get
            Set(value As Double)
                m_HtcRadExt.Value = value
            End Set
        End Property

        Public Property HtcInternal As Double
            Get
                Return m_HtcInternal.Value
            End Get
            Set(value As Double)
                m_HtcInternal.Value = value
            End Set
        End Property

        ''' <summary>The two-phase flow regime at an end; "" for single phase or before a solve.</summary>
        Public ReadOnly Property FlowRegime(index As Integer) As SimVarBase(Of String)
            Get
                ' Index 1 gives the unregistered downstream variable, which a lookup by the name
                ' "FlowRegime" never returns.
                Return m_FlowRegime(index)
            End Get
        End Property

#End Region

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            ' The display names are keyed by the class name through NameOf, so renaming the class
            ' changes the key that is looked up.
            Return DisplayNames(NameOf(Result))
        End Function

    End Class

    ''' <summary>The results of one phase of a pipe's flow; its variables carry formats of their own.</summary>
    Public Class Phase
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            ' Phase does not inherit BaseObject, so it must qualify the shared DisplayNames call;
            ' the key is "Phase".
            Return BaseObject.DisplayNames(NameOf(Phase))
        End Function
    End Class

    ''' <summary>One internal choke point the solver found: the flow path and the state there.</summary>
    Public Class ChokeResultData
        Inherits BaseObject

        ''' <summary>
        ''' The choke state starts at EmptyValue and is registered like the Result variables, so a
        ''' choke point the solver leaves unfilled reads as having no value.
        ''' </summary>
        Private ReadOnly m_ChokePressure As DoubleSimVar = AddVar(New DoubleSimVar("ChokePressure", en_UnitEnum.Pressure, EmptyValue))
        Private ReadOnly m_ChokeTemperature As DoubleSimVar = AddVar(New DoubleSimVar("ChokeTemperature", en_UnitEnum.Temperature, EmptyValue))
        Private ReadOnly m_ChokeVelocity As DoubleSimVar = AddVar(New DoubleSimVar("ChokeVelocity", en_UnitEnum.Velocity, EmptyValue))
        Private ReadOnly m_ChokeRhoV2 As DoubleSimVar = AddVar(New DoubleSimVar("ChokeRhoV2", en_UnitEnum.RVS, EmptyValue))

        ''' <summary>The node the flow comes from ("PressureBoundary" past a flare tip's exit).</summary>
        Public Property InletOpName As String = String.Empty
        ''' <summary>
        ''' The three node names start as String.Empty rather than Nothing, so they can be compared
        ''' or shown without a null check unless a caller sets Nothing.
        ''' </summary>
        Public Property OutletOpName As String = String.Empty
        ''' <summary>The node the choke belongs to.</summary>
        Public Property UnitOpName As String = String.Empty

        Public Property ChokePressure As Double
            Get
                ' The choke properties pass Value through like the scalar results; EmptyValue
                ' means the solver set no value.
                Return m_ChokePressure.Value
            End Get
            Set(value As Double)
                m_ChokePressure.Value = value
            End Set
        End Property

        Public Property ChokeTemperature As Double
            Get
                Return m_ChokeTemperature.Value
            End Get
            Set(value As Double)
                m_ChokeTemperature.Value = value
            End Set
        End Property

        Public Property ChokeVelocity As Double
            Get
                Return m_ChokeVelocity.Value
            End Get
            Set(value As Double)
                m_ChokeVelocity.Value = value
            End Set
        End Property

        Public Property ChokeRhoV2 As Double
            Get
                Return m_ChokeRhoV2.Value
            End Get
            Set(value As Double)
                m_ChokeRhoV2.Value = value
            End Set
        End Property

    End Class

End Namespace
