' STUB: stand-in for the visualisation controls' common properties (Controls.Support).
Imports System.Windows.Media

Namespace AspenTech.Visualisation.Controls.Support

    ''' <summary>
    ''' The default font of all dialogs.
    ''' </summary>
    Public Class AspenCommonProperties

        Public Shared ReadOnly Property Instance As New AspenCommonProperties()

        Public ReadOnly Property AspenDefaultFontFamily As FontFamily = New FontFamily("Segoe UI")

        Public ReadOnly Property AspenDefaultFontSize As Double = 12.0

    End Class

End Namespace
