' STUB: stand-in for the event arguments of the WPF data grid.
Imports System.Windows
Imports Infragistics.Windows.Editors

Namespace Infragistics.Windows.DataPresenter.Events

    ''' <summary>A cell's edit mode: the cell and the editor working on it.</summary>
    Public Class EditModeEventArgs
        Inherits RoutedEventArgs

        Friend Sub New(routedEvent As RoutedEvent, cell As Cell, editor As ValueEditor)
            MyBase.New(routedEvent)
            Me.Cell = cell
            Me.Editor = editor
        End Sub

        Public ReadOnly Property Cell As Cell
        Public ReadOnly Property Editor As ValueEditor
    End Class

    ''' <summary>Raised before a cell edit is committed; AcceptChanges = False restores the cell's value.</summary>
    Public Class EditModeEndingEventArgs
        Inherits EditModeEventArgs

        Friend Sub New(cell As Cell, editor As ValueEditor)
            MyBase.New(DataPresenterBase.EditModeEndingEvent, cell, editor)
        End Sub

        Public Property AcceptChanges As Boolean = True
    End Class

    ''' <summary>Raised after a cell edit has ended (and its value was written to the data item).</summary>
    Public Class EditModeEndedEventArgs
        Inherits EditModeEventArgs

        Friend Sub New(cell As Cell, editor As ValueEditor)
            MyBase.New(DataPresenterBase.EditModeEndedEvent, cell, editor)
        End Sub
    End Class

    Public Class FieldLayoutInitializedEventArgs
        Inherits EventArgs

        Friend Sub New(layout As FieldLayout)
            FieldLayout = layout
        End Sub

        Public ReadOnly Property FieldLayout As FieldLayout
    End Class

    Public Class InitializeRecordEventArgs
        Inherits EventArgs

        Friend Sub New(record As Record)
            Me.Record = record
        End Sub

        Public ReadOnly Property Record As Record
    End Class

    Public Class InitializeCellValuePresenterEventArgs
        Inherits EventArgs

        Friend Sub New(presenter As CellValuePresenter)
            CellValuePresenter = presenter
        End Sub

        Public ReadOnly Property CellValuePresenter As CellValuePresenter
    End Class

    Public Class RecordUpdatedEventArgs
        Inherits EventArgs

        Friend Sub New(record As Record)
            Me.Record = record
        End Sub

        Public ReadOnly Property Record As Record
    End Class

    ''' <summary>
    ''' These arguments carry nothing in this stub, so handlers must read ActiveRecord from the
    ''' grid; the library's arguments carry the activated Record.
    ''' </summary>
    Public Class RecordActivatedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' These arguments are empty in this stub; the library's arguments name the changed Cell and
    ''' the Editor holding its new value.
    ''' </summary>
    Public Class CellChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class CellUpdatedEventArgs
        Inherits EventArgs

        Friend Sub New(cell As Cell)
            Me.Cell = cell
        End Sub

        Public ReadOnly Property Cell As Cell

        Public ReadOnly Property Record As DataRecord
            Get
                Return Cell.Record
            End Get
        End Property
    End Class

    Public Class CellActivatedEventArgs
        Inherits EventArgs

        Friend Sub New(cell As Cell)
            Me.Cell = cell
        End Sub

        Public ReadOnly Property Cell As Cell
    End Class

End Namespace
