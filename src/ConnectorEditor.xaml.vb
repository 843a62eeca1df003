' Edits one connector node or several at once in a dialog. In multiple edit, initialization hides
' the name, upstream/downstream node, position and ignore boxes and sets up the remaining boxes
' through the base class. In single edit, it fills the summary grid, links the four endpoint combo
' boxes, and blocks clicks on the endpoint and ignore boxes while the current case is in dynamic
' mode. OK saves in the way that matches the mode and raises OnNodeUpdated. The dialog closes with
' a true result only if the collected message is empty; otherwise the message is shown as an
' error.
Imports System.Windows
Imports FlarenetFramework
Imports System.Collections.Generic
Imports Infragistics.Windows.DataPresenter.Events

Public Class ConnectorEditor
    Inherits FormEditorBase

    Public Sub New(p_Nodes As List(Of FlarenetFramework.UnitOperationBase))
        MyBase.New(p_Nodes)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        If IsMultipleEdit Then
            Me.FlarenetEditBoxName.Visibility = Windows.Visibility.Hidden
            Me.FlarenetEditBoxDownstreamNode.Visibility = Windows.Visibility.Hidden
            Me.FlarenetEditBoxDownstreamNodeAt.Visibility = Windows.Visibility.Hidden
            Me.FlarenetEditBoxUpstreamNode.Visibility = Windows.Visibility.Hidden
            Me.FlarenetEditBoxUpstreamNodeAt.Visibility = Windows.Visibility.Hidden
            Me.FlarenetEditBoxIgnore.Visibility = Windows.Visibility.Hidden
            ' Only the boxes still visible take part in multiple edit, so their values are applied
            ' to every selected node.
            Me.InitializeControlsWhenMultipleEdit(GetAllEditBoxes)
        Else
            Me.InitializeControls()
            ' PreviewMouseDown runs before the control reacts, so CheckDynamicMode can mark the
            ' event handled and cancel the click.
            AddHandler Me.FlarenetEditBoxIgnore.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxUpstreamNode.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxUpstreamNodeAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxDownstreamNode.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxDownstreamNodeAt.PreviewMouseDown, AddressOf CheckDynamicMode
        End If
    End Sub
    ''' <summary>
    ''' Occurs when user click OK button
    ''' </summary>
    Private Sub UltraButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonOK.Click
        Dim msg As String = String.Empty
        If IsMultipleEdit Then
            For Each node As BaseObject In m_Nodes
                ' Each selected node is saved on its own, with the same set of edit boxes.
                msg.AppendLine(SaveWhenMultipleEdit(node, GetAllEditBoxes))
            Next
            OnNodeUpdated(New List(Of UnitOperationBase)(m_Nodes.Cast(Of UnitOperationBase)))
        Else
            msg.AppendLine(ValidateData(m_UnitOperationObject, GetAllEditBoxes))
            ' Edit mode is ended and the editing connections are copied to the saved ones before
            ' SaveValues runs.
            m_UnitOperationObject.IsInEditMode = False
            m_UnitOperationObject.SaveConnectionsFromEditingToSaved()
            msg.AppendLine(SaveValues())
            OnNodeUpdated(m_UnitOperationObject)
        End If

        If Not String.IsNullOrEmpty(msg) Then
            Windows.MessageBox.Show(msg, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            ' Cleared just before DialogResult is set to True, so this close counts as a confirmed
            ' one.
            m_closeFromCancel = False
            DialogResult = True
            Me.Close()
        End If
    End Sub

    Protected Overrides Sub InitializeControls()
        InitialGrid()
        ' The connection combo boxes are set up before the base initialization runs.
        InitialFlarenetEditBoxAsConnectionComboBox(Me.FlarenetEditBoxUpstreamNode, Me.FlarenetEditBoxUpstreamNodeAt, Me.FlarenetEditBoxDownstreamNode, Me.FlarenetEditBoxDownstreamNodeAt, Nothing, Nothing)
        MyBase.InitializeControls()
    End Sub

    Private Sub FlarenetEditBoxUpstreamNode_ComboBoxSelectionChanged(sender As Object, e As EventArgs) Handles FlarenetEditBoxUpstreamNode.ValueChanged, FlarenetEditBoxUpstreamNodeAt.ValueChanged, FlarenetEditBoxDownstreamNode.ValueChanged, FlarenetEditBoxDownstreamNodeAt.ValueChanged
        ' All four endpoint boxes share one routine, and sender tells it which box changed.
        FlarenetEditBoxConnectionComboBoxSelectionChanged(sender, Me.FlarenetEditBoxUpstreamNode, Me.FlarenetEditBoxUpstreamNodeAt, Me.FlarenetEditBoxDownstreamNode, Me.FlarenetEditBoxDownstreamNodeAt, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Initialzie the grid control
    ''' </summary>
    Private Sub InitialGrid()
        Me.UltraGridEndSummary.DataSource = GetSummaryDataTable.DefaultView
        CustomizeGrid(Me.UltraGridEndSummary)
    End Sub
    ''' <summary>
    ''' Highlight the violation value
    ''' </summary>
    Private Sub UltraGridEndSummary_InitializeCellValuePresenter(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.InitializeCellValuePresenterEventArgs) Handles UltraGridEndSummary.InitializeCellValuePresenter
        ' Cells holding DBNull are skipped, so only cells with a value can be highlighted.
        If Not TypeOf e.CellValuePresenter.Value Is DBNull Then
            HighLightedViolation(e)
        End If
    End Sub
    Private Sub CheckDynamicMode(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' The mode is read at click time, so a change made after the dialog opened still takes
        ' effect.
        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic_Ignore)
            e.Handled = True
        End If
    End Sub
End Class
