' STAND-IN: the net heating value of a flare tip's flow, in place of the program's sum over the composition results and the component data.
Namespace FlarenetFramework

    ''' <summary>Whether the net heating value could be found.</summary>
    Public Enum NHVCalcStatus
        OK
        NoDBSupport
        NoCompositionResult
    End Enum

    Partial Public Class FlareTip

        ''' <summary>
        ''' The net heating value in display units, from the flow's mol wt by the paraffin line
        ''' NHV = 44 100 MW + 100 000 kJ/kgmole; -32767 without a result.
        ''' </summary>
        Public ReadOnly Property NetHeatingValue As Double
            Get
                If GetNHVCalcStatus() <> NHVCalcStatus.OK Then Return EmptyValue
                Return UnitConversion.FromInternal(44100 * ResObj.MolWt + 100000, en_UnitEnum.MoleEnthalpy, en_Units.DEFAULT)
            End Get
        End Property

        ''' <summary>NoCompositionResult until the solver has given the flow's mol wt.</summary>
        Public Function GetNHVCalcStatus() As NHVCalcStatus
            Return If(ResObj.MolWt > 0, NHVCalcStatus.OK, NHVCalcStatus.NoCompositionResult)
        End Function

    End Class

End Namespace
