Imports System.Globalization

Namespace FlarenetFramework

    ''' <summary>A dynamic source's boundary: the tank behind the valve.</summary>
    Public Class DynamicSourceBoundaryCondition
        Inherits BaseObject

        Public ReadOnly Property DynTank As New DynamicTankModel()

        ''' <summary>A copy with its own tank.</summary>
        Public Overrides Function Clone() As Object
            Dim copy = DirectCast(MyBase.Clone(), DynamicSourceBoundaryCondition)
            copy._DynTank = DirectCast(DynTank.Clone(), DynamicTankModel)
            Return copy
        End Function

        Public Sub CopyFrom(source As DynamicSourceBoundaryCondition)
            DynTank.CopyFrom(source.DynTank)
        End Sub

    End Class

    ''' <summary>
    ''' The heat loss of a dynamic source's tank: the wall (metal and insulation layers) and,
    ''' for the detailed method, the free-convection constants Nu = C·(Gr·Pr)^m of each wall
    ''' zone. Thicknesses may be 0 (no insulation); the other material data must be positive;
    ''' C is not negative and m lies between 0 and 1.
    ''' </summary>
    Public Class DynamicTankModel
        Inherits BaseObject

        Public ReadOnly Property MetalThk As DoubleSimVar = AddVar(Layer("MetalThk", en_UnitEnum.SmallLength, 10, True))
        Public ReadOnly Property MetalConductivity As DoubleSimVar = AddVar(Layer("MetalConductivity", en_UnitEnum.Conductivity, 45, True))
        Public ReadOnly Property MetalDensity As DoubleSimVar = AddVar(Layer("MetalDensity", en_UnitEnum.Density, 7850, True))
        Public ReadOnly Property MetalSpecificHeat As DoubleSimVar = AddVar(Layer("MetalSpecificHeat", en_UnitEnum.HeatCapacity, 0.49, True))
        Public ReadOnly Property InsulationThk As DoubleSimVar = AddVar(Layer("InsulationThk", en_UnitEnum.SmallLength, 0, False))
        Public ReadOnly Property InsulationConductivity As DoubleSimVar = AddVar(Layer("InsulationConductivity", en_UnitEnum.Conductivity, 0.05, True))
        Public ReadOnly Property InsulationDensity As DoubleSimVar = AddVar(Layer("InsulationDensity", en_UnitEnum.Density, 150, True))
        Public ReadOnly Property InsulationSpecificHeat As DoubleSimVar = AddVar(Layer("InsulationSpecificHeat", en_UnitEnum.HeatCapacity, 0.84, True))

        Public ReadOnly Property VapWallC As DoubleSimVar = AddVar(Convection("VapWallC", 0.1, Double.PositiveInfinity))
        Public ReadOnly Property VapWallm As DoubleSimVar = AddVar(Convection("VapWallm", 0.333, 1))
        Public ReadOnly Property LiqWallC As DoubleSimVar = AddVar(Convection("LiqWallC", 0.1, Double.PositiveInfinity))
        Public ReadOnly Property LiqWallm As DoubleSimVar = AddVar(Convection("LiqWallm", 0.333, 1))
        Public ReadOnly Property AirWallC As DoubleSimVar = AddVar(Convection("AirWallC", 0.1, Double.PositiveInfinity))
        Public ReadOnly Property AirWallm As DoubleSimVar = AddVar(Convection("AirWallm", 0.333, 1))
        Public ReadOnly Property VapLiqC As DoubleSimVar = AddVar(Convection("VapLiqC", 0.1, Double.PositiveInfinity))
        Public ReadOnly Property VapLiqm As DoubleSimVar = AddVar(Convection("VapLiqm", 0.333, 1))

        ''' <summary>The air around the tank.</summary>
        Public ReadOnly Property AmbientTemp As DoubleSimVar = AddVar(New DoubleSimVar("AmbientTemp", en_UnitEnum.Temperature, 15, -273.15) With {.Required = True})
        ''' <summary>The wall's overall heat-transfer coefficient (the Overall U option).</summary>
        Public ReadOnly Property OverallHTC As DoubleSimVar = AddVar(New DoubleSimVar("OverallHTC", en_UnitEnum.HeatTransferCoefficient, 5, 0) With {.Required = True})
        ''' <summary>Given U of each wall zone; -32767 leaves it to C and m.</summary>
        Public ReadOnly Property VapWallU As DoubleSimVar = AddVar(New DoubleSimVar("VapWallU", en_UnitEnum.HeatTransferCoefficient, EmptyValue, 0))
        Public ReadOnly Property LiqWallU As DoubleSimVar = AddVar(New DoubleSimVar("LiqWallU", en_UnitEnum.HeatTransferCoefficient, EmptyValue, 0))
        Public ReadOnly Property AirWallU As DoubleSimVar = AddVar(New DoubleSimVar("AirWallU", en_UnitEnum.HeatTransferCoefficient, EmptyValue, 0))
        Public ReadOnly Property LiqVapWallU As DoubleSimVar = AddVar(New DoubleSimVar("LiqVapWallU", en_UnitEnum.HeatTransferCoefficient, EmptyValue, 0))

        ''' <summary>Whether the solver picks C and m itself.</summary>
        Public ReadOnly Property AutoSelectCm As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("AutoSelectCm", False))

        Private ReadOnly m_HeatLoss As SimVarBase(Of en_DynTankHeatLoss) = AddVar(New SimVarBase(Of en_DynTankHeatLoss)("HeatLoss", en_DynTankHeatLoss.Detailed))
        Private ReadOnly m_UOption As SimVarBase(Of en_DynTankDetailedUOption) = AddVar(New SimVarBase(Of en_DynTankDetailedUOption)("UOption", en_DynTankDetailedUOption.VaporWall))

        Public Property HeatLoss As en_DynTankHeatLoss
            Get
                Return m_HeatLoss.Value
            End Get
            Set(value As en_DynTankHeatLoss)
                m_HeatLoss.Value = value
            End Set
        End Property

        ''' <summary>Which wall U the detailed method works from.</summary>
        Public Property UOption As en_DynTankDetailedUOption
            Get
                Return m_UOption.Value
            End Get
            Set(value As en_DynTankDetailedUOption)
                m_UOption.Value = value
            End Set
        End Property

        Public Sub CopyFrom(source As DynamicTankModel)
            CopyValuesFrom(source)
        End Sub

        ''' <summary>A wall layer's datum: not negative, and positive where positive is set.</summary>
        Private Shared Function Layer(name As String, unitType As en_UnitEnum, defaultValue As Double, positive As Boolean) As DoubleSimVar
            Dim var As New DoubleSimVar(name, unitType, defaultValue, 0) With {.Required = True}
            If positive Then var.Check = Function(owner, value) If(IsZero(value), name & " must be more than 0.", String.Empty)
            Return var
        End Function

        Private Shared Function Convection(name As String, defaultValue As Double, maximum As Double) As DoubleSimVar
            Return New DoubleSimVar(name, en_UnitEnum.None, defaultValue, 0, maximum) With {.Required = True}
        End Function

        ''' <summary>The raw value reads as the number 0 (the Minimum rule has already passed it).</summary>
        Private Shared Function IsZero(value As Object) As Boolean
            Dim number As Double
            Return Double.TryParse(Convert.ToString(value, CultureInfo.CurrentCulture), NumberStyles.Float, CultureInfo.CurrentCulture, number) AndAlso number = 0
        End Function

    End Class

End Namespace
