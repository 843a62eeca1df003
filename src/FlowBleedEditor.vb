' Edits one or several unit operation nodes in a dialog that has connection boxes, an ignore box
' and an end-summary grid. The constructor hands the nodes to the base editor. OnInitialized then
' picks a mode from IsMultipleEdit. In multiple edit, the name, connection and ignore boxes are
' hidden, and the base helpers fill the rest. In single edit, the grid and connection combo boxes
' are set up, and clicks on the connection and ignore boxes are blocked while the case is dynamic.
' The OK click validates and saves, then notifies the update, and closes only when no message text
' came back.
Imports System.Collections.Generic
Imports System.Data
Imports FlarenetFramework
Imports FnetResources
Imports FnetUtilities
Imports Infragistics.Windows
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors

Partial Public Class FlowBleedEditor
    Inherits FormEditorBase
    ''' <summary>
    ''' Passes the edited nodes to the base editor before the XAML controls are created.
    ''' </summary>
    Public Sub New(ByVal p_Nodes As List(Of UnitOperationBase))
        MyBase.New(p_Nodes)
        Me.InitializeComponent()
    End Sub

    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)
        ' Hidden rather than Collapsed keeps the layout space of these boxes, so the boxes left
        ' visible do not move. These boxes describe one specific node.
        If IsMultipleEdit Then
            FlarenetEditBoxName.Visibility = System.Windows.Visibility.Hidden
            FlarenetEditBoxUpstreamNode.Visibility = System.Windows.Visibility.Hidden
            FlarenetEditBoxUpstreamNodeAt.Visibility = System.Windows.Visibility.Hidden
            FlarenetEditBoxDownstreamNode.Visibility = System.Windows.Visibility.Hidden
            FlarenetEditBoxDownstreamNodeAt.Visibility = System.Windows.Visibility.Hidden
            FlarenetEditBoxIgnore.Visibility = System.Windows.Visibility.Hidden
            Me.InitializeControlsWhenMultipleEdit(GetAllEditBoxes())
        Else
            Me.InitializeControls()
            ' PreviewMouseDown tunnels before the box handles the click, so CheckDynamicMode can
            ' cancel the click first.
            AddHandler FlarenetEditBoxUpstreamNode.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxUpstreamNodeAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxDownstreamNode.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxDownstreamNodeAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler FlarenetEditBoxIgnore.PreviewMouseDown, AddressOf CheckDynamicMode
        End If
    End Sub

    Private Sub CheckDynamicMode(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Setting e.Handled stops the mouse press from reaching the box, so connections and the
        ' ignore flag cannot be changed while the current case is in dynamic mode. The message
        ' tells the user why nothing happened.
        If (FlarenetApplication.Instance.CurrentCase.IsDynamicMode) Then
            MsgBox(ResourcesMessage.Message_Flowsheet_Dynamic_Ignore)
            e.Handled = True
        End If
    End Sub

    Private Sub UltraButtonOK_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles UltraButtonOK.Click
        Dim result As String = String.Empty
        If Me.IsMultipleEdit Then
            ' Each node is saved against the same set of edit boxes, and then one update
            ' notification covers all the nodes.
            For Each node As BaseObject In Me.m_Nodes
                result.AppendLine(SaveWhenMultipleEdit(node, GetAllEditBoxes()))
            Next
            OnNodeUpdated(New List(Of UnitOperationBase)(Me.m_Nodes.Cast(Of UnitOperationBase)()))
        Else
            ' Validation runs first, and then the node leaves edit mode and its editing
            ' connections are copied to the saved ones before SaveValues. OnNodeUpdated therefore
            ' sees the committed state.
            result.AppendLine(ValidateData(m_UnitOperationObject, GetAllEditBoxes()))
            m_UnitOperationObject.IsInEditMode = False
            m_UnitOperationObject.SaveConnectionsFromEditingToSaved()
            result.AppendLine(SaveValues())
            OnNodeUpdated(m_UnitOperationObject)
        End If

        ' If any message text came back, it is shown as an error and the dialog stays open.
        ' Otherwise the close is marked as not from cancel and the dialog closes with a true
        ' result.
        If (Not String.IsNullOrEmpty(result)) Then
            System.Windows.MessageBox.Show(result, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        Else
            m_closeFromCancel = False
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Protected Overrides Sub InitializeControls()
        ' The grid and the connection combo boxes are prepared before the base class initializes
        ' the remaining controls.
        InitialGrid()
        Me.InitialFlarenetEditBoxAsConnectionComboBox(FlarenetEditBoxUpstreamNode, FlarenetEditBoxUpstreamNodeAt, FlarenetEditBoxDownstreamNode, FlarenetEditBoxDownstreamNodeAt, Nothing, Nothing)
        MyBase.InitializeControls()
    End Sub

    Private Sub InitialGrid()
        UltraGridEndSummary.DataSource = GetSummaryDataTable().DefaultView
        CustomizeGrid(UltraGridEndSummary)
    End Sub

    ''' <summary>
    ''' Any of the four connection boxes can raise this. The sender and all four boxes are passed
    ''' on, so the shared helper can adjust the related combo boxes. The last two slots are not used
    ''' in this editor.
    ''' </summary>
    Private Sub FlarenetEditBoxUpstreamNode_ComboBoxSelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlarenetEditBoxUpstreamNode.ValueChanged, FlarenetEditBoxUpstreamNodeAt.ValueChanged, FlarenetEditBoxDownstreamNode.ValueChanged, FlarenetEditBoxDownstreamNodeAt.ValueChanged
        Me.FlarenetEditBoxConnectionComboBoxSelectionChanged(CType(sender, FlarenetEditBox), FlarenetEditBoxUpstreamNode, FlarenetEditBoxUpstreamNodeAt, FlarenetEditBoxDownstreamNode, FlarenetEditBoxDownstreamNodeAt, Nothing, Nothing)
    End Sub

    Private Sub UltraGridEndSummary_InitializeCellValuePresenter(sender As Object, e As InitializeCellValuePresenterEventArgs) Handles UltraGridEndSummary.InitializeCellValuePresenter
        ' Cells holding DBNull are skipped, so HighLightedViolation only inspects cells that have
        ' a value.
        If (Not TypeOf e.CellValuePresenter.Value Is System.DBNull) Then
            Me.HighLightedViolation(e)
        End If
    End Sub

End Class
