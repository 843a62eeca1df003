' Provides the shared base for editor windows that edit one or several unit operations, including
' the connection editing and results summary those windows use. The constructors make the first
' node m_UnitOperationObject. For a single node they also put it in edit mode and bind it as
' DataContext. OnClosing reverts connection edits unless m_closeFromCancel has been cleared.
' InitialFlarenetEditBoxAsConnectionComboBox must run before the selection handler, because it
' fills the node and position boxes and stores the remembered upstream, downstream and branch
' nodes the handler compares against. GetSummaryDataTable builds a per-connection grid of pipe
' results that HighLightedViolation colours by row and column, while the initialization and
' validation overrides handle coupled fields during multi-edit.
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Media
Imports FlarenetFramework
Imports FnetResources
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events


Public MustInherit Class FormEditorBase
    Inherits FormBase

    ''' <summary>
    ''' Raised through the OnNodeUpdated helpers, always with a list of nodes, even when only one
    ''' node changed.
    ''' </summary>
    Public Event NodeUpdated(ByVal sender As Object, ByVal nodes As List(Of UnitOperationBase))
    Protected m_UnitOperationObject As UnitOperationBase
    ''' <summary>
    ''' Starts True, so any close counts as a cancel and reverts connections unless a derived editor
    ''' sets it False before closing.
    ''' </summary>
    Protected m_closeFromCancel As Boolean = True


    ''' <summary>
    ''' Wraps the single node in a one-element list so both constructors share the same setup.
    ''' </summary>
    Public Sub New(ByVal p_Node As UnitOperationBase)
        Me.New(New List(Of UnitOperationBase)(New UnitOperationBase() {p_Node}))
    End Sub


    ''' <summary>
    ''' The list must not be empty, because the first node always becomes m_UnitOperationObject.
    ''' Only a single-node edit sets IsInEditMode and DataContext. In multi-edit DataContext stays
    ''' unset, which OnInitialized and OnFlarenetEditBoxValidating test for.
    ''' </summary>
    Public Sub New(ByVal p_Nodes As List(Of UnitOperationBase))
        MyBase.New(New List(Of BaseObject)(p_Nodes.Cast(Of BaseObject)))

        m_UnitOperationObject = p_Nodes(0)

        If (p_Nodes.Count = 1) Then
            m_UnitOperationObject.IsInEditMode = True
            DataContext = m_UnitOperationObject
        End If
    End Sub

    ''' <summary>
    ''' Reverting happens before the base close so the node's editing connections match the saved
    ''' ones again. Edit mode is cleared only for single-node edits, because only that case set it.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        If (m_closeFromCancel = True) Then
            RestoreData()
            FlarenetFramework.FlarenetApplication.Instance.CurrentCase.ScenManager.EnableDirty()
        End If

        MyBase.OnClosing(e)

        If Not IsMultipleEdit Then m_UnitOperationObject.IsInEditMode = False
    End Sub

    Protected Sub OnNodeUpdated(ByVal node As UnitOperationBase)
        Dim nodes As New List(Of UnitOperationBase)
        nodes.Add(node)
        OnNodeUpdated(nodes)
    End Sub

    Protected Sub OnNodeUpdated(ByVal nodes As List(Of UnitOperationBase))
        RaiseEvent NodeUpdated(Me, nodes)
    End Sub

    ''' <summary>
    ''' Copies the saved connections into the editing set first, so the boxes show the stored state.
    ''' Each node box gets the candidates for its position and the currently connected node, which
    ''' is also remembered in the matching field. Each position box is enabled only when a node is
    ''' connected; it is then filled from that node's available position names and given the current
    ''' connection's position as an integer. Any box passed as Nothing is skipped.
    ''' </summary>
    Protected Sub InitialFlarenetEditBoxAsConnectionComboBox(ByVal startEditBox As FlarenetEditBox, ByVal startAtEditBox As FlarenetEditBox, ByVal endEditBox As FlarenetEditBox, ByVal endAtEditBox As FlarenetEditBox, ByVal branchEditBox As FlarenetEditBox, ByVal branchAtEditBox As FlarenetEditBox)
        m_UnitOperationObject.SaveConnectionsFromSavedToEditing()

        Dim oldUpstreamNode As UnitOperationBase = m_UnitOperationObject.GetConnectionObjectByPosition(ConnectionPosition.Upstream)
        Dim oldDownstreamNode As UnitOperationBase = m_UnitOperationObject.GetConnectionObjectByPosition(ConnectionPosition.Downstream)
        Dim oldBranchNode As UnitOperationBase = m_UnitOperationObject.GetConnectionObjectByPosition(ConnectionPosition.Branch)


        If startEditBox IsNot Nothing Then
            startEditBox.DataSource = m_UnitOperationObject.GetAvailableConnectionObjects(ConnectionPosition.Upstream)
            startEditBox.Value = oldUpstreamNode
            Me.oldUpstreamNode = oldUpstreamNode
        End If

        If endEditBox IsNot Nothing Then
            endEditBox.DataSource = m_UnitOperationObject.GetAvailableConnectionObjects(ConnectionPosition.Downstream)
            endEditBox.Value = oldDownstreamNode
            Me.oldDownstreamNode = oldDownstreamNode
        End If

        If branchEditBox IsNot Nothing Then
            branchEditBox.DataSource = m_UnitOperationObject.GetAvailableConnectionObjects(ConnectionPosition.Branch)
            branchEditBox.Value = oldBranchNode
            Me.oldBranchNode = oldBranchNode
        End If

        If startAtEditBox IsNot Nothing Then
            If oldUpstreamNode IsNot Nothing Then
                startAtEditBox.IsEnabled = True
                startAtEditBox.DataSource = TextValuePair.GetCollectionFromDataTable(oldUpstreamNode.GetAvailableConnectionPositionNamesTable(m_UnitOperationObject))
                startAtEditBox.DisplayMember = "Text"
                startAtEditBox.ValueMember = "Value"
                startAtEditBox.Value = CInt(m_UnitOperationObject.GetConnectionInfoByPosition(ConnectionPosition.Upstream).Position)
            Else
                startAtEditBox.IsEnabled = False
            End If
        End If

        If endAtEditBox IsNot Nothing Then
            If oldDownstreamNode IsNot Nothing Then
                endAtEditBox.IsEnabled = True
                endAtEditBox.DataSource = TextValuePair.GetCollectionFromDataTable(oldDownstreamNode.GetAvailableConnectionPositionNamesTable(m_UnitOperationObject))
                endAtEditBox.DisplayMember = "Text"
                endAtEditBox.ValueMember = "Value"
                endAtEditBox.Value = CInt(m_UnitOperationObject.GetConnectionInfoByPosition(ConnectionPosition.Downstream).Position)
            Else
                endAtEditBox.IsEnabled = False
            End If
        End If

        If branchAtEditBox IsNot Nothing Then
            If oldBranchNode IsNot Nothing Then
                branchAtEditBox.IsEnabled = True
                branchAtEditBox.DataSource = TextValuePair.GetCollectionFromDataTable(oldBranchNode.GetAvailableConnectionPositionNamesTable(m_UnitOperationObject))
                branchAtEditBox.DisplayMember = "Text"
                branchAtEditBox.ValueMember = "Value"
                branchAtEditBox.Value = CInt(m_UnitOperationObject.GetConnectionInfoByPosition(ConnectionPosition.Branch).Position)
            Else
                branchAtEditBox.IsEnabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Last node chosen for each position. The selection handler compares against these to tell a
    ''' real node change from a repeat or a position-only change.
    ''' </summary>
    Private oldUpstreamNode, oldDownstreamNode, oldBranchNode As UnitOperationBase

    ''' <summary>
    ''' Handles a change in any of the six boxes, working on the node box and position box pair that
    ''' the sender belongs to.
    ''' </summary>
    Protected Sub FlarenetEditBoxConnectionComboBoxSelectionChanged(ByVal sender As FlarenetEditBox, ByVal startEditBox As FlarenetEditBox, ByVal startAtEditBox As FlarenetEditBox, ByVal endEditBox As FlarenetEditBox, ByVal endAtEditBox As FlarenetEditBox, ByVal branchEditBox As FlarenetEditBox, ByVal branchAtEditBox As FlarenetEditBox)
        ' Defaults to the upstream pair. For example, if sender is endAtEditBox, the downstream
        ' pair, position and remembered node are used instead, so sender may be either box of a
        ' pair.
        Dim otherEditBox As FlarenetEditBox = startEditBox
        Dim otherCPEditBox As FlarenetEditBox = startAtEditBox
        Dim changedPosition As ConnectionPosition = ConnectionPosition.Upstream
        Dim oldOtherNode As UnitOperationBase = oldUpstreamNode

        If sender.Equals(endEditBox) OrElse sender.Equals(endAtEditBox) Then
            otherEditBox = endEditBox
            otherCPEditBox = endAtEditBox
            changedPosition = ConnectionPosition.Downstream
            oldOtherNode = oldDownstreamNode
        ElseIf sender.Equals(branchEditBox) OrElse sender.Equals(branchAtEditBox) Then
            otherEditBox = branchEditBox
            otherCPEditBox = branchAtEditBox
            changedPosition = ConnectionPosition.Branch
            oldOtherNode = oldBranchNode
        End If

        Dim changedEditBoxNode As UnitOperationBase = TryCast(otherEditBox.Value, UnitOperationBase)

        ' Anything in the node box that is not a unit operation is normalised to DBNull.
        If (changedEditBoxNode Is Nothing AndAlso otherEditBox.Value IsNot DBNull.Value) Then
            otherEditBox.Value = DBNull.Value
        End If

        ' Only a newly chosen node in the node box itself reloads the position list. The first
        ' row's Value is selected, or Nothing when the node offers no positions. A change made in
        ' the position box keeps the user's choice.
        If (sender.Equals(otherEditBox) AndAlso changedEditBoxNode IsNot Nothing) AndAlso changedEditBoxNode IsNot oldOtherNode Then
            Dim availableCPs As DataTable = changedEditBoxNode.GetAvailableConnectionPositionNamesTable(m_UnitOperationObject)
            otherCPEditBox.DataSource = TextValuePair.GetCollectionFromDataTable(changedEditBoxNode.GetAvailableConnectionPositionNamesTable(m_UnitOperationObject))
            otherCPEditBox.DisplayMember = "Text"
            otherCPEditBox.ValueMember = "Value"
            otherCPEditBox.Value = If(availableCPs.Rows.Count > 0, CObj(CInt(availableCPs.Rows(0)("Value"))), Nothing)
        ElseIf changedEditBoxNode Is Nothing AndAlso changedEditBoxNode IsNot oldOtherNode Then
            If otherCPEditBox.DataSource IsNot Nothing Then otherCPEditBox.DataSource = Nothing
            If otherCPEditBox.Value IsNot Nothing Then otherCPEditBox.Value = Nothing
        End If

        ' Only node-box changes update the remembered node, so later position-box changes still
        ' compare against it.
        If sender.Equals(startEditBox) Then
            oldUpstreamNode = changedEditBoxNode
        ElseIf sender.Equals(endEditBox) Then
            oldDownstreamNode = changedEditBoxNode
        ElseIf sender.Equals(branchEditBox) Then
            oldBranchNode = changedEditBoxNode
        End If

        ' A chosen position with a node replaces the connection at this slot by removing and then
        ' adding it. No position removes the connection. A position with no node leaves the
        ' connection unchanged.
        If otherCPEditBox.Value IsNot Nothing Then
            Dim otherChangedPosition As ConnectionPosition = CType(otherCPEditBox.Value, ConnectionPosition)
            If changedEditBoxNode IsNot Nothing Then
                m_UnitOperationObject.RemoveConnectionAt(changedPosition)
                m_UnitOperationObject.AddConnection(changedPosition, New ConnectionInfo(otherChangedPosition, changedEditBoxNode))
            End If
        Else
            m_UnitOperationObject.RemoveConnectionAt(changedPosition)
        End If

        ' The position box is usable only while a connection exists at this slot after the update.
        otherCPEditBox.IsEnabled = (m_UnitOperationObject.GetConnectionObjectByPosition(changedPosition) IsNot Nothing)

        ' The other positions' candidate lists are requeried because the new connection can change
        ' what they may offer. The changed slot's list is left alone so the box being edited keeps
        ' its source.
        If changedPosition <> ConnectionPosition.Upstream AndAlso startEditBox IsNot Nothing Then startEditBox.DataSource = m_UnitOperationObject.GetAvailableConnectionObjects(ConnectionPosition.Upstream)
        If changedPosition <> ConnectionPosition.Downstream AndAlso endEditBox IsNot Nothing Then endEditBox.DataSource = m_UnitOperationObject.GetAvailableConnectionObjects(ConnectionPosition.Downstream)
        If changedPosition <> ConnectionPosition.Branch AndAlso branchEditBox IsNot Nothing Then branchEditBox.DataSource = m_UnitOperationObject.GetAvailableConnectionObjects(ConnectionPosition.Branch)
    End Sub

    ''' <summary>
    ''' The base restore only reloads the saved connections into the editing set; overrides can
    ''' revert more. OnClosing calls this only while m_closeFromCancel is True.
    ''' </summary>
    Protected Overridable Sub RestoreData()
        m_UnitOperationObject.SaveConnectionsFromSavedToEditing()
    End Sub

    ''' <summary>
    ''' Builds one Property column plus one column per connection position name. It then adds an
    ''' internal-diameter row and one row per name in OverallPropertyDisplayNameList. Columns 1, 2
    ''' and 3 are filled from the upstream, downstream and branch pipes respectively, so the table
    ''' needs that many position columns when those connections exist.
    ''' </summary>
    Protected Function GetSummaryDataTable() As DataTable
        ' Edit mode is switched off while the table is read, and the earlier value is put back
        ' before both returns.
        Dim wasInEditMode As Boolean = m_UnitOperationObject.IsInEditMode
        m_UnitOperationObject.IsInEditMode = False

        Dim endColumn As New List(Of String)
        Dim endTable As New DataTable

        endColumn.Add("Property")
        Dim connctionPList As List(Of ConnectionPosition) = m_UnitOperationObject.GetAllConnectionPositions()

        For Each cb As ConnectionPosition In connctionPList
            endColumn.Add(m_UnitOperationObject.GetConnectionPositionName(cb))
        Next

        For Each str As String In endColumn
            endTable.Columns.Add(str, GetType(String))
        Next

        Dim connectedlist As List(Of ConnectionInfo) = m_UnitOperationObject.GetAllConnectedConnections
        If connectedlist IsNot Nothing AndAlso connectedlist.Count > 0 Then
            Dim upStreamInfo As ConnectionInfo = Nothing
            Dim downStreamInfo As ConnectionInfo = Nothing
            Dim branchInfo As ConnectionInfo = Nothing

            If (m_UnitOperationObject.ConnectionDictionary.ContainsKey(ConnectionPosition.Upstream)) Then
                upStreamInfo = m_UnitOperationObject.ConnectionDictionary.Item(ConnectionPosition.Upstream)
            End If
            If (m_UnitOperationObject.ConnectionDictionary.ContainsKey(ConnectionPosition.Downstream)) Then
                downStreamInfo = m_UnitOperationObject.ConnectionDictionary.Item(ConnectionPosition.Downstream)
            End If
            If (m_UnitOperationObject.ConnectionDictionary.ContainsKey(ConnectionPosition.Branch)) Then
                branchInfo = m_UnitOperationObject.ConnectionDictionary.Item(ConnectionPosition.Branch)
            End If


            AddNewRowToTable(endTable, upStreamInfo, downStreamInfo, branchInfo)


            ' The result of the first present connection, checked in upstream, downstream, branch
            ' order, supplies the units for the row labels. If that pipe has no result, the method
            ' returns Nothing instead of a table.
            Dim pipeResult As Result = CType(If(If(upStreamInfo, downStreamInfo), branchInfo).ParentUnitOperation, Pipe).ResObj
            If pipeResult Is Nothing Then
                m_UnitOperationObject.IsInEditMode = wasInEditMode
                Return Nothing
            End If
            Dim resultType As Type = GetType(Result)


            ' Each listed name must be a public instance property of Result, because the row
            ' builder reads it by name from every connected pipe's result.
            For Each strProperty As String In OverallPropertyDisplayNameList()
                Dim prop As PropertyInfo = resultType.GetProperty(strProperty, BindingFlags.Instance Or BindingFlags.Public)
                AddNewRowToTable(prop, endTable, upStreamInfo, downStreamInfo, branchInfo, pipeResult)
            Next
        Else
            ' Without connections, Nothing is passed for every source, so each row gets only its
            ' label.
            Dim resultType As Type = GetType(Result)

            For Each strProperty As String In OverallPropertyDisplayNameList()
                Dim prop As PropertyInfo = resultType.GetProperty(strProperty, BindingFlags.Instance Or BindingFlags.Public)
                AddNewRowToTable(prop, endTable, Nothing, Nothing, Nothing, Nothing)
            Next
        End If

        m_UnitOperationObject.IsInEditMode = wasInEditMode
        Return endTable
    End Function

    ''' <summary>
    ''' Row order matters. After the diameter row these give record indexes 1 to 11, so Temperature
    ''' is 6, Velocity 7, MachNo 8 and RhoV2 9, which HighLightedViolation relies on.
    ''' </summary>
    Private Function OverallPropertyDisplayNameList() As List(Of String)
        Return (New List(Of String)() From {"MassFlow", "RatedFlow", "MolarFlow", "PresProp", "PresTotal", "Temperature", "Velocity", "MachNo", "RhoV2", "Energy", "SPL"})
    End Function

    ''' <summary>
    ''' Fills the first summary row with each connected pipe's formatted InternalDiameter. Cells for
    ''' absent connections stay empty.
    ''' </summary>
    Private Sub AddNewRowToTable(ByVal endTable As DataTable, ByVal upInfo As ConnectionInfo, ByVal endInfo As ConnectionInfo, ByVal branchInfo As ConnectionInfo)
        Dim endRow As DataRow = endTable.NewRow
        endRow(0) = ResourcesProperty.Property_InternalDiameter & "(" & XmlUtility.GetUnitString("SmallLength") & ")"

        If upInfo IsNot Nothing Then
            Dim up As Pipe = upInfo.ParentUnitOperation
            endRow(1) = FlarenetEditBox.ProcessValue(up.FormatValue("InternalDiameter", up.InternalDiameter))
        End If

        If endInfo IsNot Nothing Then
            Dim endSide As Pipe = endInfo.ParentUnitOperation
            endRow(2) = FlarenetEditBox.ProcessValue(endSide.FormatValue("InternalDiameter", endSide.InternalDiameter))
        End If

        If branchInfo IsNot Nothing Then
            Dim branch As Pipe = branchInfo.ParentUnitOperation
            endRow(3) = FlarenetEditBox.ProcessValue(branch.FormatValue("InternalDiameter", branch.InternalDiameter))
        End If

        endTable.Rows.Add(endRow)
    End Sub

    Public Sub AddNewRowToTable(ByVal pi As PropertyInfo, ByVal endTable As DataTable, ByVal upInfo As ConnectionInfo, ByVal endInfo As ConnectionInfo, ByVal branchInfo As ConnectionInfo, ByVal res As Result)
        ' Plain properties are read directly. Indexed ones are read at the connection's Position
        ' minus one; for example, a connection at Position 2 reads index 1 of that property on the
        ' connected pipe's result.
        If pi.GetIndexParameters().Length = 0 Then
            Dim endRow As DataRow = endTable.NewRow
            ' The label is built from res, which is Nothing when the summary has no connections.
            endRow(0) = FlarenetEditBox.GetPropertyWithUnits(pi.Name, res)

            If upInfo IsNot Nothing Then
                Dim up As Result = CType(upInfo.ParentUnitOperation, Pipe).ResObj
                endRow(1) = FlarenetEditBox.ProcessValue(up.FormatValue(pi.Name, up.GetType().GetProperty(pi.Name).GetValue(up, Nothing)))
            End If

            If endInfo IsNot Nothing Then
                Dim endSide As Result = CType(endInfo.ParentUnitOperation, Pipe).ResObj
                endRow(2) = FlarenetEditBox.ProcessValue(endSide.FormatValue(pi.Name, endSide.GetType().GetProperty(pi.Name).GetValue(endSide, Nothing)))
            End If

            If branchInfo IsNot Nothing Then
                Dim branch As Result = CType(branchInfo.ParentUnitOperation, Pipe).ResObj
                endRow(3) = FlarenetEditBox.ProcessValue(branch.FormatValue(pi.Name, branch.GetType().GetProperty(pi.Name).GetValue(branch, Nothing)))
            End If

            endTable.Rows.Add(endRow)
        Else
            Dim endRow As DataRow = endTable.NewRow
            endRow(0) = FlarenetEditBox.GetPropertyWithUnits(pi.Name, res)

            If upInfo IsNot Nothing Then
                Dim up As Result = CType(upInfo.ParentUnitOperation, Pipe).ResObj
                endRow(1) = FlarenetEditBox.ProcessValue(up.FormatValue(pi.Name, up.GetType().GetProperty(pi.Name).GetValue(up, New Object() {upInfo.Position - 1})))
            End If

            If endInfo IsNot Nothing Then
                Dim endSide As Result = CType(endInfo.ParentUnitOperation, Pipe).ResObj
                endRow(2) = FlarenetEditBox.ProcessValue(endSide.FormatValue(pi.Name, endSide.GetType().GetProperty(pi.Name).GetValue(endSide, New Object() {endInfo.Position - 1})))
            End If

            If branchInfo IsNot Nothing Then
                Dim branch As Result = CType(branchInfo.ParentUnitOperation, Pipe).ResObj
                endRow(3) = FlarenetEditBox.ProcessValue(branch.FormatValue(pi.Name, branch.GetType().GetProperty(pi.Name).GetValue(branch, New Object() {branchInfo.Position - 1})))
            End If

            endTable.Rows.Add(endRow)
        End If
    End Sub

    ''' <summary>
    ''' Colours a summary cell red when the connected pipe's result flags a problem for that row.
    ''' Columns 1 and 3 (upstream, branch) read the flag arrays at index 1, and column 2
    ''' (downstream) at index 0. Rows 6 to 9 match Temperature, Velocity, MachNo and RhoV2 in the
    ''' summary table; other rows, or cells without a connection, are never highlighted.
    ''' </summary>
    Protected Sub HighLightedViolation(ByVal e As InitializeCellValuePresenterEventArgs)
        Dim highlight As Boolean = False
        Dim td As ScenarioData = FlarenetApplication.Instance.CurrentCase.CurrentScenario
        Dim connectedPipe As Pipe = Nothing
        Dim targetNodeInfo As ConnectionInfo = Nothing
        Dim index As Integer

        If e.CellValuePresenter.Field.Index = 1 Then
            If m_UnitOperationObject.ConnectionDictionary.ContainsKey(ConnectionPosition.Upstream) Then
                targetNodeInfo = m_UnitOperationObject.ConnectionDictionary.Item(ConnectionPosition.Upstream)
                index = 1
            End If
        ElseIf e.CellValuePresenter.Field.Index = 2 Then
            If m_UnitOperationObject.ConnectionDictionary.ContainsKey(ConnectionPosition.Downstream) Then
                targetNodeInfo = m_UnitOperationObject.ConnectionDictionary.Item(ConnectionPosition.Downstream)
                index = 0
            End If
        ElseIf e.CellValuePresenter.Field.Index = 3 Then
            If m_UnitOperationObject.ConnectionDictionary.ContainsKey(ConnectionPosition.Branch) Then
                targetNodeInfo = m_UnitOperationObject.ConnectionDictionary.Item(ConnectionPosition.Branch)
                index = 1
            End If
        End If

        If targetNodeInfo IsNot Nothing Then
            connectedPipe = targetNodeInfo.ParentUnitOperation

            If (e.CellValuePresenter.Record.Index = 6) Then
                highlight = connectedPipe.ResObj.ProbTemp(index)
            ElseIf (e.CellValuePresenter.Record.Index = 7) Then
                ' The Velocity row is flagged when either ProbVelVap or ProbVelLiq is set, and the
                ' MachNo row when either ProbChoked or ProbMachNo is set.
                highlight = IIf(connectedPipe.ResObj.ProbVelVap(index) OrElse connectedPipe.ResObj.ProbVelLiq(index), True, False)
            ElseIf (e.CellValuePresenter.Record.Index = 8) Then
                highlight = IIf(connectedPipe.ResObj.ProbChoked(index) OrElse connectedPipe.ResObj.ProbMachNo(index), True, False)
            ElseIf (e.CellValuePresenter.Record.Index = 9) Then
                highlight = connectedPipe.ResObj.ProbRhoV2(index)
            End If
        End If

        If highlight Then e.CellValuePresenter.Foreground = Brushes.Red
    End Sub

    ''' <summary>
    ''' Numeric values equal to -32767.0 become an empty string. Other Double values are formatted
    ''' in the current culture with the format found for propertyName, and everything else is
    ''' returned unchanged.
    ''' </summary>
    Protected Function ProcessValue(ByVal val As Object, ByVal propertyName As String) As Object
        If val IsNot Nothing AndAlso IsNumeric(val) Then
            If val = -32767.0 Then
                val = ""
            Else
                If Not String.IsNullOrEmpty(propertyName) AndAlso val.GetType().Equals(GetType(Double)) Then
                    Dim format As String = GetComplexFormat(propertyName.Split("."c))
                    val = CDbl(val).ToString(format, System.Globalization.CultureInfo.CurrentCulture)
                End If
            End If
        End If
        Return val
    End Function

    ''' <summary>
    ''' Resolves a format from a dotted property path. One part uses DataContext's type name as the
    ''' section. Two parts starting with SrcData or Composition use the SourceData or Composition
    ''' section. Three parts starting with SrcData drop that prefix and retry, so
    ''' SrcData.Composition.X becomes Composition.X. Unmatched paths give an empty format, which
    ''' Double.ToString treats as general formatting.
    ''' </summary>
    Private Function GetComplexFormat(ByVal plist() As String) As String
        Dim formatString As String = String.Empty

        If plist.Length = 3 Then
            If String.Compare(plist(0), "SrcData", True) = 0 Then
                formatString = GetComplexFormat(New String() {plist(1), plist(2)})
            End If
        ElseIf plist.Length = 2 Then
            If String.Compare(plist(0), "SrcData", True) = 0 Then
                formatString = XmlUtility.GetFormat("SourceData", plist(1))
            ElseIf String.Compare(plist(0), "Composition", True) = 0 Then
                formatString = XmlUtility.GetFormat("Composition", plist(1))
            End If
        ElseIf plist.Length = 1 Then
            formatString = XmlUtility.GetFormat(DataContext.GetType.Name, plist(0))
        End If

        Return formatString
    End Function

    ''' <summary>
    ''' In multi-edit, registers each coupled property group of the first node under the group's
    ''' key, but only when every property in it has an edit box. A missing box stops the search and
    ''' the group is dropped. SingleOrDefault throws if two boxes share a PropertyName.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)


        If TryCast(DataContext, BaseObject) Is Nothing And IsMultipleEdit Then
            Dim obj As BaseObject = m_Nodes(0)

            For Each kvp As KeyValuePair(Of String, String()) In obj.CoupledProperties

                Dim editBoxes As New List(Of FlarenetEditBox)

                For Each propertyName As String In kvp.Value

                    Dim ce As FlarenetEditBox = GetAllEditBoxes.SingleOrDefault(Function(eb As FlarenetEditBox) eb.PropertyName = propertyName)

                    If ce Is Nothing Then
                        Exit For
                    End If

                    editBoxes.Add(ce)
                Next

                If kvp.Value.Count() = editBoxes.Count() Then
                    coupledEditBoxGroups.Add(kvp.Key, editBoxes)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Multi-edit only: validates the edited box against each node in turn, stops at the first
    ''' error and then sets the result. A value of "*" is not validated unless the box belongs to a
    ''' coupled group and the node is a pipe.
    ''' </summary>
    Protected Overrides Sub OnFlarenetEditBoxValidating(ByVal sender As Object, ByVal e As ValidatingEventArgs)
        MyBase.OnFlarenetEditBoxValidating(sender, e)

        Dim obj As BaseObject = TryCast(DataContext, BaseObject)
        Dim errorMsg As String = String.Empty

        If obj Is Nothing And IsMultipleEdit Then
            For Each d As BaseObject In m_Nodes
                Dim pipeNode As Pipe = Nothing
                Dim node As BaseObject = d
                Dim currentEB As FlarenetEditBox = CType(e.Source, FlarenetEditBox)

                Dim matchingGroups = coupledEditBoxGroups.Where(Function(pp) pp.Value.Contains(currentEB))
                If TypeOf node Is Pipe Then
                    pipeNode = CType(node, Pipe)
                    ' Pipes are marked as in multiple edit only while they are being validated and
                    ' are reset afterwards.
                    pipeNode.SetEditIsMutipleStatus(True)
                    If pipeNode IsNot Nothing Then
                        If (matchingGroups.Count > 0) Then
                            errorMsg = ValidateData(node, currentEB)
                        Else
                            'Multiple edit only, validate non * only
                            ' Validate the data entry in FlarenetEditBox
                            If currentEB.Value <> "*" Then
                                errorMsg = ValidateData(node, currentEB)
                            End If
                        End If
                        pipeNode.SetEditIsMutipleStatus(False)
                    End If
                Else
                    ' All other should validate non * only
                    If currentEB.Value <> "*" Then
                        errorMsg = ValidateData(node, currentEB)
                    End If
                End If

                ' If any error already found, ignore rest iteration
                If Not String.IsNullOrEmpty(errorMsg) Then
                    Exit For
                End If
            Next
            e.ValidationResult = New System.Windows.Controls.ValidationResult(String.IsNullOrEmpty(errorMsg), errorMsg)
        End If
    End Sub

End Class
