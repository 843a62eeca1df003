Namespace FlarenetFramework

    ''' <summary>
    ''' One flowsheet node and its links. Nodes link to pipes and pipes to nodes. A node keeps two
    ''' sets of links: the saved set, which the linked nodes mirror, and the editing set, which
    ''' AddConnection and RemoveConnectionAt change and every read shows. Outside an editor both
    ''' sets are equal; SaveConnectionsFromEditingToSaved commits the edits (and the other ends),
    ''' SaveConnectionsFromSavedToEditing drops them.
    ''' </summary>
    Public MustInherit Class UnitOperationBase
        Inherits BaseObject

        Private ReadOnly m_Name As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("Name", String.Empty) With {.Required = True})
        Private ReadOnly m_Location As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("Location", String.Empty))
        Private ReadOnly m_Ignore As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("Ignore", False))
        Private m_Saved As New Dictionary(Of ConnectionPosition, ConnectionInfo)
        Private m_Editing As New Dictionary(Of ConnectionPosition, ConnectionInfo)

        Public Property Name As String
            Get
                Return m_Name.Value
            End Get
            Set(value As String)
                m_Name.Value = value
            End Set
        End Property

        Public Property Location As String
            Get
                Return m_Location.Value
            End Get
            Set(value As String)
                m_Location.Value = value
            End Set
        End Property

        ''' <summary>The node is left out of the calculation.</summary>
        Public Property Ignore As Boolean
            Get
                Return m_Ignore.Value
            End Get
            Set(value As Boolean)
                m_Ignore.Value = value
            End Set
        End Property

        ''' <summary>The node's identity, kept by Clone.</summary>
        Public ReadOnly Property UID As Guid = Guid.NewGuid()

        ''' <summary>
        ''' An editor holds the node: links committed by other nodes then reach only its saved set,
        ''' so its pending edits stay until it commits or drops them.
        ''' </summary>
        Public Property IsInEditMode As Boolean

        ''' <summary>The solver's internal choke points of this node.</summary>
        Public ReadOnly Property InternalChokeResObjs As New List(Of ChokeResultData)

        Public Overrides Function ToString() As String
            Return Name
        End Function

#Region "Connections"

        ''' <summary>The node's positions, in the order Upstream, Downstream, Branch.</summary>
        Public Overridable Function GetAllConnectionPositions() As List(Of ConnectionPosition)
            Return New List(Of ConnectionPosition) From {ConnectionPosition.Upstream, ConnectionPosition.Downstream}
        End Function

        Public Function GetConnectionPositionName(pos As ConnectionPosition) As String
            Return FnetResources.ResourceHelper.GetString(pos.ToString())
        End Function

        ''' <summary>The editing set: position → link.</summary>
        Public ReadOnly Property ConnectionDictionary As IDictionary(Of ConnectionPosition, ConnectionInfo)
            Get
                Return m_Editing
            End Get
        End Property

        ''' <summary>The link at pos; Nothing when unconnected.</summary>
        Public Function GetConnectionInfoByPosition(pos As ConnectionPosition) As ConnectionInfo
            Dim info As ConnectionInfo = Nothing
            m_Editing.TryGetValue(pos, info)
            Return info
        End Function

        Public Function GetConnectionObjectByPosition(pos As ConnectionPosition) As UnitOperationBase
            Dim info = GetConnectionInfoByPosition(pos)
            Return If(info Is Nothing, Nothing, info.ParentUnitOperation)
        End Function

        ''' <summary>The links, in position order.</summary>
        Public Function GetAllConnectedConnections() As List(Of ConnectionInfo)
            Return GetAllConnectionPositions().Where(Function(p) m_Editing.ContainsKey(p)).Select(Function(p) m_Editing(p)).ToList()
        End Function

        ''' <summary>Links pos (editing set) to info's node at info's position.</summary>
        Public Sub AddConnection(pos As ConnectionPosition, info As ConnectionInfo)
            m_Editing(pos) = info
        End Sub

        Public Sub RemoveConnectionAt(pos As ConnectionPosition)
            m_Editing.Remove(pos)
        End Sub

        ''' <summary>Drops the edits: the editing set becomes the saved set again.</summary>
        Public Sub SaveConnectionsFromSavedToEditing()
            m_Editing = New Dictionary(Of ConnectionPosition, ConnectionInfo)(m_Saved)
        End Sub

        ''' <summary>Commits the edits: released nodes drop their end, newly linked nodes take theirs.</summary>
        Public Sub SaveConnectionsFromEditingToSaved()
            For Each pair In m_Saved
                Dim info = GetConnectionInfoByPosition(pair.Key)
                If info Is Nothing OrElse info.ParentUnitOperation IsNot pair.Value.ParentUnitOperation OrElse info.Position <> pair.Value.Position Then
                    pair.Value.ParentUnitOperation.DropLink(pair.Value.Position, Me)
                End If
            Next
            For Each pair In m_Editing
                pair.Value.ParentUnitOperation.SetLink(pair.Value.Position, New ConnectionInfo(pair.Key, Me))
            Next
            m_Saved = New Dictionary(Of ConnectionPosition, ConnectionInfo)(m_Editing)
        End Sub

        ''' <summary>
        ''' The nodes that may connect at pos: those of the other kind (pipes for a node, nodes for a
        ''' pipe), not linked to this node elsewhere, with a free position for it. The node linked
        ''' at pos is always one of them.
        ''' </summary>
        Public Function GetAvailableConnectionObjects(pos As ConnectionPosition) As IList(Of UnitOperationBase)
            Dim current = GetConnectionObjectByPosition(pos)
            Return FlarenetApplication.Instance.GetUnitOps().Where(Function(n) n Is current OrElse
                ((TypeOf n Is Pipe) <> (TypeOf Me Is Pipe) AndAlso Not m_Editing.Values.Any(Function(i) i.ParentUnitOperation Is n) AndAlso
                 n.GetAvailableConnectionPositionNamesTable(Me).Rows.Count > 0)).ToList()
        End Function

        ''' <summary>This node's positions that are free or linked to forNode: "Text" (name), "Value" (Integer position).</summary>
        Public Function GetAvailableConnectionPositionNamesTable(forNode As UnitOperationBase) As DataTable
            Dim table As New DataTable()
            table.Columns.Add("Text", GetType(String))
            table.Columns.Add("Value", GetType(Integer))
            For Each pos In GetAllConnectionPositions()
                Dim node = GetConnectionObjectByPosition(pos)
                If node Is Nothing OrElse node Is forNode Then table.Rows.Add(GetConnectionPositionName(pos), CInt(pos))
            Next
            Return table
        End Function

        ''' <summary>Commits the end at pos made by the other node; a node that held this end lets go.</summary>
        Private Sub SetLink(pos As ConnectionPosition, info As ConnectionInfo)
            Dim previous As ConnectionInfo = Nothing
            If m_Saved.TryGetValue(pos, previous) AndAlso previous.ParentUnitOperation IsNot info.ParentUnitOperation Then
                previous.ParentUnitOperation.DropLink(previous.Position, Me)
            End If
            StoreLink(pos, info)
        End Sub

        ''' <summary>Drops the end at pos when it links to node.</summary>
        Private Sub DropLink(pos As ConnectionPosition, node As UnitOperationBase)
            Dim info As ConnectionInfo = Nothing
            If m_Saved.TryGetValue(pos, info) AndAlso info.ParentUnitOperation Is node Then StoreLink(pos, Nothing)
        End Sub

        ''' <summary>Writes a committed end: the saved set, and the editing set unless an editor holds the node.</summary>
        Private Sub StoreLink(pos As ConnectionPosition, info As ConnectionInfo)
            For Each links In If(IsInEditMode, {m_Saved}, {m_Saved, m_Editing})
                If info Is Nothing Then links.Remove(pos) Else links(pos) = info
            Next
        End Sub

        ''' <summary>Unlinks the node from every node it links to (it is leaving the case).</summary>
        Friend Sub DisconnectAll()
            For Each info In m_Saved.Values.ToList()
                info.ParentUnitOperation.DropLink(info.Position, Me)
            Next
            m_Saved.Clear()
            m_Editing.Clear()
        End Sub

#End Region

#Region "Connection boxes by name"

        ''' <summary>The node linked upstream; set to a node to link it at its first free position, or to nothing to unlink.</summary>
        Public Property UpstreamNodeValue As Object
            Get
                Return GetConnectionObjectByPosition(ConnectionPosition.Upstream)
            End Get
            Set(value As Object)
                SetNodeAt(ConnectionPosition.Upstream, value)
            End Set
        End Property

        ''' <summary>The position (Integer) on the upstream node; set to move the link there, or to nothing to unlink.</summary>
        Public Property UpstreamNodeAt As Object
            Get
                Return GetPositionOnNode(ConnectionPosition.Upstream)
            End Get
            Set(value As Object)
                SetPositionOnNode(ConnectionPosition.Upstream, value)
            End Set
        End Property

        Public Property DownstreamNodeValue As Object
            Get
                Return GetConnectionObjectByPosition(ConnectionPosition.Downstream)
            End Get
            Set(value As Object)
                SetNodeAt(ConnectionPosition.Downstream, value)
            End Set
        End Property

        Public Property DownstreamNodeAt As Object
            Get
                Return GetPositionOnNode(ConnectionPosition.Downstream)
            End Get
            Set(value As Object)
                SetPositionOnNode(ConnectionPosition.Downstream, value)
            End Set
        End Property

        Public Property BranchNodeValue As Object
            Get
                Return GetConnectionObjectByPosition(ConnectionPosition.Branch)
            End Get
            Set(value As Object)
                SetNodeAt(ConnectionPosition.Branch, value)
            End Set
        End Property

        Public Property BranchNodeAt As Object
            Get
                Return GetPositionOnNode(ConnectionPosition.Branch)
            End Get
            Set(value As Object)
                SetPositionOnNode(ConnectionPosition.Branch, value)
            End Set
        End Property

        Private Function GetPositionOnNode(pos As ConnectionPosition) As Object
            Dim info = GetConnectionInfoByPosition(pos)
            Return If(info Is Nothing, Nothing, CObj(CInt(info.Position)))
        End Function

        Private Sub SetNodeAt(pos As ConnectionPosition, value As Object)
            Dim node = TryCast(value, UnitOperationBase)
            If node Is GetConnectionObjectByPosition(pos) Then Return
            RemoveConnectionAt(pos)
            If node Is Nothing Then Return
            Dim free = node.GetAvailableConnectionPositionNamesTable(Me)
            If free.Rows.Count > 0 Then AddConnection(pos, New ConnectionInfo(CType(free.Rows(0)("Value"), ConnectionPosition), node))
        End Sub

        Private Sub SetPositionOnNode(pos As ConnectionPosition, value As Object)
            Dim info = GetConnectionInfoByPosition(pos)
            If value Is Nothing OrElse IsDBNull(value) Then
                RemoveConnectionAt(pos)
            ElseIf info IsNot Nothing AndAlso CInt(info.Position) <> CInt(value) Then
                AddConnection(pos, New ConnectionInfo(CType(CInt(value), ConnectionPosition), info.ParentUnitOperation))
            End If
        End Sub

#End Region

#Region "Copies"

        ''' <summary>A copy with its own values and link sets; same UID.</summary>
        Public Overrides Function Clone() As Object
            Dim copy = DirectCast(MyBase.Clone(), UnitOperationBase)
            copy.m_Saved = New Dictionary(Of ConnectionPosition, ConnectionInfo)(m_Saved)
            copy.m_Editing = New Dictionary(Of ConnectionPosition, ConnectionInfo)(m_Editing)
            Return copy
        End Function

        ''' <summary>
        ''' Copies source's inputs (not its results). With keepIdentity (restoring a snapshot) the
        ''' name, UID and links come too; without, this node keeps its own.
        ''' </summary>
        Public Overridable Sub CopyFrom(source As UnitOperationBase, Optional keepIdentity As Boolean = True)
            Dim ownName = Name
            CopyValuesFrom(source)
            If keepIdentity Then
                _UID = source.UID
                m_Saved = New Dictionary(Of ConnectionPosition, ConnectionInfo)(source.m_Saved)
                m_Editing = New Dictionary(Of ConnectionPosition, ConnectionInfo)(source.m_Editing)
            Else
                Name = ownName
            End If
        End Sub

#End Region

    End Class

End Namespace
