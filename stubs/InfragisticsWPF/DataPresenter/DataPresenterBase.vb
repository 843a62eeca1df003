' STUB: stand-in for the WPF data grid (XamDataGrid) of the data presenter library.
Imports System.Collections
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Infragistics.Windows.Controls
Imports Infragistics.Windows.DataPresenter.Events

Namespace Infragistics.Windows.DataPresenter

    ''' <summary>
    ''' Shows the items of its DataSource as records in a table: a header of field labels, then a row per
    ''' record with a cell presenter per field. Fields come from the first FieldLayout (declared in XAML)
    ''' and, unless AutoGenerateFields is False, from the properties of the data. Records and layouts are
    ''' made at once when the data changes; the table is laid out just after, and again when a setting changes.
    ''' </summary>
    Public MustInherit Class DataPresenterBase
        Inherits ContentControl

        Public Shared ReadOnly DataSourceProperty As DependencyProperty = DependencyProperty.Register("DataSource", GetType(IEnumerable), GetType(DataPresenterBase),
            New PropertyMetadata(Nothing, AddressOf OnDataSourceChanged))
        Public Shared ReadOnly ActiveDataItemProperty As DependencyProperty = DependencyProperty.Register("ActiveDataItem", GetType(Object), GetType(DataPresenterBase),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnActiveDataItemChanged))
        Public Shared ReadOnly EditModeEndingEvent As RoutedEvent = EventManager.RegisterRoutedEvent("EditModeEnding", RoutingStrategy.Direct,
            GetType(EventHandler(Of EditModeEndingEventArgs)), GetType(DataPresenterBase))
        Public Shared ReadOnly EditModeEndedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("EditModeEnded", RoutingStrategy.Direct,
            GetType(EventHandler(Of EditModeEndedEventArgs)), GetType(DataPresenterBase))

        ''' <summary>Raised when a field or cell setting changes; shown grids lay their table out again.</summary>
        Private Shared Event SettingsChanged As Action

        Private ReadOnly m_Table As New Grid
        Private ReadOnly m_Scroll As New ScrollViewer With {.Content = m_Table, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Private m_Layout As FieldLayout
        Private m_Active As Record
        Private m_ActiveCell As Cell
        Private m_Pending As Boolean
        Private m_SortField As Field
        Private m_SortDescending As Boolean

        Shared Sub New()
            BorderBrushProperty.OverrideMetadata(GetType(DataPresenterBase), New FrameworkPropertyMetadata(Brushes.Gray))
            BorderThicknessProperty.OverrideMetadata(GetType(DataPresenterBase), New FrameworkPropertyMetadata(New Thickness(1)))
        End Sub

        Protected Sub New()
            Dim frame As New Border With {.Child = m_Scroll}
            For Each dp In {BorderBrushProperty, BorderThicknessProperty, BackgroundProperty}
                frame.SetBinding(dp, New Binding() With {.Source = Me, .Path = New PropertyPath(dp)})
            Next
            Content = frame
            AddHandler SelectedItems.Records.CollectionChanged, Sub() ShowSelection()
            AddHandler Loaded, Sub()
                                   RemoveHandler SettingsChanged, AddressOf Invalidate
                                   AddHandler SettingsChanged, AddressOf Invalidate
                                   Invalidate()
                               End Sub
            AddHandler Unloaded, Sub() RemoveHandler SettingsChanged, AddressOf Invalidate
        End Sub

        Public Event FieldLayoutInitialized As EventHandler(Of FieldLayoutInitializedEventArgs)
        Public Event InitializeRecord As EventHandler(Of InitializeRecordEventArgs)
        Public Event InitializeCellValuePresenter As EventHandler(Of InitializeCellValuePresenterEventArgs)
        Public Event RecordActivated As EventHandler(Of RecordActivatedEventArgs)
        Public Event RecordUpdated As EventHandler(Of RecordUpdatedEventArgs)
        Public Event CellActivated As EventHandler(Of CellActivatedEventArgs)
        Public Event CellChanged As EventHandler(Of CellChangedEventArgs)
        Public Event CellUpdated As EventHandler(Of CellUpdatedEventArgs)
        ''' <summary>Raised after a click on a field's label has sorted the records.</summary>
        Public Event Sorted As EventHandler
        ''' <summary>Never raised: the grid does not filter its records.</summary>
        Public Event RecordFilterChanged As EventHandler

        Public Custom Event EditModeEnding As EventHandler(Of EditModeEndingEventArgs)
            AddHandler(value As EventHandler(Of EditModeEndingEventArgs))
                [AddHandler](EditModeEndingEvent, value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of EditModeEndingEventArgs))
                [RemoveHandler](EditModeEndingEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As EditModeEndingEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Public Custom Event EditModeEnded As EventHandler(Of EditModeEndedEventArgs)
            AddHandler(value As EventHandler(Of EditModeEndedEventArgs))
                [AddHandler](EditModeEndedEvent, value)
            End AddHandler
            RemoveHandler(value As EventHandler(Of EditModeEndedEventArgs))
                [RemoveHandler](EditModeEndedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As EditModeEndedEventArgs)
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        Public Property DataSource As IEnumerable
            Get
                Return CType(GetValue(DataSourceProperty), IEnumerable)
            End Get
            Set(value As IEnumerable)
                SetValue(DataSourceProperty, value)
            End Set
        End Property

        ''' <summary>The data item of the active record.</summary>
        Public Property ActiveDataItem As Object
            Get
                Return GetValue(ActiveDataItemProperty)
            End Get
            Set(value As Object)
                SetValue(ActiveDataItemProperty, value)
            End Set
        End Property

        Public ReadOnly Property ActiveRecord As Record
            Get
                Return m_Active
            End Get
        End Property

        Public ReadOnly Property FieldLayouts As New ObservableCollection(Of FieldLayout)
        Public Property FieldSettings As New FieldSettings
        Public Property FieldLayoutSettings As New FieldLayoutSettings
        Public ReadOnly Property Records As New List(Of Record)
        Public ReadOnly Property SelectedItems As New SelectedItemsHolder
        ''' <summary>
        ''' Only the view's scroll bar settings are read, in BuildTable, and records are always
        ''' shown as table rows; in the library the view itself decides how records are arranged.
        ''' </summary>
        Public Property View As CardView
        ''' <summary>None: clicks select nothing; Single: one record; otherwise Ctrl and Shift add records.</summary>
        Public Property SelectionTypeRecord As SelectionType?
        ''' <summary>Fits the columns to the grid's width.</summary>
        Public Property AutoFit As Boolean?
        ''' <summary>
        ''' In this stub these settings are stored and never read, so the grid looks and loads the
        ''' same whatever they hold; the library's grid acts on each of them.
        ''' </summary>
        Public Property GroupByAreaLocation As GroupByAreaLocation?
        Public Property FixedHeadersFooters As Boolean?
        Public Property UpdateMode As UpdateMode?
        Public Property RecordLoadMode As RecordLoadMode?
        Public Property RecordContainerGenerationMode As ItemContainerGenerationMode?
        Public Property DataSourceResetBehavior As DataSourceResetBehavior?

        ''' <summary>The data items of the selected records; setting it selects the records of those items.</summary>
        Public Property SelectedDataItems As Object()
            Get
                Return SelectedItems.Records.OfType(Of DataRecord)().Select(Function(r) r.DataItem).ToArray()
            End Get
            Set(value As Object())
                SelectedItems.Records.Clear()
                For Each item In If(value, New Object() {})
                    Dim r = GetRecordFromDataItem(item, False)
                    If r IsNot Nothing Then SelectedItems.Records.Add(r)
                Next
            End Set
        End Property

        ''' <summary>
        ''' In this stub, recursive is ignored and only the flat Records list is searched, comparing
        ''' data items with Equals; in the library, recursive also searches child records below the
        ''' top level.
        ''' </summary>
        Public Function GetRecordFromDataItem(dataItem As Object, recursive As Boolean) As DataRecord
            If dataItem Is Nothing Then Return Nothing
            Return Records.OfType(Of DataRecord)().FirstOrDefault(Function(r) Equals(r.DataItem, dataItem))
        End Function

        Public Sub BringDataItemIntoView(dataItem As Object, selectRecord As Boolean)
            Dim r = GetRecordFromDataItem(dataItem, False)
            If r IsNot Nothing AndAlso r.Area IsNot Nothing Then r.Area.BringIntoView()
        End Sub

        Public Sub BringCellIntoView(cell As Cell)
            Dim p = CellValuePresenter.FromCell(cell)
            If p IsNot Nothing Then p.BringIntoView()
        End Sub

        Friend Shared Sub OnSettingsChanged()
            RaiseEvent SettingsChanged()
        End Sub

        ''' <summary>The first setting picked that is set on the field, its layout or the grid.</summary>
        Friend Function Setting(Of T)(f As Field, pick As Func(Of FieldSettings, T)) As T
            For Each s In {f.Settings, If(m_Layout Is Nothing, Nothing, m_Layout.FieldSettings), FieldSettings}
                If s Is Nothing Then Continue For
                Dim v = pick(s)
                If v IsNot Nothing Then Return v
            Next
            Return Nothing
        End Function

        Private Shared Sub OnDataSourceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim grid = DirectCast(d, DataPresenterBase)
            If TypeOf e.OldValue Is IBindingList Then
                RemoveHandler DirectCast(e.OldValue, IBindingList).ListChanged, AddressOf grid.OnListChanged
            ElseIf TypeOf e.OldValue Is INotifyCollectionChanged Then
                CollectionChangedEventManager.RemoveHandler(DirectCast(e.OldValue, INotifyCollectionChanged), AddressOf grid.OnCollectionChanged)
            End If
            If TypeOf e.NewValue Is IBindingList Then
                AddHandler DirectCast(e.NewValue, IBindingList).ListChanged, AddressOf grid.OnListChanged
            ElseIf TypeOf e.NewValue Is INotifyCollectionChanged Then
                CollectionChangedEventManager.AddHandler(DirectCast(e.NewValue, INotifyCollectionChanged), AddressOf grid.OnCollectionChanged)
            End If
            grid.LoadRecords()
        End Sub

        Private Shared Sub OnActiveDataItemChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim grid = DirectCast(d, DataPresenterBase)
            grid.SetActive(grid.GetRecordFromDataItem(e.NewValue, False), False)
        End Sub

        Private Sub OnCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            LoadRecords()
        End Sub

        Private Sub OnListChanged(sender As Object, e As ListChangedEventArgs)
            If e.ListChangedType <> ListChangedType.ItemChanged Then
                LoadRecords()
            Else
                Records.OfType(Of DataRecord)().FirstOrDefault(Function(r) r.DataItemIndex = e.NewIndex)?.Refresh()
            End If
        End Sub

        ''' <summary>
        ''' Makes a record per item of the DataSource, in the data's order, keeping the active and selected items.
        ''' When the active item is gone, the record now at its position (or the last one) becomes active.
        ''' </summary>
        Private Sub LoadRecords()
            Dim active = ActiveDataItem
            Dim activeIndex = If(m_Active Is Nothing, -1, m_Active.Index)
            Dim selected = SelectedDataItems
            SelectedItems.Records.Clear()
            m_Active = Nothing
            m_ActiveCell = Nothing
            ' Every change of the data, apart from one item changing in an IBindingList, discards
            ' all records and makes new ones, so Record objects kept by handlers stop belonging to
            ' the grid; the library's grid updates its existing records for added, removed or
            ' moved items.
            Records.Clear()
            Dim items = If(DataSource, New Object() {}).Cast(Of Object)().ToList()
            m_Layout = PrepareLayout(items.FirstOrDefault())
            If m_Layout IsNot Nothing Then
                For i = 0 To items.Count - 1
                    Dim r As New DataRecord(Me, m_Layout, items(i), i)
                    Records.Add(r)
                    RaiseEvent InitializeRecord(Me, New InitializeRecordEventArgs(r))
                Next
            End If
            SelectedDataItems = selected
            Dim newActive As Record = GetRecordFromDataItem(active, False)
            Dim moved = newActive Is Nothing AndAlso activeIndex >= 0 AndAlso Records.Count > 0
            If moved Then newActive = Records(Math.Min(activeIndex, Records.Count - 1))
            SetActive(newActive, moved)
            Invalidate()
        End Sub

        ''' <summary>A click on a field's label sorts the records by it: ascending, then descending on the next click.</summary>
        Private Sub SortBy(f As Field)
            ' This sort lives only in the order of Records, so the next LoadRecords puts records
            ' back in data order; the library keeps sorting in the field layout's sorted fields
            ' and reapplies it to new data.
            m_SortDescending = f Is m_SortField AndAlso Not m_SortDescending
            m_SortField = f
            Dim key As Func(Of Record, Object) = Function(r) DirectCast(r, DataRecord).Cells(f.Index).Value
            Dim order = Comparer(Of Object).Create(AddressOf CompareValues)
            Dim sorted = If(m_SortDescending, Records.OrderByDescending(key, order), Records.OrderBy(key, order)).ToList()
            Records.Clear()
            Records.AddRange(sorted)
            For i = 0 To Records.Count - 1
                Records(i).m_Index = i
            Next
            Invalidate()
            RaiseEvent Sorted(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Values of one type compare as such; others by their text.</summary>
        Private Shared Function CompareValues(a As Object, b As Object) As Integer
            If a IsNot Nothing AndAlso b IsNot Nothing AndAlso a.GetType() Is b.GetType() AndAlso TypeOf a Is IComparable Then Return Comparer.Default.Compare(a, b)
            Return String.Compare(Convert.ToString(a), Convert.ToString(b), StringComparison.CurrentCulture)
        End Function

        ''' <summary>
        ''' Completes the first field layout (made when none is declared) with the data's properties and
        ''' raises FieldLayoutInitialized once; Nothing while no field is known.
        ''' </summary>
        Private Function PrepareLayout(first As Object) As FieldLayout
            If DataSource Is Nothing Then Return Nothing
            ' Only the first layout is ever used, whatever the type of the data items; the
            ' library's grid can hold several layouts and picks one per kind of data item.
            Dim layout = If(FieldLayouts.FirstOrDefault(), New FieldLayout)
            If layout.IsReady Then Return layout
            If FieldLayoutSettings.AutoGenerateFields.GetValueOrDefault(True) Then
                For Each propName In PropertyNames(first)
                    If Not layout.Fields.Any(Function(f) f.Name = propName) Then layout.Fields.Add(New Field With {.Name = propName})
                Next
            End If
            If layout.Fields.Count = 0 Then Return Nothing
            If Not FieldLayouts.Contains(layout) Then FieldLayouts.Add(layout)
            For i = 0 To layout.Fields.Count - 1
                layout.Fields(i).m_Index = i
            Next
            layout.IsReady = True
            RaiseEvent FieldLayoutInitialized(Me, New FieldLayoutInitializedEventArgs(layout))
            Return layout
        End Function

        ''' <summary>Property (or column) names of the data, from the list itself, its first item or its item type.</summary>
        Private Function PropertyNames(first As Object) As IEnumerable(Of String)
            Dim typed = TryCast(DataSource, ITypedList)
            If typed IsNot Nothing Then Return typed.GetItemProperties(Nothing).Cast(Of PropertyDescriptor)().Select(Function(p) p.Name)
            Dim row = TryCast(first, DataRow)
            If row IsNot Nothing Then Return row.Table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName)
            Dim props As PropertyDescriptorCollection = Nothing
            If first IsNot Nothing Then
                props = TypeDescriptor.GetProperties(first)
            Else
                Dim list = DataSource.GetType().GetInterfaces().FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IEnumerable(Of)))
                If list IsNot Nothing Then props = TypeDescriptor.GetProperties(list.GetGenericArguments()(0))
            End If
            If props Is Nothing Then Return Enumerable.Empty(Of String)()
            Return props.Cast(Of PropertyDescriptor)().Select(Function(p) p.Name)
        End Function

        Private Sub Invalidate()
            If m_Pending Then Return
            m_Pending = True
            Dispatcher.BeginInvoke(New Action(AddressOf BuildTable))
        End Sub

        ''' <summary>Lays out the header labels and a row of cell presenters per record.</summary>
        Private Sub BuildTable()
            m_Pending = False
            m_Table.Children.Clear()
            m_Table.RowDefinitions.Clear()
            m_Table.ColumnDefinitions.Clear()
            If m_Layout Is Nothing Then Return
            Dim fields = m_Layout.Fields.Where(Function(f) f.Visibility = Visibility.Visible).ToList()
            Dim fitAll = AutoFit.GetValueOrDefault() OrElse FieldLayoutSettings.AutoFit.GetValueOrDefault() OrElse FieldLayoutSettings.AutoFitMode.Equals(AutoFitMode.Always)
            Dim fitLast = FieldLayoutSettings.AutoFitMode.Equals(AutoFitMode.ExtendLastField)
            m_Scroll.HorizontalScrollBarVisibility = If(fitAll OrElse fitLast, ScrollBarVisibility.Disabled, ScrollBarVisibility.Auto)
            If View IsNot Nothing Then
                m_Scroll.HorizontalScrollBarVisibility = View.HorizontalScrollBar
                m_Scroll.VerticalScrollBarVisibility = View.VerticalScrollBar
            End If
            Dim labelHeight = If(m_Layout.FieldSettings.LabelHeight, FieldSettings.LabelHeight)
            m_Table.RowDefinitions.Add(New RowDefinition With {.Height = If(labelHeight.HasValue, New GridLength(labelHeight.Value), GridLength.Auto)})
            For i = 0 To fields.Count - 1
                Dim f = fields(i)
                Dim width = Setting(f, Function(s) s.Width)
                Dim cellWidth = If(width.HasValue, width.Value.Value, Setting(f, Function(s) s.CellWidth))
                Dim stretch = fitAll OrElse (fitLast AndAlso i = fields.Count - 1)
                m_Table.ColumnDefinitions.Add(New ColumnDefinition With {
                    .Width = If(cellWidth.HasValue, New GridLength(cellWidth.Value), If(stretch, New GridLength(1, GridUnitType.Star), GridLength.Auto)),
                    .MinWidth = Setting(f, Function(s) s.CellMinWidth).GetValueOrDefault()})
                Dim label As New TextBlock With {.Text = Convert.ToString(If(f.Label, f.Name)), .Padding = New Thickness(3),
                    .Background = SystemColors.ControlBrush, .VerticalAlignment = VerticalAlignment.Stretch,
                    .TextAlignment = Setting(f, Function(s) s.LabelTextAlignment).GetValueOrDefault(TextAlignment.Left),
                    .TextWrapping = Setting(f, Function(s) s.LabelTextWrapping).GetValueOrDefault(TextWrapping.NoWrap),
                    .Visibility = Setting(f, Function(s) s.LabelVisibility).GetValueOrDefault(Visibility.Visible)}
                AddHandler label.MouseLeftButtonUp, Sub() SortBy(f)
                Grid.SetColumn(label, i)
                m_Table.Children.Add(label)
            Next
            Dim rowHeight = FieldLayoutSettings.RowHeight
            For Each r In Records.OfType(Of DataRecord)()
                m_Table.RowDefinitions.Add(New RowDefinition With {.Height = If(rowHeight.HasValue, New GridLength(rowHeight.Value), GridLength.Auto)})
                Dim row = m_Table.RowDefinitions.Count - 1
                r.Area = New GridRecordCellArea
                Grid.SetRow(r.Area, row)
                Grid.SetColumnSpan(r.Area, Math.Max(1, fields.Count))
                m_Table.Children.Add(r.Area)
                For i = 0 To fields.Count - 1
                    Dim p As New CellValuePresenter(r.Cells(fields(i).Index))
                    Grid.SetRow(p, row)
                    Grid.SetColumn(p, i)
                    m_Table.Children.Add(p)
                    RaiseEvent InitializeCellValuePresenter(Me, New InitializeCellValuePresenterEventArgs(p))
                Next
            Next
            ShowSelection()
        End Sub

        ''' <summary>Colours the rows: selected or active, alternate (when asked), else as styled.</summary>
        Private Sub ShowSelection()
            Dim alternate = FieldLayoutSettings.HighlightAlternateRecords.GetValueOrDefault()
            For Each r In Records
                If r.Area Is Nothing Then Continue For
                If r.IsSelected OrElse r Is m_Active Then
                    r.Area.Background = Brushes.LightSteelBlue
                ElseIf alternate AndAlso r.Index Mod 2 = 1 Then
                    r.Area.Background = Brushes.WhiteSmoke
                Else
                    r.Area.ClearValue(Border.BackgroundProperty)
                End If
            Next
        End Sub

        ''' <summary>Makes a record active; pushItem also sets ActiveDataItem to its data item.</summary>
        Friend Sub SetActive(r As Record, pushItem As Boolean)
            If r Is m_Active Then Return
            m_Active = r
            If pushItem Then SetCurrentValue(ActiveDataItemProperty, If(TypeOf r Is DataRecord, DirectCast(r, DataRecord).DataItem, Nothing))
            ShowSelection()
            If r IsNot Nothing Then RaiseEvent RecordActivated(Me, New RecordActivatedEventArgs())
        End Sub

        Friend Sub ActivateCell(cell As Cell)
            SetActive(cell.Record, True)
            If cell Is m_ActiveCell Then Return
            m_ActiveCell = cell
            RaiseEvent CellActivated(Me, New CellActivatedEventArgs(cell))
        End Sub

        ''' <summary>A click selects the cell's record (Ctrl toggles it, Shift takes the range from the active one) and activates the cell.</summary>
        Friend Sub OnCellClicked(cell As Cell)
            Dim r As Record = cell.Record
            Dim mode = SelectionTypeRecord.GetValueOrDefault(SelectionType.Range)
            Dim keys = Keyboard.Modifiers
            If mode = SelectionType.None Then
            ElseIf mode = SelectionType.Range AndAlso keys.HasFlag(ModifierKeys.Control) Then
                r.IsSelected = Not r.IsSelected
            ElseIf mode = SelectionType.Range AndAlso keys.HasFlag(ModifierKeys.Shift) AndAlso m_Active IsNot Nothing Then
                SelectedItems.Records.Clear()
                For i = Math.Min(m_Active.Index, r.Index) To Math.Max(m_Active.Index, r.Index)
                    SelectedItems.Records.Add(Records(i))
                Next
            ElseIf Not (SelectedItems.Records.Count = 1 AndAlso r.IsSelected) Then
                SelectedItems.Records.Clear()
                SelectedItems.Records.Add(r)
            End If
            ActivateCell(cell)
        End Sub

        Friend Sub OnCellChanged()
            RaiseEvent CellChanged(Me, New CellChangedEventArgs())
        End Sub

        Friend Sub OnCellUpdated(cell As Cell)
            RaiseEvent CellUpdated(Me, New CellUpdatedEventArgs(cell))
            RaiseEvent RecordUpdated(Me, New RecordUpdatedEventArgs(cell.Record))
        End Sub
    End Class

    ''' <summary>The grid's data grid: all its work is in DataPresenterBase.</summary>
    Public Class XamDataGrid
        Inherits DataPresenterBase
    End Class

    ''' <summary>The records selected in a grid.</summary>
    Public Class SelectedItemsHolder
        Public ReadOnly Property Records As New ObservableCollection(Of Record)
    End Class

End Namespace
