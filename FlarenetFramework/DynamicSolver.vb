Imports System.Collections.ObjectModel

Namespace FlarenetFramework

    ''' <summary>
    ''' The options of the dynamic run: compositional tracking and its criteria, the PVT table,
    ''' initial conditions, loop and flow options, and the data loggers. The edit boxes reach the
    ''' options by name, the table's as "PVT.*".
    ''' </summary>
    Public Class DynamicSolver
        Inherits BaseObject

        Private ReadOnly m_Tracking As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("CompositionalTracking", en_YesNo.No))
        Private ReadOnly m_Initialization As SimVarBase(Of en_DynamicInitMethod) = AddVar(New SimVarBase(Of en_DynamicInitMethod)("DynamicInitialization", en_DynamicInitMethod.SteadyState))

        Public ReadOnly Property CompositionalModel As SimVarBase(Of en_DynamicCompositionModel) = AddVar(New SimVarBase(Of en_DynamicCompositionModel)("CompositionalModel", en_DynamicCompositionModel.AdvectionOnly))
        Public ReadOnly Property TemperatureCriteria As DoubleSimVar = AddVar(New DoubleSimVar("TemperatureCriteria", en_UnitEnum.None, 0.1, 0))
        Public ReadOnly Property PressureCriteria As DoubleSimVar = AddVar(New DoubleSimVar("PressureCriteria", en_UnitEnum.DeltaPressure, 0.1, 0))
        Public ReadOnly Property CompositionCriteria As DoubleSimVar = AddVar(New DoubleSimVar("CompositionCriteria", en_UnitEnum.None, 0.0001, 0))
        Public ReadOnly Property InitialPressure As DoubleSimVar = AddVar(New DoubleSimVar("InitialPressure", en_UnitEnum.Pressure, 101.325, 0))
        Public ReadOnly Property InitialTemperature As DoubleSimVar = AddVar(New DoubleSimVar("InitialTemperature", en_UnitEnum.Temperature, 15))
        Public ReadOnly Property OuterLoopTolerance As DoubleSimVar = AddVar(New DoubleSimVar("OuterLoopTolerance", en_UnitEnum.None, 0.0001, 0))
        Public ReadOnly Property MaxOuterLoopIterations As IntegerSimVar = AddVar(New IntegerSimVar("MaxOuterLoopIterations", 50, 1))
        Public ReadOnly Property FrictionFactorRatio As DoubleSimVar = AddVar(New DoubleSimVar("FrictionFactorRatio", en_UnitEnum.None, 1, 0))
        Public ReadOnly Property PhaseChangeFactor As DoubleSimVar = AddVar(New DoubleSimVar("PhaseChangeFactor", en_UnitEnum.None, 1, 0))
        ''' <summary>Liquid holdup, choke flow, phase change and friction are modelled (Yes) or left out.</summary>
        Public ReadOnly Property LiquidHoldup As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("LiquidHoldup", en_YesNo.Yes))
        Public ReadOnly Property ChokeFlow As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("ChokeFlow", en_YesNo.Yes))
        Public ReadOnly Property PhaseChange As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("PhaseChange", en_YesNo.Yes))
        Public ReadOnly Property Friction As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("Friction", en_YesNo.Yes))

        Public ReadOnly Property PVT As PVTTable
        Public ReadOnly Property ListDataLoggerObjects As New ObservableCollection(Of DataLoggerObject)
        ''' <summary>The clock of the dynamic run.</summary>
        Public ReadOnly Property Integrator As New Integrator()

        Friend Sub New(components As ComponentList)
            PVT = New PVTTable(components)
            AddCoupledRule("PVTPressureBounds", {"PVT.MinPressure", "PVT.MaxPressure"}, Solver.OrderedRule("The low pressure limit must be below the high limit."))
            AddCoupledRule("PVTTemperatureBounds", {"PVT.MinTemperature", "PVT.MaxTemperature"}, Solver.OrderedRule("The low temperature limit must be below the high limit."))
        End Sub

        Public Property CompositionalTracking As en_YesNo
            Get
                Return m_Tracking.Value
            End Get
            Set(value As en_YesNo)
                m_Tracking.Value = value
            End Set
        End Property

        Public Property DynamicInitialization As en_DynamicInitMethod
            Get
                Return m_Initialization.Value
            End Get
            Set(value As en_DynamicInitMethod)
                m_Initialization.Value = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The PVT table of the dynamic run: its property method, its pressure and temperature
    ''' bounds, and the composition it is built for (a source's or the user's).
    ''' </summary>
    Public Class PVTTable
        Inherits BaseObject

        Private Const DefaultMinPressure As Double = 50, DefaultMaxPressure As Double = 2000
        Private Const DefaultMinTemperature As Double = -100, DefaultMaxTemperature As Double = 300

        Private ReadOnly m_Source As SimVarBase(Of en_PVTTableCompositionSource) = AddVar(New SimVarBase(Of en_PVTTableCompositionSource)("CompositionSource", en_PVTTableCompositionSource.UserDefined))

        Public ReadOnly Property VLEMethod As SimVarBase(Of en_VLEMethod) = AddVar(New SimVarBase(Of en_VLEMethod)("VLEMethod", en_VLEMethod.UseModelDefault))
        Public ReadOnly Property MinPressure As DoubleSimVar = AddVar(New DoubleSimVar("MinPressure", en_UnitEnum.Pressure, DefaultMinPressure, 0))
        Public ReadOnly Property MaxPressure As DoubleSimVar = AddVar(New DoubleSimVar("MaxPressure", en_UnitEnum.Pressure, DefaultMaxPressure, 0))
        Public ReadOnly Property MinTemperature As DoubleSimVar = AddVar(New DoubleSimVar("MinTemperature", en_UnitEnum.Temperature, DefaultMinTemperature))
        Public ReadOnly Property MaxTemperature As DoubleSimVar = AddVar(New DoubleSimVar("MaxTemperature", en_UnitEnum.Temperature, DefaultMaxTemperature))

        ''' <summary>The composition the table is built for.</summary>
        Public Property BasisComposition As Composition
        ''' <summary>The name of the source whose composition is used (CompositionSource Valve).</summary>
        Public Property AssociatedSourceName As String = String.Empty

        Friend Sub New(components As ComponentList)
            BasisComposition = New Composition(components)
        End Sub

        Public Property CompositionSource As en_PVTTableCompositionSource
            Get
                Return m_Source.Value
            End Get
            Set(value As en_PVTTableCompositionSource)
                m_Source.Value = value
            End Set
        End Property

        ''' <summary>Puts the four pressure and temperature bounds back to their defaults.</summary>
        Public Sub SetDefaultTableBounds()
            MinPressure.InternalValue = DefaultMinPressure
            MaxPressure.InternalValue = DefaultMaxPressure
            MinTemperature.InternalValue = DefaultMinTemperature
            MaxTemperature.InternalValue = DefaultMaxTemperature
        End Sub

        ''' <summary>A copy with its own composition.</summary>
        Public Overrides Function Clone() As Object
            Dim copy = DirectCast(MyBase.Clone(), PVTTable)
            copy.BasisComposition = DirectCast(BasisComposition.Clone(), Composition)
            Return copy
        End Function

        ''' <summary>Takes other's values; the composition's values are copied into this table's composition.</summary>
        Public Sub CopyFrom(other As PVTTable)
            CopyValuesFrom(other)
            AssociatedSourceName = other.AssociatedSourceName
            BasisComposition.CopyFrom(other.BasisComposition)
        End Sub

    End Class

End Namespace
