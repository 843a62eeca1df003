Namespace FlarenetFramework

    ''' <summary>
    ''' One segment of a source's inlet line: length and elevation, material, size (nominal size
    ''' and schedule, or a free inside diameter) and the fittings loss K = KOffset + KMultiply * ft.
    ''' </summary>
    Public Class InletPipe
        Inherits BaseObject

        Private ReadOnly m_Name As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("Name", String.Empty))
        Private ReadOnly m_Material As SimVarBase(Of en_Material) = AddVar(New SimVarBase(Of en_Material)("Material", en_Material.CarbonSteel))
        Private ReadOnly m_NominalDiameter As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("NominalDiameter", "-"))
        Private ReadOnly m_Schedule As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("Schedule", "-"))
        Private ReadOnly m_UsePipeClass As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("UsePipeClass", en_YesNo.No))
        Private ReadOnly m_Sizeable As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("Sizeable", en_YesNo.No))

        ''' <summary>
        ''' With usePreferences the segment takes the preferences' material, pipe-class choice and
        ''' roughness, and the default size of that material.
        ''' </summary>
        Public Sub New(name As String, usePreferences As Boolean)
            Me.Name = name
            If Not usePreferences Then Return
            Dim prefs = FlarenetApplication.Instance.GetPreferences()
            Material = prefs.DefaultMaterial
            UsePipeClass = prefs.DefaultUseClass
            Roughness.InternalValue = If(Material = en_Material.CarbonSteel, prefs.DefaultCsRoughness, prefs.DefaultSsRoughness).InternalValue
            Dim size = PipeSizeList.DefaultSize(Material, CBool(UsePipeClass))
            If size Is Nothing Then Return
            NominalDiameter = size.Nominal
            Schedule = size.Schedule
            InternalDiameter.InternalValue = size.InternalDiameter.InternalValue
        End Sub

        Public ReadOnly Property Length As DoubleSimVar = AddVar(New DoubleSimVar("Length", en_UnitEnum.Length, 1, 0))
        Public ReadOnly Property ElevationChange As DoubleSimVar = AddVar(New DoubleSimVar("ElevationChange", en_UnitEnum.Length, 0))
        Public ReadOnly Property Roughness As DoubleSimVar = AddVar(New DoubleSimVar("Roughness", en_UnitEnum.SmallLength, 0.0457, 0))
        Public ReadOnly Property InternalDiameter As DoubleSimVar = AddVar(New DoubleSimVar("InternalDiameter", en_UnitEnum.SmallLength, EmptyValue, 0))
        Public ReadOnly Property KOffset As DoubleSimVar = AddVar(New DoubleSimVar("KOffset", en_UnitEnum.None, 0, 0))
        Public ReadOnly Property KMultiply As DoubleSimVar = AddVar(New DoubleSimVar("KMultiply", en_UnitEnum.None, 0, 0))
        ''' <summary>The fittings chosen from the fittings table; Nothing when none were chosen.</summary>
        Public Property Fittings As List(Of Fitting)

        Public Property Name As String
            Get
                Return m_Name.Value
            End Get
            Set(value As String)
                m_Name.Value = value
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

        ''' <summary>A nominal size of the size tables, or "-" for a free inside diameter.</summary>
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

        Public Property UsePipeClass As en_YesNo
            Get
                Return m_UsePipeClass.Value
            End Get
            Set(value As en_YesNo)
                m_UsePipeClass.Value = value
            End Set
        End Property

        ''' <summary>Line sizing may change this segment's size.</summary>
        Public Property Sizeable As en_YesNo
            Get
                Return m_Sizeable.Value
            End Get
            Set(value As en_YesNo)
                m_Sizeable.Value = value
            End Set
        End Property

        ''' <summary>A copy with its own values and its own copies of the fittings.</summary>
        Public Overrides Function Clone() As Object
            Dim copy = DirectCast(MyBase.Clone(), InletPipe)
            If Fittings IsNot Nothing Then copy.Fittings = Fittings.Select(Function(f) DirectCast(f.Clone(copy), Fitting)).ToList()
            Return copy
        End Function

    End Class

End Namespace
