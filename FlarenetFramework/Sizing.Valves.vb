' STAND-IN: relief and control valve sizing (relieving phase, rating methods, outlet temperature), which the program's sizing engine would give.
Namespace FlarenetFramework

    Partial Public Class Sizing

        ''' <summary>The outlet temperature of the source in the current scenario: isenthalpic let-down of an ideal gas keeps the inlet temperature.</summary>
        Public Sub UpdateSrcDownstreamTemp(uo As UnitOperationBase, flag1 As Boolean, flag2 As Boolean)
            Dim data = DirectCast(uo, SourceBase).SrcData
            data.OutletTemperature.InternalValue = data.CurrentInletTemperature()
        End Sub

        ''' <summary>The relieving pressure (bar) of a set pressure (bar), valve count and contingency.</summary>
        Public Shared Function UpdatePsvReliefPressure(mawp As Double, valveCount As Integer, contingency As Integer) As Double
            Return ReliefValve.ReliefPressure(mawp, valveCount, contingency)
        End Function

        ''' <summary>
        ''' The relieving phase from the vapour fraction (none given: vapour), kept in its System
        ''' Designer form when that method is chosen; an ideal gas gives Cp/Cv 1.4 and Z 1.
        ''' </summary>
        Public Shared Sub UpdateRelievingPhase(rv As ReliefValve, s As Scenario)
            Dim data = s.GetSourceData(rv.UID)
            Dim vf = data.VapourFraction.InternalValue
            Dim phase = If(vf = EmptyValue OrElse vf >= 1, en_PSVPhase.Vapour, If(vf <= 0, en_PSVPhase.Liquid, en_PSVPhase.TwoPhase))
            data.RatingPhase = If(data.SizingMethod.Value = en_PSVRatingMethod.SystemDesigner, DesignerPhase(phase), phase)
            data.CpCv.InternalValue = 1.4
            data.Compressibility.InternalValue = 1
        End Sub

        ''' <summary>The rating methods the solver offers for the relieving phase.</summary>
        Public Shared Function GetValidSizingMethods(rv As ReliefValve, s As Scenario) As IEnumerable(Of en_PSVRatingMethod)
            Return DefaultMethods(BasePhase(s.GetSourceData(rv.UID).RatingPhase)).Methods.ToList()
        End Function

        ''' <summary>A method not offered for the phase gives way to the solver's default for it.</summary>
        Public Shared Sub ValidateSizingMethodSelection(rv As ReliefValve, s As Scenario)
            Dim data = s.GetSourceData(rv.UID)
            Dim defaults = DefaultMethods(BasePhase(data.RatingPhase))
            If Not defaults.Methods.Contains(data.SizingMethod.Value) Then data.SizingMethod.Value = defaults.Value
        End Sub

        ''' <summary>Checks the method, then puts the phase in the form the method rates it in.</summary>
        Public Shared Sub RefreshRatingMethod(rv As ReliefValve, s As Scenario)
            ValidateSizingMethodSelection(rv, s)
            Dim data = s.GetSourceData(rv.UID)
            Dim phase = BasePhase(data.RatingPhase)
            data.RatingPhase = If(data.SizingMethod.Value = en_PSVRatingMethod.SystemDesigner, DesignerPhase(phase), phase)
        End Sub

        ''' <summary>The phase without its System Designer form.</summary>
        Friend Shared Function BasePhase(phase As en_PSVPhase) As en_PSVPhase
            Select Case phase
                Case en_PSVPhase.SystemDesignerVapour : Return en_PSVPhase.Vapour
                Case en_PSVPhase.SystemDesignerLiquid : Return en_PSVPhase.Liquid
                Case en_PSVPhase.SystemDesignerLiquidVapour : Return en_PSVPhase.TwoPhase
                Case Else : Return phase
            End Select
        End Function

        Private Shared Function DesignerPhase(phase As en_PSVPhase) As en_PSVPhase
            Select Case phase
                Case en_PSVPhase.Vapour, en_PSVPhase.Steam : Return en_PSVPhase.SystemDesignerVapour
                Case en_PSVPhase.Liquid : Return en_PSVPhase.SystemDesignerLiquid
                Case Else : Return en_PSVPhase.SystemDesignerLiquidVapour
            End Select
        End Function

        Private Shared Function DefaultMethods(phase As en_PSVPhase) As RatingMethodVar
            Dim solver = FlarenetApplication.Instance.GetSolver()
            Select Case phase
                Case en_PSVPhase.Liquid : Return solver.DefaultLiquidMethods
                Case en_PSVPhase.TwoPhase : Return solver.DefaultFlashingMethods
                Case en_PSVPhase.Steam : Return solver.DefaultSteamMethods
                Case Else : Return solver.DefaultVaporMethods
            End Select
        End Function

    End Class

End Namespace
