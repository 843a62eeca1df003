Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace FlarenetFramework

    ''' <summary>
    ''' Enum helpers and the model's enums. Where an enum has aliases (members with the value of
    ''' another member, marked NotShownInEditor), the aliases are declared so that Enum.ToString
    ''' (a binary search over the members sorted by value) lands on the canonical name.
    ''' </summary>
    Public Module Common

        ''' <summary>The model's "no value" marker.</summary>
        Friend Const EmptyValue As Double = -32767

        ''' <summary>
        ''' The display text of an enum value: the resource text keyed by the canonical member name
        ''' (the first member with that value not marked NotShownInEditor). Other values give ToString.
        ''' </summary>
        Public Function EnumToString(value As Object) As String
            If value Is Nothing Then Return String.Empty
            If Not value.GetType().IsEnum Then Return value.ToString()
            Dim fields = value.GetType().GetFields(BindingFlags.Public Or BindingFlags.Static).Where(Function(f) f.GetValue(Nothing).Equals(value)).ToList()
            Dim canonical = fields.FirstOrDefault(Function(f) Not f.IsDefined(GetType(NotShownInEditorAttribute), False))
            If canonical Is Nothing Then canonical = fields.FirstOrDefault()
            Return FnetResources.ResourceHelper.GetString(If(canonical Is Nothing, value.ToString(), canonical.Name))
        End Function

        ''' <summary>0 when a and b agree to a relative 1e-6 (absolute below 1), else -1 or 1.</summary>
        Public Function CompareValue(a As Double, b As Double) As Integer
            If Math.Abs(a - b) <= 0.000001 * Math.Max(1.0, Math.Max(Math.Abs(a), Math.Abs(b))) Then Return 0
            Return If(a < b, -1, 1)
        End Function

        ''' <summary>Parses the text of value into an enum member, ignoring case; result is kept when it fails.</summary>
        Public Sub ConvertStringToEnum(Of T As Structure)(value As Object, ByRef result As T)
            Dim parsed As T = Nothing
            If value IsNot Nothing AndAlso [Enum].TryParse(value.ToString(), True, parsed) Then result = parsed
        End Sub

        ''' <summary>The members of an enum shown in editors, with their display texts.</summary>
        Public Function GetEnumItems(enumType As Type) As List(Of EnumItem)
            Return enumType.GetFields(BindingFlags.Public Or BindingFlags.Static).
                Where(Function(f) Not f.IsDefined(GetType(NotShownInEditorAttribute), False)).
                Select(Function(f) New EnumItem(f.GetValue(Nothing))).ToList()
        End Function

        Public Class EnumItem
            Public Sub New(value As Object)
                Me.Value = value
                Description = EnumToString(value)
            End Sub
            ''' <summary>The enum value.</summary>
            Public ReadOnly Property Value As Object
            Public ReadOnly Property Description As String
        End Class

        ''' <summary>Non-zero reads as True; Yes = -1 so that True = Yes.</summary>
        Public Enum en_YesNo
            <NotShownInEditor> eNo = 0
            <NotShownInEditor> en_No = 0
            No = 0
            <NotShownInEditor> eYes = -1
            Yes = -1
            <NotShownInEditor> en_Yes = -1
        End Enum

        Public Enum en_Material
            <NotShownInEditor> en_Carbon_Steel = 0
            CarbonSteel = 0
            <NotShownInEditor> Cast_Iron = 0
            StainlessSteel = 1
            <NotShownInEditor> SS304 = 1
            <NotShownInEditor> en_Stainless_Steel = 1
            <NotShownInEditor> Steel = 1
        End Enum

        ''' <summary>MolecularWeight: the mol wt is given and the fractions follow from it.</summary>
        Public Enum en_Basis
            MoleFraction = 0
            Mass = 1
            <NotShownInEditor> MolWt = 2
            MolecularWeight = 2
            <NotShownInEditor> Mole = 2
            <NotShownInEditor> Molar = 2
            UNDEFINED = 3
            <NotShownInEditor> Ignored = 3
        End Enum

        ''' <summary>Unit sets; DEFAULT = the current set. Pressure names a quantity (UnitConversion).</summary>
        Public Enum en_Units
            <NotShownInEditor> [DEFAULT] = 0
            SI = 1
            <NotShownInEditor> K = 1
            METRIC = 2
            <NotShownInEditor> MKS = 2
            British = 3
            <NotShownInEditor> BritishStandard = 3
            <NotShownInEditor> Pressure = 4
        End Enum

        ''' <summary>Quantities (unit kinds) and, after them, single units (bar).</summary>
        Public Enum en_UnitEnum
            None
            Length
            SmallLength
            Pressure
            DeltaPressure
            Temperature
            Velocity
            MassFlow
            MolarFlow
            Density
            RVS
            MoleEnthalpy
            HeatCapacity
            Conductivity
            HeatTransferCoefficient
            Energy
            Time
            Noise
            bar
        End Enum

        ''' <summary>ToString gives the XML attribute name.</summary>
        Public Enum en_Attribute
            customizedname
            ExportImport
            Batch
            GroupTag
            ItemTag
            Arrangement
            FirstRow
            RowsPerItem
            export
            contains
            itemGroupTag
            dataInCells
            dataStartAt
        End Enum

        Public Enum en_SolverOption
            eHydraulicsOnly = 0
            eSteadyState
            eDynamic
        End Enum

        Public Enum en_AIVScreeningSelection
            FixedAPI
            FixedUser
            PublishedCure
            EnergyInstituteGuidelines2e
            CurveUser
            MultipleAIV
        End Enum

        Public Enum en_AIVMixedPhaseOption
            ReportOutletToSource
            UseOverflowValues
            OnlyConsiderVapor
        End Enum

        Public Enum en_Phase
            F00_Vapor
            F01_Liquid
        End Enum

        Public Enum en_PSVRatingMethod
            None
            SystemDesigner
            API520Vapour
            API520Liquid
            API520Steam
            Omega
        End Enum

        Public Enum en_PSVPhase
            Vapour
            Liquid
            TwoPhase
            Steam
            SystemDesignerLiquid
            SystemDesignerLiquidVapour
            SystemDesignerVapour
        End Enum

        Public Enum en_PSVRatingCode
            API520
            GasLiquid
        End Enum

        Public Enum en_ScreeningResult
            NA
            Fail
            NoScreening
            NoScreeningScenario4
        End Enum

        Public Enum en_DisplayLabelType As Byte
            empty_unit
            none
            precision_header
            engineering_header
            label_header
            customer_header
            name
            pressure
            temperature
            mass_flow
            velocity
            mach_no
        End Enum

        ''' <summary>The component family CompositionFromMolWt mixes from.</summary>
        Public Enum en_FluidType
            Paraffin
            Olefin
            Aromatic
        End Enum

        Public Enum en_VLEMethod
            UseModelDefault
            PengRobinson
            SoaveRedlichKwong
            VapourPressure
        End Enum

        Public Enum en_DynamicCompositionModel
            AdvectionOnly
            EquilibriumRelaxation
        End Enum

        Public Enum en_DynamicInitMethod
            SteadyState
            UserSpecified
        End Enum

        Public Enum en_PVTTableCompositionSource
            Valve = 0
            UserDefined = 1
        End Enum

        Public Enum en_DynTankHeatLoss
            None = 0
            Simple
            Detailed
        End Enum

        Public Enum en_DynTankDetailedUOption
            VaporWall = 0
            Overall = 1
        End Enum

        Public Enum en_HorizontalPressureMethod
            BeggsBrill
            Dukler
            LockhartMartinelli
            Homogeneous
        End Enum

        Public Enum en_VerticalPressureMethod
            BeggsBrill
            Orkiszewski
            HagedornBrown
            Homogeneous
        End Enum

        Public Enum en_InclinedPressureMethod
            BeggsBrill
            Homogeneous
        End Enum

    End Module

    Public Module CommonExtension

        ''' <summary>Appends text on a new line; Nothing or "" leaves s unchanged.</summary>
        <Extension>
        Public Sub AppendLine(ByRef s As String, text As String)
            If String.IsNullOrEmpty(text) Then Return
            s = If(String.IsNullOrEmpty(s), text, s & vbCrLf & text)
        End Sub

    End Module

    ''' <summary>Marks enum members left out of editor lists (aliases).</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class NotShownInEditorAttribute
        Inherits Attribute
    End Class

End Namespace

Namespace FlarenetFramework.Exceptions

    Public Class DataInvalidException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class ApplicationException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace

Namespace FlarenetFramework.Interfaces

    ''' <summary>Marks Boolean sim vars (FlarenetEditBox.VariableType).</summary>
    Public Interface IBoolean
    End Interface

    ''' <summary>Marks Double sim vars (FlarenetEditBox.VariableType).</summary>
    Public Interface IDouble
    End Interface

End Namespace
