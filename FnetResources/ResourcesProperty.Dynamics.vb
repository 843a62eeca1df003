''' <summary>Display names of the data-logger variables that the property tables lack.</summary>
Partial Public Class ResourcesProperty

    ''' <summary>
    ''' These names share one class with the main ResourcesProperty part, so none may repeat a name
    ''' there. Property_MassFlowPhase and Property_MolWtComposition extend Property_MassFlow and
    ''' Property_MolWt under new names.
    ''' </summary>
    Public Shared ReadOnly Property Property_MassFlowPhase As String = "Phase Mass Flow"
    Public Shared ReadOnly Property Property_MoleFractionPhaseComposition As String = "Phase Mole Fraction"
    Public Shared ReadOnly Property Property_MassFlowDynamicBoundary As String = "Boundary Mass Flow"
    Public Shared ReadOnly Property Property_PressureDynamicBoundary As String = "Boundary Pressure"
    Public Shared ReadOnly Property Property_TemperatureDynamicBoundary As String = "Boundary Temperature"
    Public Shared ReadOnly Property Property_MoleFractionDynCom As String = "Boundary Mole Fraction"
    Public Shared ReadOnly Property Property_MolWtComposition As String = "Composition Molecular Weight"

End Class
