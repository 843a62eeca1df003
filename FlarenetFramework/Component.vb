Namespace FlarenetFramework

    ''' <summary>
    ''' A pure or hypothetical component of the case. The edit boxes reach its data by name;
    ''' a quantity never given holds -32767. A hypothetical component is complete once the data
    ''' the property methods need are given (ValidateHypoData); EstimateUnknown fills the rest.
    ''' </summary>
    Partial Public Class Component
        Inherits BaseObject

        ''' <summary>How ComponentList.CombineComponents adds fractions: molar, mass, or each composition's own basis.</summary>
        Public Enum Basis
            ModelDefined = 0
            Mass = 1
            Source = 2
        End Enum

        Private ReadOnly m_Name As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("Name", String.Empty) With {.Required = True})
        Private ReadOnly m_Type As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("Type", String.Empty))
        Private ReadOnly m_ID As IntegerSimVar = AddVar(New IntegerSimVar("ID", 0))

        Public ReadOnly Property MolWt As DoubleSimVar = AddVar(New DoubleSimVar("MolWt", en_UnitEnum.None, EmptyValue, 0))
        ''' <summary>Normal boiling point.</summary>
        Public ReadOnly Property NBP As DoubleSimVar = AddVar(New DoubleSimVar("NBP", en_UnitEnum.Temperature, EmptyValue))
        Public ReadOnly Property StdLiquidDensity As DoubleSimVar = AddVar(New DoubleSimVar("StdLiquidDensity", en_UnitEnum.Density, EmptyValue, 0))
        Public ReadOnly Property HeatOfCombustion As DoubleSimVar = AddVar(New DoubleSimVar("HeatOfCombustion", en_UnitEnum.MoleEnthalpy, EmptyValue))
        Public ReadOnly Property WatsonK As DoubleSimVar = AddVar(New DoubleSimVar("WatsonK", en_UnitEnum.None, EmptyValue, 0))
        ''' <summary>Critical pressure.</summary>
        Public ReadOnly Property Pc As DoubleSimVar = AddVar(New DoubleSimVar("Pc", en_UnitEnum.Pressure, EmptyValue, 0))
        ''' <summary>Critical temperature.</summary>
        Public ReadOnly Property Tc As DoubleSimVar = AddVar(New DoubleSimVar("Tc", en_UnitEnum.Temperature, EmptyValue))
        ''' <summary>Critical volume, m3/kgmole.</summary>
        Public ReadOnly Property Vc As DoubleSimVar = AddVar(New DoubleSimVar("Vc", en_UnitEnum.None, EmptyValue, 0))
        ''' <summary>Characteristic volume of the liquid-density method, m3/kgmole.</summary>
        Public ReadOnly Property CharacteristicVolume As DoubleSimVar = AddVar(New DoubleSimVar("CharacteristicVolume", en_UnitEnum.None, EmptyValue, 0))
        Public ReadOnly Property AcentricFactor As DoubleSimVar = AddVar(New DoubleSimVar("AcentricFactor", en_UnitEnum.None, EmptyValue))
        ''' <summary>The Soave m factor of the SRK equation of state.</summary>
        Public ReadOnly Property SRK As DoubleSimVar = AddVar(New DoubleSimVar("SRK", en_UnitEnum.None, EmptyValue))
        ''' <summary>Ideal-gas enthalpy H = A + B·T + C·T² + D·T³ + E·T⁴ + F·T⁵ (kJ/kg, T in K).</summary>
        Public ReadOnly Property EnthalpyA As DoubleSimVar = AddVar(New DoubleSimVar("EnthalpyA", en_UnitEnum.None, EmptyValue))
        Public ReadOnly Property EnthalpyB As DoubleSimVar = AddVar(New DoubleSimVar("EnthalpyB", en_UnitEnum.None, EmptyValue))
        Public ReadOnly Property EnthalpyC As DoubleSimVar = AddVar(New DoubleSimVar("EnthalpyC", en_UnitEnum.None, EmptyValue))
        Public ReadOnly Property EnthalpyD As DoubleSimVar = AddVar(New DoubleSimVar("EnthalpyD", en_UnitEnum.None, EmptyValue))
        Public ReadOnly Property EnthalpyE As DoubleSimVar = AddVar(New DoubleSimVar("EnthalpyE", en_UnitEnum.None, EmptyValue))
        Public ReadOnly Property EnthalpyF As DoubleSimVar = AddVar(New DoubleSimVar("EnthalpyF", en_UnitEnum.None, EmptyValue))
        ''' <summary>The constant of the ideal-gas entropy (kJ/kg/K).</summary>
        Public ReadOnly Property Entropy As DoubleSimVar = AddVar(New DoubleSimVar("Entropy", en_UnitEnum.None, EmptyValue))
        ''' <summary>Liquid viscosity ln μ[cP] = ViscosityA + ViscosityB / T[K].</summary>
        Public ReadOnly Property ViscosityA As DoubleSimVar = AddVar(New DoubleSimVar("ViscosityA", en_UnitEnum.None, EmptyValue))
        Public ReadOnly Property ViscosityB As DoubleSimVar = AddVar(New DoubleSimVar("ViscosityB", en_UnitEnum.None, EmptyValue))

        ''' <summary>The data a hypothetical component must have (EstimateUnknown works from the first three).</summary>
        Private ReadOnly Property HypoData As DoubleSimVar()
            Get
                Return {MolWt, NBP, StdLiquidDensity, Tc, Pc, AcentricFactor}
            End Get
        End Property

        ''' <summary>A new component; a hypothetical one has no data yet.</summary>
        Public Sub New(isHypo As Boolean, Optional compName As String = Nothing)
            Hypothetical = isHypo
            Name = If(compName, String.Empty)
        End Sub

        Public Property Name As String
            Get
                Return m_Name.Value
            End Get
            Set(value As String)
                m_Name.Value = value
            End Set
        End Property

        ''' <summary>The family (Paraffin, Olefin, Aromatic...) that CompositionFromMolWt selects by.</summary>
        Public Property Type As String
            Get
                Return m_Type.Value
            End Get
            Set(value As String)
                m_Type.Value = value
            End Set
        End Property

        ''' <summary>The number of the component in the case.</summary>
        Public Property ID As Integer
            Get
                Return m_ID.Value
            End Get
            Set(value As Integer)
                m_ID.Value = value
            End Set
        End Property

        ''' <summary>A user-defined component, whose data can be edited and estimated.</summary>
        Public Property Hypothetical As Boolean

        ''' <summary>Takes every value of other.</summary>
        Public Sub CopyFrom(other As Component)
            CopyValuesFrom(other)
            Hypothetical = other.Hypothetical
        End Sub

        ''' <summary>Throws DataInvalidException naming what a hypothetical component still lacks.</summary>
        Public Sub ValidateHypoData()
            If Not Hypothetical Then Return
            Dim missing = HypoData.Where(Function(v) v.InternalValue = EmptyValue).Select(Function(v) PropertyDisplayNameDictionaryOne()(v.PropertyName)).ToList()
            If String.IsNullOrWhiteSpace(Name) Then missing.Insert(0, PropertyDisplayNameDictionaryOne()("Name"))
            If missing.Count > 0 Then
                Throw New Exceptions.DataInvalidException(String.Format("{0}: {1} must be given.", If(String.IsNullOrWhiteSpace(Name), "Hypothetical component", Name), String.Join(", ", missing)))
            End If
        End Sub

        ''' <summary>Variable key → display name.</summary>
        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return New Dictionary(Of String, String) From {
                {"Name", "Name"}, {"Type", "Type"}, {"ID", "ID"}, {"MolWt", "Molecular Weight"},
                {"NBP", "Normal Boiling Point"}, {"StdLiquidDensity", "Standard Liquid Density"},
                {"HeatOfCombustion", "Heat of Combustion"}, {"WatsonK", "Watson K"}, {"Pc", "Critical Pressure"},
                {"Tc", "Critical Temperature"}, {"Vc", "Critical Volume"}, {"CharacteristicVolume", "Characteristic Volume"},
                {"AcentricFactor", "Acentric Factor"}, {"SRK", "SRK"}, {"EnthalpyA", "Enthalpy A"}, {"EnthalpyB", "Enthalpy B"},
                {"EnthalpyC", "Enthalpy C"}, {"EnthalpyD", "Enthalpy D"}, {"EnthalpyE", "Enthalpy E"}, {"EnthalpyF", "Enthalpy F"},
                {"Entropy", "Entropy Coefficient"}, {"ViscosityA", "Viscosity A"}, {"ViscosityB", "Viscosity B"}}
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

End Namespace
