' Edits one orifice-plate unit operation, or several at once, in a dialog built on FormEditorBase.
' During initialization, a multiple edit hides the name, connection and ignore boxes. A single
' edit instead fills the grids and connection combo boxes, and blocks connection clicks while the
' case is in dynamic mode. The OK handler saves through base-class helpers and raises the
' node-updated notification before anything else. It closes the dialog with a true DialogResult
' only when no message text came back.
Imports System.Data
Imports System.Collections.Generic
Imports FlarenetFramework
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Infragistics.Windows.DataPresenter.Events
Imports System.Linq
Imports FnetResources

Partial Public Class OrificePlateEditor
    Inherits FormEditorBase

    ''' <summary>
    ''' The base constructor receives the node list before InitializeComponent. WPF raises
    ''' OnInitialized from within InitializeComponent, and that override reads IsMultipleEdit and
    ''' the edited object.
    ''' </summary>
    Public Sub New(ByVal p_Nodes As List(Of UnitOperationBase))
        MyBase.New(p_Nodes)
        Me.InitializeComponent()
    End Sub

    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)

        MyBase.OnInitialized(e)

        ' The hidden boxes hold per-object identity and connections. The remaining boxes from
        ' GetAllEditBoxes go to the multiple-edit initializer.
        If Me.IsMultipleEdit Then

            Me.FlarenetEditBoxName.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxUpstreamNode.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxUpstreamNodeAt.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxDownstreamNode.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxDownstreamNodeAt.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxIgnore.Visibility = Visibility.Hidden

            Me.InitializeControlsWhenMultipleEdit(GetAllEditBoxes())

        Else

            Me.InitializeControls()

            ' PreviewMouseDown tunnels to these boxes before they handle the click. Setting
            ' Handled in CheckDynamicMode therefore stops the box from reacting.
            AddHandler Me.FlarenetEditBoxUpstreamNode.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxUpstreamNodeAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxDownstreamNode.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxDownstreamNodeAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxIgnore.PreviewMouseDown, AddressOf CheckDynamicMode

        End If

    End Sub

    Private Sub CheckDynamicMode(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        ' Outside dynamic mode the click passes through untouched. In dynamic mode the message is
        ' shown and the mouse-down is swallowed.
        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            MsgBox(ResourcesMessage.Message_Flowsheet_Dynamic_Ignore)
            e.Handled = True
        End If

    End Sub

    Private Sub UltraButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonOK.Click

        Dim validationMsg As String = String.Empty

        If Me.IsMultipleEdit Then

            ' Each selected node is saved with the same set of edit boxes. After the loop, one
            ' OnNodeUpdated call receives the whole list, cast to UnitOperationBase.
            For Each _baseObj As BaseObject In Me.m_Nodes

                validationMsg.AppendLine(Me.SaveWhenMultipleEdit(_baseObj, Me.GetAllEditBoxes()))

            Next

            Me.OnNodeUpdated(New Collections.Generic.List(Of UnitOperationBase)(Me.m_Nodes.Cast(Of UnitOperationBase)))

        Else

            ' The order is validate, leave edit mode, commit the editing connections to the saved
            ' ones, save the values, then notify.
            validationMsg.AppendLine(Me.ValidateData(Me.m_UnitOperationObject, Me.GetAllEditBoxes()))
            Me.m_UnitOperationObject.IsInEditMode = False
            Me.m_UnitOperationObject.SaveConnectionsFromEditingToSaved()
            validationMsg.AppendLine(Me.SaveValues())

            Me.OnNodeUpdated(Me.m_UnitOperationObject)

        End If

        ' Saving and notification have already happened by this point. A non-empty message only
        ' keeps the dialog open.
        If Not String.IsNullOrEmpty(validationMsg) Then

            MessageBox.Show(validationMsg, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Stop)

        Else

            ' Clearing m_closeFromCancel marks this close as an OK rather than a cancel.
            Me.m_closeFromCancel = False
            Me.DialogResult = True
            Me.Close()

        End If

    End Sub

    Protected Overrides Sub InitializeControls()

        ' The grids are filled before the connection combo boxes and the base initialization run.
        Me.InitialGrid()

        ' Passing Nothing for the last two arguments means no further connection pair beyond
        ' upstream and downstream.
        Me.InitialFlarenetEditBoxAsConnectionComboBox(Me.FlarenetEditBoxUpstreamNode, Me.FlarenetEditBoxUpstreamNodeAt, Me.FlarenetEditBoxDownstreamNode, Me.FlarenetEditBoxDownstreamNodeAt, Nothing, Nothing)

        MyBase.InitializeControls()

    End Sub

    Private Sub InitialGrid()

        Me.UltraGridEndSummary.DataSource = Me.GetSummaryDataTable().DefaultView
        Me.CustomizeGrid(UltraGridEndSummary)
        ' The cast requires the edited object to be an OrificePlate.
        Dim vOrifice = CType(Me.m_UnitOperationObject, OrificePlate)

        ' The tab is looked up by the name "InternalChokeTab". When choke results exist, the tab
        ' is shown with a red header and its grid is filled. Otherwise the tab is collapsed and
        ' takes no space.
        If vOrifice.InternalChokeResObjs.Count > 0 Then
            Dim vInternalTabItem As TabItem = (From n As TabItem In Me.tabControl.Items.OfType(Of TabItem)()
                                              Where n.Name = "InternalChokeTab").SingleOrDefault
            vInternalTabItem.Visibility = Windows.Visibility.Visible
            vInternalTabItem.Foreground = Brushes.Red
            Me.UltraGridChokeSummary.DataSource = Me.GetInternalChokeSummaryTable(vOrifice.InternalChokeResObjs).DefaultView
            Me.CustomizeGrid(UltraGridChokeSummary)
        Else
            Dim vInternalTabItem As TabItem = (From n As TabItem In Me.tabControl.Items.OfType(Of TabItem)()
                                              Where n.Name = "InternalChokeTab").SingleOrDefault
            vInternalTabItem.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    Private Sub UltraGridEndSummary_InitializeCellValuePresenter(ByVal sender As Object, ByVal e As InitializeCellValuePresenterEventArgs) Handles UltraGridEndSummary.InitializeCellValuePresenter

        ' DBNull cells are skipped, so HighLightedViolation only sees real values.
        If TypeOf e.CellValuePresenter.Value Is DBNull Then
            Return
        End If

        Me.HighLightedViolation(e)

    End Sub

    ''' <summary>
    ''' All four connection boxes share this handler, and the sender tells the helper which box
    ''' changed.
    ''' </summary>
    Private Sub FlarenetEditBoxUpstreamNode_ComboBoxSelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles FlarenetEditBoxUpstreamNode.ValueChanged, FlarenetEditBoxUpstreamNodeAt.ValueChanged, FlarenetEditBoxDownstreamNode.ValueChanged, FlarenetEditBoxDownstreamNodeAt.ValueChanged

        Me.FlarenetEditBoxConnectionComboBoxSelectionChanged(CType(sender, FlarenetEditBox), Me.FlarenetEditBoxUpstreamNode, Me.FlarenetEditBoxUpstreamNodeAt, Me.FlarenetEditBoxDownstreamNode, Me.FlarenetEditBoxDownstreamNodeAt, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Builds one label column plus one string column per choke result. For example, 3 results give
    ''' "Internal Choking Property", Value_1, Value_2 and Value_3, while a single result gives just
    ''' "Value". Five rows follow: location, pressure, temperature, velocity and RhoV2. An empty
    ''' list returns Nothing.
    ''' </summary>
    Private Function GetInternalChokeSummaryTable(ByVal chokes As List(Of ChokeResultData)) As DataTable

        If chokes.Count = 0 Then Return Nothing

        ' Edit mode is switched off while values are formatted and restored before returning. An
        ' exception thrown in between would skip the restore.
        Dim wasInEditMode As Boolean = Me.m_UnitOperationObject.IsInEditMode
        Me.m_UnitOperationObject.IsInEditMode = False

        Dim tbl As DataTable
        tbl = New DataTable


        Dim columnLst As List(Of String) = New List(Of String)
        columnLst.Add("Internal Choking Property")
        For j As Integer = 0 To chokes.Count - 1
            columnLst.Add(CStr(IIf(chokes.Count > 1, "Value_" & (j + 1).ToString(), "Value")))
        Next

        For Each col As String In columnLst
            tbl.Columns.Add(col, GetType(String))
        Next

        Dim row As DataRow
        row = tbl.NewRow()
        row.Item(0) = ResourcesProperty.Property_ChokeLocation

        For i As Integer = 0 To chokes.Count - 1
            row.Item(i + 1) = Me.GetChokeLocation(chokes(i))
        Next
        tbl.Rows.Add(row)

        row = tbl.NewRow()
        ' Each numeric label carries its unit in parentheses from XmlUtility. Values go through
        ' FormatValue and then ProcessValue.
        row.Item(0) = ResourcesProperty.Property_ChokePressure & "(" & XmlUtility.GetUnitString("Pressure") & ")"

        For i As Integer = 0 To chokes.Count - 1
            row.Item(i + 1) = FlarenetEditBox.ProcessValue((chokes(i)).FormatValue("ChokePressure", chokes(i).ChokePressure))
        Next
        tbl.Rows.Add(row)

        row = tbl.NewRow()
        row.Item(0) = ResourcesProperty.Property_ChokeTemperature & "(" & XmlUtility.GetUnitString("Temperature") & ")"
        For i As Integer = 0 To chokes.Count - 1
            row.Item(i + 1) = FlarenetEditBox.ProcessValue((chokes(i)).FormatValue("ChokeTemperature", chokes(i).ChokeTemperature))
        Next
        tbl.Rows.Add(row)

        row = tbl.NewRow()
        row.Item(0) = ResourcesProperty.Property_ChokeVelocity & "(" & XmlUtility.GetUnitString("Velocity") & ")"
        For i As Integer = 0 To chokes.Count - 1
            row.Item(i + 1) = FlarenetEditBox.ProcessValue((chokes(i)).FormatValue("ChokeVelocity", chokes(i).ChokeVelocity))
        Next
        tbl.Rows.Add(row)

        row = tbl.NewRow()
        row.Item(0) = ResourcesProperty.Property_ChokeRhoV2 & "(" & XmlUtility.GetUnitString("RVS") & ")"
        For i As Integer = 0 To chokes.Count - 1
            row.Item(i + 1) = FlarenetEditBox.ProcessValue((chokes(i)).FormatValue("ChokeRhoV2", chokes(i).ChokeRhoV2))
        Next
        tbl.Rows.Add(row)
        Me.m_UnitOperationObject.IsInEditMode = wasInEditMode
        Return tbl
    End Function

    ''' <summary>
    ''' A choke whose inlet is this orifice is labelled throat-to-upstream or throat-to-downstream
    ''' by matching its outlet against the connection names, checking upstream first. Any other
    ''' case, including an outlet that matches neither, falls back to the generic internal-choke
    ''' label.
    ''' </summary>
    Public Function GetChokeLocation(ByVal chokeres As ChokeResultData) As String
        Dim sOrifice As OrificePlate = CType(Me.m_UnitOperationObject, OrificePlate)

        If chokeres.InletOpName.Equals(sOrifice.Name) Then
            If chokeres.OutletOpName.Equals(sOrifice.GetConnectionObjectByPosition(ConnectionPosition.Upstream).Name) Then
                Return ResourcesProperty.Property_Throat2Upstream
            ElseIf chokeres.OutletOpName.Equals(sOrifice.GetConnectionObjectByPosition(ConnectionPosition.Downstream).Name) Then
                Return ResourcesProperty.Property_Throat2Downstream
            End If
        End If

        Return ResourcesProperty.Property_InternalChoke
    End Function

End Class
