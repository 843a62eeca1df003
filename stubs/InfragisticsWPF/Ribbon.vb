' STUB: stand-in for the ribbon tools of the WPF ribbon library, used as plain controls.
Imports System.Windows.Controls
Imports Infragistics.Windows.Editors

Namespace Infragistics.Windows.Ribbon

    ''' <summary>A button whose Caption is its content.</summary>
    Public Class ButtonTool
        Inherits Button

        Public Property Caption As Object
            Get
                Return Content
            End Get
            Set(value As Object)
                Content = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A combo editor over any items: DisplayMemberPath names the shown property and ValuePath the property
    ''' that becomes the Value of the selected item. NullText is kept as the hint for an empty box.
    ''' </summary>
    Public Class ComboEditorTool
        Inherits XamComboEditor

        Public Property DisplayMemberPath As String
            Get
                Return Box.DisplayMemberPath
            End Get
            Set(value As String)
                Box.DisplayMemberPath = value
            End Set
        End Property

        Public Property ValuePath As String
            Get
                Return Box.SelectedValuePath
            End Get
            Set(value As String)
                Box.SelectedValuePath = value
            End Set
        End Property

        Public Property NullText As String
    End Class

End Namespace
