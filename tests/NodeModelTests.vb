Imports FlarenetFramework

''' <summary>The node graph, node copies, flare tip curves and the case's node list.</summary>
<Collection("FlarenetApplication")>
Public Class NodeModelTests

    ''' <summary>
    ''' m_App is the shared singleton that every test in the collection uses.
    ''' </summary>
    Private ReadOnly m_App As FlarenetApplication = FlarenetApplication.Instance
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets its own freshly
    ''' created case.
    ''' </summary>
    Private ReadOnly m_Case As FlarenetCase = FlarenetApplication.Instance.NewCase()

    Private Function Create(Of T As UnitOperationBase)() As T
        ' With both flags True the node joins the case's list returned by GetUnitOps; a later test
        ' shows that False, False leaves it out.
        Return DirectCast(m_App.CreateNewUnitOperationObject(Me, GetType(T), True, True), T)
    End Function

    ''' <summary>Links node's pos to pipe's pipeEnd and commits, as an editor's OK does.</summary>
    Private Shared Sub Link(node As UnitOperationBase, pos As ConnectionPosition, pipe As Pipe, pipeEnd As ConnectionPosition)
        ' AddConnection changes only the editing set. The save that follows commits it to the
        ' saved set, and only then does the pipe show the link back.
        node.AddConnection(pos, New ConnectionInfo(pipeEnd, pipe))
        node.SaveConnectionsFromEditingToSaved()
    End Sub

    ' --- What may connect where ---

    <Fact>
    Public Sub Available_NodesOfferPipesWithAFreeEnd()
        Dim c = Create(Of Connector)()
        Dim t = Create(Of Tee)()
        Dim p1 = Create(Of Pipe)()
        Dim p2 = Create(Of Pipe)()
        ' Before any link, a node is offered only pipes, and a pipe is offered only nodes, each in
        ' creation order.
        Assert.Equal(New UnitOperationBase() {p1, p2}, c.GetAvailableConnectionObjects(ConnectionPosition.Upstream))
        Assert.Equal(New UnitOperationBase() {c, t}, p1.GetAvailableConnectionObjects(ConnectionPosition.Upstream))

        Link(c, ConnectionPosition.Upstream, p1, ConnectionPosition.Downstream)
        ' Linked elsewhere: not offered at another position; the linked node stays offered at its own.
        Assert.Equal(New UnitOperationBase() {p2}, c.GetAvailableConnectionObjects(ConnectionPosition.Downstream))
        ' At its own position the connector is still offered p1, so the end it already holds stays
        ' choosable.
        Assert.Equal(New UnitOperationBase() {p1, p2}, c.GetAvailableConnectionObjects(ConnectionPosition.Upstream))
        ' The pipe's free ends for another node, and for the node holding one.
        Assert.Equal(New Object() {CInt(ConnectionPosition.Upstream)}, p1.GetAvailableConnectionPositionNamesTable(t).Rows.Cast(Of DataRow).Select(Function(r) r("Value")).ToArray())
        ' For the node that holds one end, both of p1's positions are listed: its own end and the
        ' free one.
        Assert.Equal(2, p1.GetAvailableConnectionPositionNamesTable(c).Rows.Count)

        ' With the tee's Branch on p1's upstream end, both ends of p1 are now held.
        Link(t, ConnectionPosition.Branch, p1, ConnectionPosition.Upstream)
        Dim other = Create(Of Connector)()
        ' A new connector is offered only p2, because p1 has no free end left.
        Assert.Equal(New UnitOperationBase() {p2}, other.GetAvailableConnectionObjects(ConnectionPosition.Upstream))
        Assert.Same(t, p1.GetConnectionObjectByPosition(ConnectionPosition.Upstream))
    End Sub

    ' --- Saved and editing sets ---

    <Fact>
    Public Sub Edits_StayPendingUntilCommittedAndRollBackOnCancel()
        Dim c = Create(Of Connector)()
        Dim p1 = Create(Of Pipe)()
        ' Edit mode is turned on first and the editing set is loaded from the saved one, the same
        ' order an editor uses when it opens.
        c.IsInEditMode = True
        c.SaveConnectionsFromSavedToEditing()
        c.AddConnection(ConnectionPosition.Upstream, New ConnectionInfo(ConnectionPosition.Downstream, p1))
        ' The node already reports the pending link, but the pipe does not until the edit is
        ' committed.
        Assert.Same(p1, c.GetConnectionObjectByPosition(ConnectionPosition.Upstream))
        Assert.Null(p1.GetConnectionObjectByPosition(ConnectionPosition.Downstream))

        ' Cancel: the editing set is reloaded from the saved one.
        c.SaveConnectionsFromSavedToEditing()
        Assert.Null(c.GetConnectionObjectByPosition(ConnectionPosition.Upstream))
        ' After the reload the editing set is empty again, because nothing had been committed.
        Assert.Empty(c.GetAllConnectedConnections())

        ' OK: committed, and the pipe mirrors the link.
        c.AddConnection(ConnectionPosition.Upstream, New ConnectionInfo(ConnectionPosition.Downstream, p1))
        ' Edit mode is turned off before the commit, as an OK would do.
        c.IsInEditMode = False
        c.SaveConnectionsFromEditingToSaved()
        ' The pipe's back link names the connector as parent and records the connector's own
        ' position, Upstream.
        Dim back = p1.GetConnectionInfoByPosition(ConnectionPosition.Downstream)
        Assert.Same(c, back.ParentUnitOperation)
        Assert.Equal(ConnectionPosition.Upstream, back.Position)
        ' Reloading from the saved set shows the committed link survives into a new edit.
        c.SaveConnectionsFromSavedToEditing()
        Assert.Same(p1, c.GetConnectionObjectByPosition(ConnectionPosition.Upstream))
    End Sub

    <Fact>
    Public Sub RemoveAndReAdd_ReleasesAndRetakesThePipeEnd()
        Dim c = Create(Of Connector)()
        Dim p1 = Create(Of Pipe)()
        Link(c, ConnectionPosition.Upstream, p1, ConnectionPosition.Downstream)

        ' Removing and re-adding the same link before a commit leaves the pipe end held by the
        ' connector.
        c.RemoveConnectionAt(ConnectionPosition.Upstream)
        c.AddConnection(ConnectionPosition.Upstream, New ConnectionInfo(ConnectionPosition.Downstream, p1))
        c.SaveConnectionsFromEditingToSaved()
        Assert.Same(c, p1.GetConnectionObjectByPosition(ConnectionPosition.Downstream))

        ' A removal followed by a commit releases the pipe end.
        c.RemoveConnectionAt(ConnectionPosition.Upstream)
        c.SaveConnectionsFromEditingToSaved()
        Assert.Null(p1.GetConnectionObjectByPosition(ConnectionPosition.Downstream))

        ' Relinking to the pipe's other end takes only that end; the downstream end stays free.
        Link(c, ConnectionPosition.Upstream, p1, ConnectionPosition.Upstream)
        Assert.Same(c, p1.GetConnectionObjectByPosition(ConnectionPosition.Upstream))
        Assert.Null(p1.GetConnectionObjectByPosition(ConnectionPosition.Downstream))
    End Sub

    <Fact>
    Public Sub Commit_MovingOrTakingAnEndReleasesTheOldHolder()
        Dim c = Create(Of Connector)()
        Dim t = Create(Of Tee)()
        Dim p1 = Create(Of Pipe)()
        Dim p2 = Create(Of Pipe)()
        Link(c, ConnectionPosition.Upstream, p1, ConnectionPosition.Downstream)

        c.RemoveConnectionAt(ConnectionPosition.Upstream)
        ' Moving the connector from p1 to p2 in one edit frees p1's end at the commit.
        Link(c, ConnectionPosition.Upstream, p2, ConnectionPosition.Downstream)
        Assert.Null(p1.GetConnectionObjectByPosition(ConnectionPosition.Downstream))
        Assert.Same(c, p2.GetConnectionObjectByPosition(ConnectionPosition.Downstream))

        ' The tee takes p2's end from the connector, which then loses its link.
        Link(t, ConnectionPosition.Upstream, p2, ConnectionPosition.Downstream)
        ' Each pipe end has one holder: when the tee takes p2's end, the connector's link is
        ' cleared.
        Assert.Same(t, p2.GetConnectionObjectByPosition(ConnectionPosition.Downstream))
        Assert.Null(c.GetConnectionObjectByPosition(ConnectionPosition.Upstream))
    End Sub

    <Fact>
    Public Sub ConnectionProperties_ByName_FollowTheEditingSet()
        Dim o = Create(Of OrificePlate)()
        Dim p1 = Create(Of Pipe)()
        ' Editors set connections through property names. Setting UpstreamNodeValue links the
        ' pipe, and UpstreamNodeAt starts at the pipe's Upstream end.
        o.SetPropertyValue("UpstreamNodeValue", p1)
        Assert.Same(p1, o.UpstreamNodeValue)
        Assert.Equal(CInt(ConnectionPosition.Upstream), o.UpstreamNodeAt)
        ' Changing UpstreamNodeAt changes the pipe-end position stored in the ConnectionInfo.
        o.SetPropertyValue("UpstreamNodeAt", CInt(ConnectionPosition.Downstream))
        Assert.Equal(ConnectionPosition.Downstream, o.GetConnectionInfoByPosition(ConnectionPosition.Upstream).Position)
        ' DBNull.Value, as a cleared grid cell gives, removes the link, and both properties then
        ' read Nothing.
        o.SetPropertyValue("UpstreamNodeValue", DBNull.Value)
        Assert.Null(o.UpstreamNodeValue)
        Assert.Null(o.UpstreamNodeAt)
    End Sub

    ' --- Copies ---

    <Fact>
    Public Sub Clone_HasOwnValuesAndLinks()
        Dim t = Create(Of Tee)()
        Dim p1 = Create(Of Pipe)()
        Link(t, ConnectionPosition.Upstream, p1, ConnectionPosition.Downstream)
        ' The clone keeps the UID, but its Theta, Name and links are its own; removing the copy's
        ' link leaves the tee still linked to p1.
        Dim copy = DirectCast(t.Clone(), Tee)
        Assert.Equal(t.UID, copy.UID)
        copy.Theta.Value = 45
        copy.Name = "Copy"
        copy.RemoveConnectionAt(ConnectionPosition.Upstream)
        Assert.Equal(90, t.Theta.Value)
        Assert.NotEqual("Copy", t.Name)
        Assert.Same(p1, t.GetConnectionObjectByPosition(ConnectionPosition.Upstream))
        ' PropertyByName on the clone returns the clone's own Theta.
        Assert.Same(copy.Theta, copy.PropertyByName("Theta"))
    End Sub

    <Fact>
    Public Sub CopyFrom_RestoresASnapshotOfTheTipAndItsCurves()
        Dim tip = Create(Of FlareTip)()
        Dim p1 = Create(Of Pipe)()
        Link(tip, ConnectionPosition.Upstream, p1, ConnectionPosition.Downstream)
        tip.Diameter.Value = 300
        ' A snapshot is taken into a new FlareTip, the same way an editor would keep a copy for
        ' Cancel. It gets the same UID but distinct curve objects.
        Dim snapshot As New FlareTip()
        snapshot.CopyFrom(tip)
        Assert.Equal(tip.UID, snapshot.UID)
        Assert.NotSame(tip.Curves(0), snapshot.Curves(0))

        tip.Name = "Changed"
        tip.Diameter.Value = 500
        tip.UseCurves = True
        tip.Curves(0).Points(0).PresDrop.Value = 7
        tip.Curves.Add(New DpCurve(tip) With {.MolWt = 44})
        tip.RemoveConnectionAt(ConnectionPosition.Upstream)
        ' Editing a point on the live tip leaves the snapshot's point at 0.
        Assert.Equal(0, snapshot.Curves(0).Points(0).PresDrop.Value)

        ' Restoring from the snapshot brings back the name, the diameter, UseCurves, the single
        ' curve, its point value and the link to p1.
        tip.CopyFrom(snapshot)
        Assert.Equal(snapshot.Name, tip.Name)
        Assert.Equal(300, tip.Diameter.Value, 9)
        Assert.False(tip.UseCurves)
        Assert.Equal(1, tip.Curves.Count)
        Assert.Equal(0, tip.Curves(0).Points(0).PresDrop.Value)
        Assert.Same(p1, tip.GetConnectionObjectByPosition(ConnectionPosition.Upstream))
        tip.Curves(0).MolWt = 16
        ' The snapshot's curve keeps its MolWt of 28, so the restore copied the curves rather than
        ' sharing them.
        Assert.Equal(28, snapshot.Curves(0).MolWt)
    End Sub

    <Fact>
    Public Sub CopyFrom_AnotherNodeKeepsNameUidAndLinks()
        Dim a = Create(Of OrificePlate)()
        Dim b = Create(Of OrificePlate)()
        Dim p1 = Create(Of Pipe)()
        Link(b, ConnectionPosition.Downstream, p1, ConnectionPosition.Upstream)
        a.Diameter.Value = 80
        a.Method = en_PressureLossMethod.Transition
        Dim name = b.Name
        Dim uid = b.UID
        ' With False as the second argument, b takes a's values but keeps its own name, UID and
        ' link to p1.
        b.CopyFrom(a, False)
        Assert.Equal(80, b.Diameter.Value, 9)
        Assert.Equal(en_PressureLossMethod.Transition, b.Method)
        Assert.Equal(name, b.Name)
        Assert.Equal(uid, b.UID)
        Assert.Same(p1, b.GetConnectionObjectByPosition(ConnectionPosition.Downstream))
    End Sub

    ' --- Flare tip curves ---

    <Fact>
    Public Sub CurvePoints_AreNotNegativeAndUniqueInTheirCurve()
        ' A new FlareTip starts with one curve that already holds one point.
        Dim tip As New FlareTip()
        Dim curve = tip.Curves(0)
        Dim first = curve.Points(0)
        Dim second As New DpCurvePt(curve)
        curve.Points.Add(second)
        first.MassFlow.Value = 1000
        Assert.NotEqual("", second.Validate("MassFlow", -1.0, 0))
        Assert.NotEqual("", second.Validate("PresDrop", -0.5, 0))
        ' Repeating an existing mass flow in the same curve is refused.
        Assert.NotEqual("", second.Validate("MassFlow", 1000.0, 0))
        Assert.Equal("", second.Validate("MassFlow", 2000.0, 0))
        ' A point's own current value does not count as a duplicate of itself.
        Assert.Equal("", first.Validate("MassFlow", 1000.0, 0))
        ' Another curve may use the same mass flow.
        Dim other As New DpCurve(tip)
        Dim point As New DpCurvePt(other)
        other.Points.Add(point)
        ' Uniqueness is checked only within a curve, so another curve of the same tip may reuse
        ' 1000.
        Assert.Equal("", point.Validate("MassFlow", 1000.0, 0))
    End Sub

    <Fact>
    Public Sub CurveMolWts_AreUniqueInTheTipAndAtLeastTwo()
        Dim tip As New FlareTip()
        Dim curve As New DpCurve(tip) With {.MolWt = 44}
        tip.Curves.Add(curve)
        ' A MolWt already used by another curve of the same tip is refused, and so is 1.5, which
        ' is below two.
        Assert.NotEqual("", curve.Validate("MolWt", tip.Curves(0).MolWt, 0))
        Assert.NotEqual("", curve.Validate("MolWt", 1.5, 0))
        Assert.Equal("", curve.Validate("MolWt", 58.0, 0))
    End Sub

    ' --- The case's nodes ---

    <Fact>
    Public Sub Create_NamesUniquelyAndGivesSourcesDataInEveryScenario()
        ' A second scenario is added before any node is created, so the source-data check below
        ' covers more than one scenario.
        m_Case.ScenManager.AddScenario(m_Case.ScenManager.CreateScenario(Nothing, True))
        Dim t1 = Create(Of Tee)()
        Dim t2 = Create(Of Tee)()
        Dim prefix = t1.GetTypeDisplayName()
        ' Names follow "<type display name> N" with a counter per type: the first tee is 1 and the
        ' second is 2.
        Assert.Equal(prefix & " 1", t1.Name)
        Assert.Equal(prefix & " 2", t2.Name)
        ' The case holds only this test's nodes, in creation order.
        Assert.Equal(New UnitOperationBase() {t1, t2}, m_App.GetUnitOps())
        Assert.True(m_Case.IsDirty)
        ' The count is per type, so the first FlowBleed is numbered 1 even though two tees came
        ' before it.
        Assert.Equal("Flow Bleed 1", Create(Of FlowBleed)().Name)

        Dim valve = Create(Of ControlValve)()
        For Each scen In m_App.GetScenarios()
            ' A new ControlValve gets source data in every scenario, and none of it is marked
            ' Ignored.
            Assert.False(scen.GetSourceData(valve.UID).Ignored)
        Next
        Dim loose = DirectCast(m_App.CreateNewUnitOperationObject(Me, GetType(Connector), False, False), UnitOperationBase)
        Assert.DoesNotContain(loose, m_App.GetUnitOps())
    End Sub

    <Fact>
    Public Sub Remove_TakesNodeOutAndReleasesItsPipes()
        Dim t = Create(Of Tee)()
        Dim p1 = Create(Of Pipe)()
        Dim valve = Create(Of ReliefValve)()
        Link(t, ConnectionPosition.Branch, p1, ConnectionPosition.Downstream)
        ' IsDirty is cleared so that the check below shows the removal itself sets it.
        m_Case.IsDirty = False

        ' Removing the node takes it out of the list and clears the link on both sides, so neither
        ' the pipe nor the tee refers to the other.
        m_App.RemoveUnitOperationObject(Me, t, False, False)
        Assert.DoesNotContain(t, m_App.GetUnitOps())
        Assert.Null(p1.GetConnectionObjectByPosition(ConnectionPosition.Downstream))
        Assert.Null(t.GetConnectionObjectByPosition(ConnectionPosition.Branch))
        Assert.True(m_Case.IsDirty)

        m_App.RemoveUnitOperationObject(Me, valve, False, False)
        ' Once the relief valve is removed, its source data is gone from the scenario, and the
        ' lookup throws KeyNotFoundException rather than returning Nothing.
        Assert.Throws(Of KeyNotFoundException)(Function() m_App.GetCurrentScenario().GetSourceData(valve.UID))
    End Sub

    ' --- Node rules ---

    <Fact>
    Public Sub Tee_TakesItsAngleFromThePreferences()
        ' A new Tee reads its Theta default from the case's preferences when it is constructed.
        m_App.GetPreferences().DefaultTee.Value = 60
        Assert.Equal(60, New Tee().Theta.Value, 9)
        ' 200 degrees is refused.
        Assert.NotEqual("", New Tee().Validate("Theta", 200.0, 0))
    End Sub

End Class
