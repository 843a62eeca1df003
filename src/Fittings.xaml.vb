Imports System.ComponentModel
Imports System.Globalization
Imports FlarenetFramework
Imports DataServices
Imports System.Windows


Partial Public Class Fittings
    Inherits Window

    Private m_totalOffset As Double = 0.0
    Private m_totalMultipler As Double = 0.0
    Private m_inletPipe As InletPipe
    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()

        MyBase.New()

        'This call is required by the MainDialog designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.


    End Sub

    ''' <summary>
    ''' Overload constructor
    ''' </summary>
    Public Sub New(ByVal inletpipe As InletPipe)
        ' The pipe must be set before InitializeComponent, because loading the XAML raises
        ' OnInitialized, which reads m_inletPipe.Fittings. The loss text is refreshed afterwards
        ' because txtfittingLoss exists only once InitializeComponent has run.
        m_inletPipe = inletpipe
        'This call is required by the MainDialog designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
        RefreshCalculatedFittingLoss()

    End Sub

    ''' <summary>
    ''' Fills the list boxes once the layout has been initialised
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        ' The lists are filled before MyBase.OnInitialized raises the Initialized event, so
        ' handlers of that event see them populated.
        InitializeListBoxes()
        MyBase.OnInitialized(e)
    End Sub

    Private _fittingItems As System.Collections.Generic.List(Of FlarenetFramework.Fitting)
    Public Property DBFittings() As System.Collections.Generic.List(Of FlarenetFramework.Fitting)
        Get
            Return _fittingItems
        End Get
        Set(ByVal Value As System.Collections.Generic.List(Of FlarenetFramework.Fitting))
            _fittingItems = Value
        End Set
    End Property

    Private _selectedFittings As System.Collections.Generic.List(Of FlarenetFramework.Fitting)
    Public Property SelectedFittings() As System.Collections.Generic.List(Of FlarenetFramework.Fitting)
        Get
            Return _selectedFittings
        End Get
        Set(ByVal Value As System.Collections.Generic.List(Of FlarenetFramework.Fitting))
            _selectedFittings = Value
        End Set
    End Property


    ''' <summary>
    ''' Sum of the fitting multipliers from the last refresh, shown after the "+" in the loss text.
    ''' </summary>
    Public ReadOnly Property K2() As Double
        Get
            Return m_totalMultipler
        End Get
    End Property


    ''' <summary>
    ''' Sum of the fitting offsets from the last refresh, shown before the "+" in the loss text.
    ''' </summary>
    Public ReadOnly Property K1() As Double
        Get
            Return m_totalOffset
        End Get
    End Property


    Private Sub InitializeListBoxes()

        'read in flare data base fittings from database table
        GetDatabasefittings()
        If m_inletPipe.Fittings Is Nothing Then
            SelectedFittings = New System.Collections.Generic.List(Of FlarenetFramework.Fitting)()
        Else
            ' This is the pipe's own list instance, so Add changes the pipe's fittings directly,
            ' even before SaveFittings runs.
            SelectedFittings = m_inletPipe.Fittings
        End If


        sFittingsLB.ItemsSource = SelectedFittings

    End Sub

    ''' <summary>
    ''' Rebuilds DBFittings from the fittings table on every call, and each row becomes a Fitting
    ''' tied to this dialog's inlet pipe.
    ''' </summary>
    Private Sub GetDatabasefittings()
        ' List(Of T) raises no change notifications, so the ListBox is unbound while the list is
        ' cleared and refilled, then rebound below.
        dbFittingsLB.ItemsSource = Nothing
        If DBFittings Is Nothing Then
            DBFittings = New System.Collections.Generic.List(Of FlarenetFramework.Fitting)()
        Else
            DBFittings.Clear()
        End If
        ' The columns id, Description, Offset and Multiply are required, and a DBNull value in any
        ' of them makes the CStr, CInt or CDbl conversion throw.
        Dim dt As DataTable = FittingsDataService.GetFittingTable()
        For Each fitRow As DataRow In dt.Rows
            Dim fit As FlarenetFramework.Fitting = New FlarenetFramework.Fitting(m_inletPipe, CStr(fitRow("Description")))
            fit.ID = CInt(fitRow("id"))
            fit.KOffset = CDbl(fitRow("Offset"))
            fit.KMultipler = CDbl(fitRow("Multiply"))

            DBFittings.Add(fit)

        Next
        dbFittingsLB.ItemsSource = DBFittings

    End Sub


    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        'Add fittings selected from datyabase into to selected fittings
        For Each item As Fitting In dbFittingsLB.SelectedItems
            ' A fitting already in the list is added as a clone, so each repeat is its own object
            ' that the ListBox can select and remove on its own.
            If Me.SelectedFittings.Contains(item) Then
                Me.SelectedFittings.Add(CType(item.Clone(m_inletPipe), Fitting))
            Else
                Me.SelectedFittings.Add(item)
            End If

        Next

        ' save fitting with pipe
        SaveFittings()

        'reset itemsource to update the listbox (needs improvement to automatically do this in listbox)
        sFittingsLB.ItemsSource = Nothing
        ' The ListBox is rebound because List(Of T) does not notify it that items were added.
        sFittingsLB.ItemsSource = SelectedFittings

        RefreshCalculatedFittingLoss()
        btnOK.IsEnabled = True

    End Sub


    Private Sub SaveFittings()

        m_inletPipe.Fittings = SelectedFittings

    End Sub


    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Deletion works on a copy, so the list that the ListBox and the pipe hold is not changed
        ' while SelectedItems is enumerated.
        Dim remainingFittings As New System.Collections.Generic.List(Of FlarenetFramework.Fitting)

        For Each item As Fitting In Me.SelectedFittings
            remainingFittings.Add(item)
        Next

        For Each item As Fitting In sFittingsLB.SelectedItems
            ' Removes the first equal entry only, and an item that is not found is ignored.
            remainingFittings.Remove(item)
        Next
        Me.SelectedFittings = remainingFittings

        'reset itemsource to update the listbox (needs improvement to automatically do this in listbox)
        sFittingsLB.ItemsSource = Nothing
        sFittingsLB.ItemsSource = SelectedFittings
        RefreshCalculatedFittingLoss()
        ' The pipe still holds the old list until this call, because remainingFittings is a new
        ' instance.
        SaveFittings()
        btnOK.IsEnabled = True
    End Sub


    Private Sub Fittings_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        DataContext = Me
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()

    End Sub



    Private Sub RefreshCalculatedFittingLoss()

        ' The totals are reset so each refresh sums from zero, and an empty or Nothing list gives
        ' 0 + 0.
        m_totalMultipler = 0.0
        m_totalOffset = 0.0
        If SelectedFittings IsNot Nothing Then
            For Each fit As Fitting In SelectedFittings
                ' For example, offsets 0.5 and 0.2 with multipliers 30 and 14 give 0.7 + 44 before
                ' formatting.
                m_totalOffset = m_totalOffset + fit.KOffset
                m_totalMultipler = m_totalMultipler + fit.KMultipler

            Next
        End If

        ' The format strings come from the Pipe settings and are applied with the current culture.
        txtfittingLoss.Text = String.Format("{0} + {1} Ft", m_totalOffset.ToString(XmlUtility.GetFormat("Pipe", "FittingsLossOffset"), CultureInfo.CurrentCulture), m_totalMultipler.ToString(XmlUtility.GetFormat("Pipe", "FittingsLossMultiply"), CultureInfo.CurrentCulture))

    End Sub

    Private Sub dbFittingsLB_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        ' A double-click with nothing selected is ignored, and otherwise it does the same as Add.
        If dbFittingsLB.SelectedItems.Count = 0 Then
            Return
        End If

        ' double click as same function as add button
        btnAdd_Click(sender, New RoutedEventArgs())

    End Sub


End Class
