' STUB: stand-in for Infragistics namespaces that ReliefValveEditor.Layout.vb imports but uses nothing from (Infragistics.Win.UltraWinGrid, Infragistics.Documents.Excel, Infragistics.Controls.Editors).
' Each holds one empty type only so that the Imports finds the namespace (else warning BC40056).

Namespace Infragistics.Win.UltraWinGrid
    ''' <summary>Placeholder; nothing in it is used.</summary>
    Public NotInheritable Class NamespacePlaceholder
        Private Sub New()
        End Sub
    End Class
End Namespace

Namespace Infragistics.Documents.Excel
    ''' <summary>Placeholder; nothing in it is used.</summary>
    Public NotInheritable Class NamespacePlaceholder
        Private Sub New()
        End Sub
    End Class
End Namespace

Namespace Infragistics.Controls.Editors
    ''' <summary>Placeholder; nothing in it is used.</summary>
    Public NotInheritable Class NamespacePlaceholder
        Private Sub New()
        End Sub
    End Class
End Namespace
