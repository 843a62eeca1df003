' Dialog that builds one new data logger and, on OK, appends it to the dynamic solver's data
' logger list, then publishes an event carrying it through the main window's event aggregator.
' OnInitialized binds the grid to the logger, wires the OK command and proposes a default name
' from a shared counter. OK is enabled only while no text box directly under gridD shows a
' validation error.
Imports FlarenetFramework
Imports FlarenetInfrastructure
Imports BelneLia.Visualisation.CommonShell
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Data
''' <summary>
''' An AddDataLogger dialog
''' </summary>
Public Class AddDataLogger
    Inherits DialogBase
    ''' <summary>
    ''' Shared by every instance, so successive dialogs propose increasing default names; it
    ''' advances only when a default name is accepted.
    ''' </summary>
    Public Shared number As Integer = 1
    Dim dl As New DataLoggerObject
    Dim oldName As String = Nothing
    ''' <summary>
    ''' Must be set before OK runs, because the add path publishes through its event aggregator.
    ''' </summary>
    Public Property MainWindow() As CommonShellWindow = Nothing

    Public Shared ReadOnly OKCommand As New RoutedUICommand

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Protected Overrides Sub OnInitialized(e As System.EventArgs)
        MyBase.OnInitialized(e)

        ' Each # takes one digit, so the box accepts three two-digit groups separated by colons.
        intervalEditBox.Mask = "##:##:##"

        'refresh contents
        Call RefreshData()

        grid1.DataContext = dl

        ' add a binding to the OK command
        Dim binding = New CommandBinding(AddDataLogger.OKCommand, AddressOf ExecutedOKCommand, AddressOf CanExecuteOKCommand)
        Me.CommandBindings.Add(binding)

        'default name
        Dim defaultName As String = "Data Logger " & number
        dl.Name = defaultName
        oldName = defaultName

    End Sub

    ''' <summary>
    ''' A name already used in the solver's list shows a message and leaves the dialog open; the
    ''' loop stops at the first match, so canAdd ends False only on a duplicate. Example: with
    ''' number = 1 and the name left as "Data Logger 1", the logger is added and number becomes 2;
    ''' renamed to "Pump", number stays 1.
    ''' </summary>
    Private Sub ExecutedOKCommand(sender As Object, e As ExecutedRoutedEventArgs)
        Dim canAdd As Boolean = True
        Dim dynamicSolver As DynamicSolver = FlarenetApplication.Instance.GetSolver.Dynamic

        For Each DLObject As DataLoggerObject In dynamicSolver.ListDataLoggerObjects
            If DLObject.Name = nameEditBox.Text Then
                MessageBox.Show(FnetResources.Resources.DataLogger_AlreadyExists + nameEditBox.Text)
                canAdd = False
                Exit For
            Else
                canAdd = True
            End If
        Next

        If canAdd = True Then
            If oldName = nameEditBox.Text Then
                number += 1
            End If

            dynamicSolver.ListDataLoggerObjects.Add(dl)

            Dim evtargs As New AddDataLoggerChildNodeEventArgs()
            evtargs.MyDataLogger = dl
            Me.MainWindow.EventAggregator.GetEvent(Of AddDataLoggerChildNodeEvent)().Publish(evtargs)

            Me.Close()
        End If
    End Sub

    Private Sub CanExecuteOKCommand(sender As Object, e As CanExecuteRoutedEventArgs)

        Dim noError = True
        ' Only direct logical children of gridD are checked.
        For Each c As Object In LogicalTreeHelper.GetChildren(Me.gridD)
            Dim box As Windows.Controls.TextBox = TryCast(c, Windows.Controls.TextBox)
            If (Not box Is Nothing) AndAlso (Validation.GetHasError(box)) Then
                noError = False
            End If
        Next
        ' CanExecute starts False, so OK stays disabled whenever a checked box has an error.
        If noError Then
            e.CanExecute = True
        End If
    End Sub

    Sub RefreshData()

        ' Queued at ApplicationIdle priority, so the work runs after pending layout and input
        ' rather than inside OnInitialized.
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal), System.Windows.Threading.DispatcherPriority.ApplicationIdle)

    End Sub

    Private Sub RefreshDataInternal()

        If FlarenetApplication.Instance.IsCaseExists = True Then

            Dim dynamicSolver As DynamicSolver = FlarenetApplication.Instance.GetSolver.Dynamic

        End If

    End Sub

    Private Sub xamDataGrid_FieldLayoutInitialized(ByVal sender As Object, ByVal e As FieldLayoutInitializedEventArgs)
        Dim grid As XamDataGrid = DirectCast(sender, XamDataGrid)
        CustomizeGrid(grid, e.FieldLayout)
    End Sub

    Private Sub CustomizeGrid(ByVal grid As XamDataGrid, ByVal fieldLayout As FieldLayout)

        fieldLayout.FieldSettings.LabelHeight = 30

        grid.FieldSettings.LabelTextAlignment = TextAlignment.Center

        fieldLayout.FieldSettings.CellClickAction = CellClickAction.SelectCell

        grid.FieldLayoutSettings.AutoFitMode = Infragistics.Windows.DataPresenter.AutoFitMode.ExtendLastField

        grid.FieldSettings.AllowEdit = False

        ' Freeze the first field.
        fieldLayout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearSide
        grid.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None

    End Sub
End Class
