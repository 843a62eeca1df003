Imports System.Windows
Imports Infragistics.Windows
Imports AspenTech.Visualisation.Controls.Support

Public Class DialogBase
    Inherits Window

    ''' <summary>
    ''' Overrides defaults for every dialog derived from this class: no taskbar entry, a 3D border,
    ''' and the shared default font family and size. Explicit values still win.
    ''' </summary>
    Shared Sub New()
        ' We want all dialogs to have normal window borders and titlebar
        ShowInTaskbarProperty.OverrideMetadata(GetType(DialogBase), New FrameworkPropertyMetadata(False))
        WindowStyleProperty.OverrideMetadata(GetType(DialogBase), New FrameworkPropertyMetadata(WindowStyle.ThreeDBorderWindow))

        ' FontFamily
        FontFamilyProperty.OverrideMetadata(GetType(DialogBase), New FrameworkPropertyMetadata(AspenCommonProperties.Instance.AspenDefaultFontFamily))

        '' We want default font size for all dialogs
        FontSizeProperty.OverrideMetadata(GetType(DialogBase), New FrameworkPropertyMetadata(AspenCommonProperties.Instance.AspenDefaultFontSize))
    End Sub

End Class
