Namespace FlarenetFramework

    ''' <summary>
    ''' A source of flow into the network (relief or control valve): its outlet, inlet piping,
    ''' methods and dynamic boundary. Its data in a scenario is Scenario.GetSourceData(UID).
    ''' </summary>
    Public Class SourceBase
        Inherits UnitOperationBase

        ''' <summary>The most inlet segments a source may have.</summary>
        Public Const SupportedPipes As Integer = 10

        Private m_InletPipes As New List(Of InletPipe)
        Private m_SavedInletPipes As New List(Of InletPipe)

        Public ReadOnly Property Material As en_Material
            Get
                Return m_Material.Value
            End Get
        End Property

        Private ReadOnly m_Material As SimVarBase(Of en_Material) = AddVar(New SimVarBase(Of en_Material)("Material", en_Material.CarbonSteel))
        Public ReadOnly Property FlangeDiameter As DoubleSimVar = AddVar(New DoubleSimVar("FlangeDiameter", en_UnitEnum.SmallLength, EmptyValue, 0))
        Public ReadOnly Property CustomAIVAttenuation As DoubleSimVar = AddVar(New DoubleSimVar("CustomAIVAttenuation", en_UnitEnum.Noise, 0))
        Public ReadOnly Property VLEMethod As SimVarBase(Of en_VLEMethod) = AddVar(New SimVarBase(Of en_VLEMethod)("VLEMethod", en_VLEMethod.UseModelDefault))
        Public ReadOnly Property FittingLossMethod As SimVarBase(Of en_FittingLossMethod) = AddVar(New SimVarBase(Of en_FittingLossMethod)("FittingLossMethod", en_FittingLossMethod.Simple))
        Public ReadOnly Property IsothermalPressureDrop As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("IsothermalPressureDrop", False))
        Public ReadOnly Property TwoPhaseCorrection As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("TwoPhaseCorrection", False))
        Public ReadOnly Property Method As SimVarBase(Of en_PressureLossMethod) = AddVar(New SimVarBase(Of en_PressureLossMethod)("Method", en_PressureLossMethod.Compressible))
        ''' <summary>The Mach number above which the Transition method calculates as compressible.</summary>
        Public ReadOnly Property CompressibleTransition As DoubleSimVar = AddVar(New DoubleSimVar("CompressibleTransition", en_UnitEnum.None, 0.3, 0, 1))

        ''' <summary>The tank behind the valve in a dynamic run.</summary>
        Public ReadOnly Property DynamicBoundary As New DynamicSourceBoundaryCondition()

        ''' <summary>This source's data in the current scenario; its composition carries the source's name.</summary>
        Public ReadOnly Property SrcData As SourceData
            Get
                Dim data = FlarenetApplication.Instance.GetCurrentScenario().GetSourceData(UID)
                data.Composition.SourceName = Name
                Return data
            End Get
        End Property

        ''' <summary>A source has one end, its outlet, which the editors keep at the Upstream position.</summary>
        Public Overrides Function GetAllConnectionPositions() As List(Of ConnectionPosition)
            Return New List(Of ConnectionPosition) From {ConnectionPosition.Upstream}
        End Function

#Region "Inlet pipes"

        Public Function InletPipesCount() As Integer
            Return m_InletPipes.Count
        End Function

        Public Function GetInletPipe(index As Integer) As InletPipe
            Return m_InletPipes(index)
        End Function

        Public Function IndexOfInletPipe(p As InletPipe) As Integer
            Return m_InletPipes.IndexOf(p)
        End Function

        ''' <summary>Inserts p before the segment at index; -1 (or past the end) appends.</summary>
        Public Sub AddInletPipe(p As InletPipe, index As Integer)
            If index < 0 OrElse index > m_InletPipes.Count Then index = m_InletPipes.Count
            m_InletPipes.Insert(index, p)
        End Sub

        Public Sub DeleteInletPipe(p As InletPipe)
            m_InletPipes.Remove(p)
        End Sub

        ''' <summary>The segment at index becomes the only sizeable one.</summary>
        Public Sub SetSizeableInletPipe(index As Integer)
            For i = 0 To m_InletPipes.Count - 1
                m_InletPipes(i).SetPropertyValue("Sizeable", If(i = index, en_YesNo.Yes, en_YesNo.No))
            Next
        End Sub

        ''' <summary>Keeps a copy of the segments for CopyClonedInletPipes.</summary>
        Public Sub CloneInletPipes()
            m_SavedInletPipes = CopyOf(m_InletPipes)
        End Sub

        ''' <summary>Puts back the segments kept by CloneInletPipes.</summary>
        Public Sub CopyClonedInletPipes()
            m_InletPipes = CopyOf(m_SavedInletPipes)
        End Sub

        Private Shared Function CopyOf(pipes As List(Of InletPipe)) As List(Of InletPipe)
            Return pipes.Select(Function(p) DirectCast(p.Clone(), InletPipe)).ToList()
        End Function

#End Region

        ''' <summary>A copy with its own segments and dynamic boundary.</summary>
        Public Overrides Function Clone() As Object
            Dim copy = DirectCast(MyBase.Clone(), SourceBase)
            copy.m_InletPipes = CopyOf(m_InletPipes)
            copy.m_SavedInletPipes = New List(Of InletPipe)
            copy._DynamicBoundary = DirectCast(DynamicBoundary.Clone(), DynamicSourceBoundaryCondition)
            Return copy
        End Function

    End Class

    ''' <summary>A point of a dynamic source's pressure or flow curve over time.</summary>
    Public Class DynamicSourceCurvePoints
    End Class

End Namespace
