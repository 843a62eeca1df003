''' <summary>
''' Display names of model properties, used as row captions of summary tables.
''' </summary>
Public Class ResourcesProperty

    ''' <summary>
    ''' Each name is "Property_" plus a model property name, which is the key form
    ''' FlarenetEditBox.GetPropertyWithUnits builds. If a name's text is not found, the caption
    ''' falls back to the bare property name, so renaming a member here changes captions without any
    ''' error.
    ''' </summary>
    Public Shared ReadOnly Property Property_Body2Branch As String = "Body to Branch"
    Public Shared ReadOnly Property Property_Body2Downstream As String = "Body to Downstream"
    Public Shared ReadOnly Property Property_Body2Upstream As String = "Body to Upstream"
    Public Shared ReadOnly Property Property_Branch2Body As String = "Branch to Body"
    ''' <summary>
    ''' The choke rows (location, pressure, Rho V2, temperature, velocity) share the "Choke" prefix
    ''' so they read as one group in a summary table.
    ''' </summary>
    Public Shared ReadOnly Property Property_ChokeLocation As String = "Choke Location"
    Public Shared ReadOnly Property Property_ChokePressure As String = "Choke Pressure"
    Public Shared ReadOnly Property Property_ChokeRhoV2 As String = "Choke Rho V2"
    Public Shared ReadOnly Property Property_ChokeTemperature As String = "Choke Temperature"
    Public Shared ReadOnly Property Property_ChokeVelocity As String = "Choke Velocity"
    Public Shared ReadOnly Property Property_Downstream2Body As String = "Downstream to Body"
    Public Shared ReadOnly Property Property_InternalChoke As String = "Internal Choke"
    Public Shared ReadOnly Property Property_InternalDiameter As String = "Internal Diameter"
    Public Shared ReadOnly Property Property_MachNo As String = "Mach Number"
    Public Shared ReadOnly Property Property_MassFlow As String = "Mass Flow"
    Public Shared ReadOnly Property Property_MolWt As String = "Molecular Weight"
    Public Shared ReadOnly Property Property_MolarFlow As String = "Molar Flow"
    Public Shared ReadOnly Property Property_NHV As String = "Net Heating Value"
    ''' <summary>
    ''' Property_PresDrop and Property_TotalPresDrop are separate rows, as are static and total
    ''' pressure below, so the two drops must keep distinct texts.
    ''' </summary>
    Public Shared ReadOnly Property Property_PresDrop As String = "Pressure Drop"
    Public Shared ReadOnly Property Property_PresProp As String = "Static Pressure"
    Public Shared ReadOnly Property Property_PresTotalCalc As String = "Total Pressure"
    Public Shared ReadOnly Property Property_RatedFlow As String = "Rated Flow"
    Public Shared ReadOnly Property Property_RhoV2 As String = "Rho V2"
    Public Shared ReadOnly Property Property_Temperature As String = "Temperature"
    Public Shared ReadOnly Property Property_Throat2Downstream As String = "Throat to Downstream"
    Public Shared ReadOnly Property Property_Throat2Upstream As String = "Throat to Upstream"
    Public Shared ReadOnly Property Property_TipExit As String = "Tip Exit"
    ''' <summary>
    ''' For example, GetPropertyWithUnits("TotalPresDrop", source) gives "Total Pressure Drop". When
    ''' the source's PropertyByName returns a variable with a unit U, the result becomes "Total
    ''' Pressure Drop (U)".
    ''' </summary>
    Public Shared ReadOnly Property Property_TotalPresDrop As String = "Total Pressure Drop"
    Public Shared ReadOnly Property Property_Upstream2Body As String = "Upstream to Body"
    Public Shared ReadOnly Property Property_Velocity As String = "Velocity"

End Class
