' STUB: stand-in for the records, cells and cell presenters of the WPF data grid.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Editors

Namespace Infragistics.Windows.DataPresenter

    ''' <summary>A row of a grid; selecting or activating it updates the grid.</summary>
    Public Class Record
        Friend ReadOnly Grid As DataPresenterBase
        ''' <summary>Position in the grid's Records, set by the grid when it loads or sorts them.</summary>
        Friend m_Index As Integer
        ''' <summary>The row's background in the grid's table, once shown.</summary>
        Friend Area As GridRecordCellArea

        Friend Sub New(grid As DataPresenterBase, index As Integer)
            Me.Grid = grid
            m_Index = index
        End Sub

        ''' <summary>Position of the record in the grid's Records.</summary>
        Public ReadOnly Property Index As Integer
            Get
                Return m_Index
            End Get
        End Property

        Public Property IsSelected As Boolean
            Get
                Return Grid.SelectedItems.Records.Contains(Me)
            End Get
            Set(value As Boolean)
                If value = IsSelected Then Return
                If value Then Grid.SelectedItems.Records.Add(Me) Else Grid.SelectedItems.Records.Remove(Me)
            End Set
        End Property

        Public Property IsActive As Boolean
            Get
                Return Grid.ActiveRecord Is Me
            End Get
            Set(value As Boolean)
                If value Then
                    Grid.SetActive(Me, True)
                ElseIf IsActive Then
                    Grid.SetActive(Nothing, True)
                End If
            End Set
        End Property

        ''' <summary>The grid sorts only when a field's label is clicked, so an edited record keeps its place.</summary>
        Public Sub RefreshSortPosition()
        End Sub
    End Class

    ''' <summary>The record of one data item, with a cell per field of the layout.</summary>
    Public Class DataRecord
        Inherits Record

        Friend Sub New(grid As DataPresenterBase, layout As FieldLayout, item As Object, index As Integer)
            MyBase.New(grid, index)
            DataItem = item
            DataItemIndex = index
            Cells = New CellCollection(layout.Fields.Select(Function(f) New Cell(Me, f)).ToList())
            Dim notifier = TryCast(item, INotifyPropertyChanged)
            If notifier IsNot Nothing Then PropertyChangedEventManager.AddHandler(notifier, AddressOf OnItemChanged, String.Empty)
        End Sub

        Public ReadOnly Property DataItem As Object
        ''' <summary>Position of the item in the DataSource.</summary>
        Public ReadOnly Property DataItemIndex As Integer
        Public ReadOnly Property Cells As CellCollection
        Public Property Tag As Object

        ''' <summary>Shows the data item's current values in the cells.</summary>
        Friend Sub Refresh()
            For Each c In Cells
                c.Refresh()
            Next
        End Sub

        Private Sub OnItemChanged(sender As Object, e As PropertyChangedEventArgs)
            Refresh()
        End Sub
    End Class

    ''' <summary>The cells of a record, by field index or by field name.</summary>
    Public Class CellCollection
        Inherits ReadOnlyCollection(Of Cell)

        Friend Sub New(cells As IList(Of Cell))
            MyBase.New(cells)
        End Sub

        Default Public Overloads ReadOnly Property Item(name As String) As Cell
            Get
                ' A binding path's Cells[1] may come as text: a number that names no field is an index.
                Dim index As Integer
                If Not Items.Any(Function(c) c.Field.Name = name) AndAlso Integer.TryParse(name, index) Then Return Items(index)
                Return Items.First(Function(c) c.Field.Name = name)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The value of one field in one record. It is read from and written to the data item: a DataRow column,
    ''' else the property found along the field's path; a field with no such place keeps its value here.
    ''' </summary>
    Public Class Cell
        Implements INotifyPropertyChanged

        Private m_Value As Object
        Private m_Shown As Object
        Private m_EditorStyle As Style
        Private m_EditorType As Type
        Friend m_DataChanged As Boolean
        Friend Presenter As CellValuePresenter

        Friend Sub New(record As DataRecord, field As Field)
            Me.Record = record
            Me.Field = field
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public ReadOnly Property Record As DataRecord
        Public ReadOnly Property Field As Field

        ''' <summary>True when the last write to the cell changed its value.</summary>
        Public ReadOnly Property IsDataChanged As Boolean
            Get
                Return m_DataChanged
            End Get
        End Property

        Public Property EditorStyle As Style
            Get
                Return m_EditorStyle
            End Get
            Set(value As Style)
                m_EditorStyle = value
                DataPresenterBase.OnSettingsChanged()
            End Set
        End Property

        Public Property EditorType As Type
            Get
                Return m_EditorType
            End Get
            Set(value As Type)
                m_EditorType = value
                DataPresenterBase.OnSettingsChanged()
            End Set
        End Property

        Public Property Value As Object
            Get
                Dim target As Object = Nothing, column As DataColumn = Nothing
                Dim prop = Locate(target, column)
                m_Shown = If(column IsNot Nothing, DirectCast(target, DataRow)(column), If(prop Is Nothing, m_Value, prop.GetValue(target)))
                Return m_Shown
            End Get
            Set(value As Object)
                Dim old = Me.Value
                Dim target As Object = Nothing, column As DataColumn = Nothing
                Dim prop = Locate(target, column)
                If column IsNot Nothing Then
                    DirectCast(target, DataRow)(column) = If(value, DBNull.Value)
                ElseIf prop IsNot Nothing Then
                    If Not prop.IsReadOnly Then prop.SetValue(target, If(value Is Nothing AndAlso TypeOf target Is DataRowView, DBNull.Value, value))
                Else
                    m_Value = value
                End If
                m_DataChanged = Not Equals(old, Me.Value)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
            End Set
        End Property

        ''' <summary>Type of the value's place on the data item (Nothing when the cell keeps the value).</summary>
        Friend ReadOnly Property DataType As Type
            Get
                Dim target As Object = Nothing, column As DataColumn = Nothing
                Dim prop = Locate(target, column)
                Return If(column IsNot Nothing, column.DataType, prop?.PropertyType)
            End Get
        End Property

        ''' <summary>Tells the cell's editor when the data item's value differs from the one last shown.</summary>
        Friend Sub Refresh()
            Dim shown = m_Shown
            If Not Equals(shown, Value) Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
        End Sub

        ''' <summary>Finds the DataRow column, or the object and property at the end of the field's dotted path.</summary>
        Private Function Locate(ByRef target As Object, ByRef column As DataColumn) As PropertyDescriptor
            target = Record.DataItem
            Dim path = Field.Path
            If target Is Nothing OrElse String.IsNullOrEmpty(path) Then Return Nothing
            Dim row = TryCast(target, DataRow)
            If row IsNot Nothing Then
                column = row.Table.Columns(path)
                Return Nothing
            End If
            Dim prop As PropertyDescriptor = Nothing
            For Each part In path.Split("."c)
                If prop IsNot Nothing Then target = prop.GetValue(target)
                If target Is Nothing Then Return Nothing
                prop = TypeDescriptor.GetProperties(target).Find(part, False)
                If prop Is Nothing Then Return Nothing
            Next
            Return prop
        End Function
    End Class

    ''' <summary>What a cell area's content template binds to: DataItem is the cell's record.</summary>
    Public Class CellAreaItem
        Friend Sub New(record As DataRecord)
            DataItem = record
        End Sub

        Public ReadOnly Property DataItem As DataRecord
    End Class

    ''' <summary>Base of the elements that show a field of a record.</summary>
    Public Class DataItemPresenter
        Inherits ContentControl

        Friend Sub New(record As DataRecord, field As Field)
            Me.Record = record
            Me.Field = field
        End Sub

        Public ReadOnly Property Record As DataRecord
        Public ReadOnly Property Field As Field
    End Class

    ''' <summary>
    ''' Shows a cell: its content is an editor of the field's (or cell's) editor type and style, showing the
    ''' cell's value; the editor's accepted changes are written to the cell. Its DataContext is the record.
    ''' </summary>
    Public Class CellValuePresenter
        Inherits DataItemPresenter

        Private ReadOnly m_Cell As Cell

        Friend Sub New(cell As Cell)
            MyBase.New(cell.Record, cell.Field)
            m_Cell = cell
            cell.Presenter = Me
            DataContext = cell.Record
            Focusable = False
            Dim grid = cell.Record.Grid, f = cell.Field
            Dim look = grid.Setting(f, Function(s) s.CellValuePresenterStyle)
            If look IsNot Nothing Then Style = look
            Dim editorStyle = If(cell.EditorStyle, grid.Setting(f, Function(s) s.EditorStyle))
            Dim editorType = If(cell.EditorType, If(grid.Setting(f, Function(s) s.EditorType), GetType(XamTextEditor)))
            If editorStyle IsNot Nothing AndAlso Not editorStyle.TargetType.IsAssignableFrom(editorType) Then editorType = editorStyle.TargetType
            Dim face = DirectCast(Activator.CreateInstance(editorType), FrameworkElement)
            If editorStyle IsNot Nothing Then face.Style = editorStyle
            Dim text = TryCast(f, TextField)
            If text IsNot Nothing AndAlso text.ContextMenu IsNot Nothing Then face.ContextMenu = text.ContextMenu
            Content = face
            Dim ed = TryCast(face, ValueEditor)
            If ed Is Nothing Then
                If TypeOf face Is DataRecordCellArea Then DirectCast(face, DataRecordCellArea).Content = New CellAreaItem(cell.Record)
                Return
            End If
            ed.Host = Me
            ed.Background = Brushes.Transparent
            ed.BorderThickness = New Thickness(0)
            If text IsNot Nothing AndAlso text.HorizontalContentAlignment.HasValue Then ed.HorizontalContentAlignment = text.HorizontalContentAlignment.Value
            ed.ValueType = If(grid.Setting(f, Function(s) s.EditAsType), If(ed.ValueType, cell.DataType))
            If grid.Setting(f, Function(s) s.AllowEdit) = False Then ed.IsReadOnly = True
            ed.SetBinding(ValueEditor.ValueProperty, New Binding("Value") With {.Source = cell, .Mode = BindingMode.OneWay})
        End Sub

        Public ReadOnly Property Value As Object
            Get
                Return m_Cell.Value
            End Get
        End Property

        ''' <summary>The editor shown in the cell (Nothing when the cell shows another kind of element).</summary>
        Public ReadOnly Property Editor As ValueEditor
            Get
                Return TryCast(Content, ValueEditor)
            End Get
        End Property

        ''' <summary>The presenter now showing the cell, or Nothing.</summary>
        Public Shared Function FromCell(cell As Cell) As CellValuePresenter
            Return cell.Presenter
        End Function

        ''' <summary>Raises the grid's EditModeEnding; returns whether the edit is still accepted.</summary>
        Friend Function OnEditorEnding(editor As ValueEditor, acceptChanges As Boolean) As Boolean
            Dim args As New EditModeEndingEventArgs(m_Cell, editor) With {.AcceptChanges = acceptChanges}
            m_Cell.Record.Grid.RaiseEvent(args)
            Return args.AcceptChanges
        End Function

        ''' <summary>Writes an accepted, changed value to the cell, then raises the grid's EditModeEnded.</summary>
        Friend Sub OnEditorEnded(editor As ValueEditor, accepted As Boolean)
            Dim grid = m_Cell.Record.Grid
            m_Cell.m_DataChanged = False
            If accepted AndAlso Not Equals(editor.Value, editor.OriginalValue) Then
                m_Cell.Value = editor.Value
                grid.OnCellUpdated(m_Cell)
            End If
            grid.RaiseEvent(New EditModeEndedEventArgs(m_Cell, editor))
        End Sub

        Friend Sub OnEditorChanged()
            m_Cell.Record.Grid.OnCellChanged()
        End Sub

        Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnPreviewMouseLeftButtonDown(e)
            m_Cell.Record.Grid.OnCellClicked(m_Cell)
        End Sub

        Protected Overrides Sub OnPreviewGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            MyBase.OnPreviewGotKeyboardFocus(e)
            m_Cell.Record.Grid.ActivateCell(m_Cell)
        End Sub

        ''' <summary>A context menu opened in the cell gets the record as its DataContext.</summary>
        Protected Overrides Sub OnContextMenuOpening(e As ContextMenuEventArgs)
            Dim owner = TryCast(e.OriginalSource, FrameworkElement)
            While owner IsNot Nothing AndAlso owner.ContextMenu Is Nothing
                owner = TryCast(VisualTreeHelper.GetParent(owner), FrameworkElement)
            End While
            If owner IsNot Nothing Then owner.ContextMenu.DataContext = Record
            MyBase.OnContextMenuOpening(e)
        End Sub
    End Class

    ''' <summary>The background of a record's row; styles may set its Background.</summary>
    Public Class GridRecordCellArea
        Inherits Border
    End Class

    ''' <summary>An element a field's editor style may target instead of an editor; it shows the record through its content template.</summary>
    Public Class DataRecordCellArea
        Inherits ContentControl
    End Class

End Namespace
