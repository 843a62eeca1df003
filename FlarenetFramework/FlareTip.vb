Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace FlarenetFramework

    ''' <summary>How a flare tip's curves are read beyond their data.</summary>
    Public Enum en_CurveExtrapolation
        Linear
        Constant
    End Enum

    ''' <summary>
    ''' A flare tip, an outlet of the network with one inlet (Upstream). Its loss is a K factor or,
    ''' with UseCurves, read from pressure-drop curves, one per mol wt. A new tip has one curve with
    ''' one point, and the editor keeps at least one of each.
    ''' </summary>
    Partial Public Class FlareTip
        Inherits UnitOperationBase

        ''' <summary>
        ''' These are constant texts for the editor's tooltips and hold no state.
        ''' </summary>
        Public Const Name_ToolTip As String = "The name of the flare tip"
        Public Const Loc_ToolTip As String = "Where the tip exit is"
        Public Const Inlet_ToolTip As String = "The pipe feeding the tip"
        Public Const InletAt_ToolTip As String = "The end of the inlet pipe the tip is linked to"
        Public Const Ignore_ToolTip As String = "Leave the tip out of the calculation"
        Public Const Dia_ToolTip As String = "The outlet diameter of the tip"
        Public Const DoUseCurves_ToolTip As String = "Take the pressure drop from the curves instead of the K factor"
        Public Const CurvePresCorrFact_ToolTip As String = "The fitting loss coefficient (K factor)"
        Public Const CurveRefDia_ToolTip As String = "The diameter the loss coefficient refers to"
        Public Const CurvePresCorr_ToolTip As String = "Correct the curve pressure drop to the actual flow conditions"
        Public Const CurveRefTemp_ToolTip As String = "The temperature the curves were measured at"
        Public Const MolWtExtrapolate_ToolTip As String = "How curves are read beyond their mol wt range"
        Public Const MassFlowExtrapolate_ToolTip As String = "How curves are read beyond their mass flow range"

        ''' <summary>
        ''' Settings without units are kept in private vars passed through AddVar, which returns the
        ''' var that the field keeps; UseCurves starts False and both extrapolations start Linear.
        ''' </summary>
        Private ReadOnly m_UseCurves As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("UseCurves", False))
        Private ReadOnly m_PressureLossCorrection As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("PressureLossCorrection", False))
        Private ReadOnly m_MolWtExtrapolation As SimVarBase(Of en_CurveExtrapolation) = AddVar(New SimVarBase(Of en_CurveExtrapolation)("MolWtExtrapolation", en_CurveExtrapolation.Linear))
        Private ReadOnly m_FlowExtrapolation As SimVarBase(Of en_CurveExtrapolation) = AddVar(New SimVarBase(Of en_CurveExtrapolation)("FlowExtrapolation", en_CurveExtrapolation.Linear))

        ''' <summary>
        ''' The last argument is the lowest value accepted, as MolWt's 2 and the points'
        ''' non-negative 0 show; Diameter starts at EmptyValue, so a new tip has no diameter until
        ''' one is entered.
        ''' </summary>
        Public ReadOnly Property Diameter As DoubleSimVar = AddVar(New DoubleSimVar("Diameter", en_UnitEnum.SmallLength, EmptyValue, 0))
        ''' <summary>The K factor of the tip.</summary>
        Public ReadOnly Property FittingLossCoefficient As DoubleSimVar = AddVar(New DoubleSimVar("FittingLossCoefficient", en_UnitEnum.None, 0, 0))
        ''' <summary>The diameter the K factor refers to; -32767 = the outlet diameter.</summary>
        Public ReadOnly Property FittingLossCoefficientBasis As DoubleSimVar = AddVar(New DoubleSimVar("FittingLossCoefficientBasis", en_UnitEnum.SmallLength, EmptyValue, 0))
        ''' <summary>
        ''' CurveRefTemp alone gets no lower bound.
        ''' </summary>
        Public ReadOnly Property CurveRefTemp As DoubleSimVar = AddVar(New DoubleSimVar("CurveRefTemp", en_UnitEnum.Temperature, 15))
        ''' <summary>Multiplies the pressure drop read from the curves.</summary>
        Public ReadOnly Property PressureCorrectionFactor As DoubleSimVar = AddVar(New DoubleSimVar("PressureCorrectionFactor", en_UnitEnum.None, 1, 0))

        ''' <summary>
        ''' ResObj.MolWt, once the solver has given it, drives NetHeatingValue and GetNHVCalcStatus;
        ''' zero or below means there is no result.
        ''' </summary>
        Public ReadOnly Property ResObj As New Result()
        ''' <summary>
        ''' The collection is observable, so bound grids follow adds and removes; Clone replaces it
        ''' through the backing field because the property is read-only.
        ''' </summary>
        Public ReadOnly Property Curves As New ObservableCollection(Of DpCurve)

        ''' <summary>
        ''' DpCurve's constructor doesn't add itself, so the curve is added here, made with Me so
        ''' its mol wt check searches this tip; it starts at mol wt 28 with one point at zero flow
        ''' and zero drop.
        ''' </summary>
        Public Sub New()
            Dim curve As New DpCurve(Me)
            curve.Points.Add(New DpCurvePt(curve))
            Curves.Add(curve)
        End Sub

        ''' <summary>
        ''' The tip is an outlet, so Upstream is its only connection position.
        ''' </summary>
        Public Overrides Function GetAllConnectionPositions() As List(Of ConnectionPosition)
            Return New List(Of ConnectionPosition) From {ConnectionPosition.Upstream}
        End Function

        ''' <summary>
        ''' Each of these properties forwards to its var, so a set goes through the var's own
        ''' handling.
        ''' </summary>
        Public Property UseCurves As Boolean
            Get
                Return m_UseCurves.Value
            End Get
            Set(value As Boolean)
                m_UseCurves.Value = value
            End Set
        End Property

        Public Property PressureLossCorrection As Boolean
            Get
                Return m_PressureLossCorrection.Value
            End Get
            Set(value As Boolean)
                m_PressureLossCorrection.Value = value
            End Set
        End Property

        Public Property MolWtExtrapolation As en_CurveExtrapolation
            Get
                Return m_MolWtExtrapolation.Value
            End Get
            Set(value As en_CurveExtrapolation)
                m_MolWtExtrapolation.Value = value
            End Set
        End Property

        Public Property FlowExtrapolation As en_CurveExtrapolation
            Get
                Return m_FlowExtrapolation.Value
            End Get
            Set(value As en_CurveExtrapolation)
                m_FlowExtrapolation.Value = value
            End Set
        End Property

        ''' <summary>A copy with its own curves.</summary>
        Public Overrides Function Clone() As Object
            ' Curves rebuilt with CopyFor belong to the copy: their checks search the copy's
            ' curves, and editing one tip's curves leaves the other tip's alone.
            Dim copy = DirectCast(MyBase.Clone(), FlareTip)
            copy._Curves = New ObservableCollection(Of DpCurve)(Curves.Select(Function(c) c.CopyFor(copy)))
            Return copy
        End Function

        ''' <summary>Copies the inputs, the curves and their points included.</summary>
        Public Overrides Sub CopyFrom(source As UnitOperationBase, Optional keepIdentity As Boolean = True)
            ' The base copies the inputs first; the curves are replaced only when source is a
            ' FlareTip, and otherwise this tip keeps its own.
            MyBase.CopyFrom(source, keepIdentity)
            Dim tip = TryCast(source, FlareTip)
            If tip Is Nothing Then Return
            ' Clearing first means the result holds exactly the source's curves, each rebuilt to
            ' point to this tip.
            Curves.Clear()
            For Each curve In tip.Curves
                Curves.Add(curve.CopyFor(Me))
            Next
        End Sub

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(FlareTip))
        End Function

    End Class

    ''' <summary>One pressure-drop curve of a flare tip, for one mol wt (at least 2, unique in the tip).</summary>
    Public Class DpCurve
        Inherits BaseObject

        ''' <summary>
        ''' The tip whose curves CheckUniqueMolWt searches; the constructor sets it once.
        ''' </summary>
        Private ReadOnly m_Tip As FlareTip
        ''' <summary>
        ''' The default is 28 and the lowest value 2; Check hooks in CheckUniqueMolWt.
        ''' </summary>
        Private ReadOnly m_MolWt As DoubleSimVar = AddVar(New DoubleSimVar("MolWt", en_UnitEnum.None, 28, 2) With {.Check = AddressOf CheckUniqueMolWt})

        ''' <summary>A curve of tip; it is not added to tip.Curves.</summary>
        Public Sub New(tip As FlareTip)
            m_Tip = tip
        End Sub

        Public Property MolWt As Double
            Get
                Return m_MolWt.Value
            End Get
            Set(value As Double)
                m_MolWt.Value = value
            End Set
        End Property

        Public ReadOnly Property Points As New ObservableCollection(Of DpCurvePt)

        ''' <summary>A copy of the curve and its points for tip.</summary>
        Friend Function CopyFor(tip As FlareTip) As DpCurve
            Dim copy As New DpCurve(tip)
            ' The internal value is set directly, so the copy gets the stored number as it is,
            ' without going through the MolWt property.
            copy.m_MolWt.InternalValue = m_MolWt.InternalValue
            For Each point In Points
                copy.Points.Add(point.CopyFor(copy))
            Next
            Return copy
        End Function

        ''' <summary>
        ''' Another curve of the same tip at the typed mol wt, compared with CompareValue, gives the
        ''' message; the curve itself is skipped, so re-entering its own value passes. With curves
        ''' at 28 and 44, typing 28 on the 44 curve is refused.
        ''' </summary>
        Private Shared Function CheckUniqueMolWt(owner As BaseObject, value As Object) As String
            Dim curve = DirectCast(owner, DpCurve)
            Dim molWt As Double
            ' Text that doesn't parse in the current culture returns an empty message, so this
            ' check refuses only duplicates.
            If Double.TryParse(Convert.ToString(value, CultureInfo.CurrentCulture), NumberStyles.Float, CultureInfo.CurrentCulture, molWt) AndAlso
               curve.m_Tip.Curves.Any(Function(c) c IsNot curve AndAlso CompareValue(c.MolWt, molWt) = 0) Then
                Return "The tip already has a curve for mol wt " & Convert.ToString(value, CultureInfo.CurrentCulture) & "."
            End If
            Return String.Empty
        End Function

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(DpCurve))
        End Function

    End Class

    ''' <summary>One point of a curve: a mass flow (unique in the curve) and its pressure drop, neither negative.</summary>
    Public Class DpCurvePt
        Inherits BaseObject

        ''' <summary>
        ''' The curve whose points CheckUniqueMassFlow searches.
        ''' </summary>
        Private ReadOnly m_Curve As DpCurve

        Public Sub New(curve As DpCurve)
            m_Curve = curve
        End Sub

        ''' <summary>
        ''' Mass flow and pressure drop both default to 0, with 0 as the lowest value.
        ''' </summary>
        Public ReadOnly Property MassFlow As DoubleSimVar = AddVar(New DoubleSimVar("MassFlow", en_UnitEnum.MassFlow, 0, 0) With {.Check = AddressOf CheckUniqueMassFlow})
        Public ReadOnly Property PresDrop As DoubleSimVar = AddVar(New DoubleSimVar("PresDrop", en_UnitEnum.DeltaPressure, 0, 0))

        Friend Function CopyFor(curve As DpCurve) As DpCurvePt
            Dim copy As New DpCurvePt(curve)
            ' Both internal values are copied as stored, without going through the MassFlow check.
            copy.MassFlow.InternalValue = MassFlow.InternalValue
            copy.PresDrop.InternalValue = PresDrop.InternalValue
            Return copy
        End Function

        ''' <summary>
        ''' Works like CheckUniqueMolWt, over the curve's points, except that thousands separators
        ''' are accepted: in a culture using commas, 1,000 parses as 1000 and is refused if another
        ''' point's MassFlow value is 1000.
        ''' </summary>
        Private Shared Function CheckUniqueMassFlow(owner As BaseObject, value As Object) As String
            Dim point = DirectCast(owner, DpCurvePt)
            Dim flow As Double
            If Double.TryParse(Convert.ToString(value, CultureInfo.CurrentCulture), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, flow) AndAlso
               point.m_Curve.Points.Any(Function(p) p IsNot point AndAlso CompareValue(p.MassFlow.Value, flow) = 0) Then
                Return "The curve already has a point at mass flow " & Convert.ToString(value, CultureInfo.CurrentCulture) & "."
            End If
            Return String.Empty
        End Function

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(DpCurvePt))
        End Function

    End Class

    ''' <summary>Grid column labels with the current display units.</summary>
    Public Class PropertyLabels

        ''' <summary>
        ''' Labels are built on each read, so the unit strings follow the current display units; mol
        ''' wt has no unit.
        ''' </summary>
        Public Shared ReadOnly Property MolWtX As String
            Get
                Return "Mol Wt"
            End Get
        End Property

        Public Shared ReadOnly Property MassFlowX As String
            Get
                Return "Mass Flow (" & XmlUtility.GetUnitString("MassFlow") & ")"
            End Get
        End Property

        Public Shared ReadOnly Property PresDropX As String
            Get
                Return "Pressure Drop (" & XmlUtility.GetUnitString("DeltaPressure") & ")"
            End Get
        End Property

    End Class

End Namespace
