Imports FlarenetFramework

''' <summary>
''' Jobs that edit or check the case, through the model calls their code makes: the flow bleed
''' editor's save, registering a hypothetical component and the model check after an
''' import.
''' </summary>
<Collection("FlarenetApplication")>
Public Class JobTestsCase

    Private ReadOnly m_App As FlarenetApplication = FlarenetApplication.Instance
    Private ReadOnly m_Case As FlarenetCase = FlarenetApplication.Instance.NewCase()

    Private Function Create(Of T As UnitOperationBase)() As T
        Return DirectCast(m_App.CreateNewUnitOperationObject(Me, GetType(T), True, True), T)
    End Function

    <Fact>
    Public Sub FlowBleedEditor_OK_ChecksThenSavesTheTypedDisplayValues()
        ' FormBase validates each box by PropertyName, then writes the dirty ones through
        ' SetPropertyValue in display units; a blank box leaves no value, a bad text is refused.
        m_Case.SetCurrentUnit(en_Units.British)
        Dim bleed = Create(Of FlowBleed)()
        Assert.Equal("", bleed.Validate("OfftakeOffset", "2204.6226", 0))
        bleed.SetPropertyValue("OfftakeOffset", "2204.6226")
        bleed.SetPropertyValue("OfftakeMaximum", "")
        bleed.SetPropertyValue("Ignore", True)
        Assert.Equal(1000.0, bleed.OfftakeOffset.InternalValue, 3)
        Assert.Equal(-32767.0, bleed.OfftakeMaximum.InternalValue)
        Assert.True(bleed.Ignore)
        Assert.Throws(Of Exceptions.DataInvalidException)(Sub() bleed.SetPropertyValue("PressureDrop", "abc"))
    End Sub

    <Fact>
    Public Sub ComponentEditor_OK_RegistersTheNewHypotheticalInEveryComposition()
        ' A new hypothetical that passes ValidateHypoData is registered with the next free ID.
        Dim methane As New Component(False, "Methane") With {.ID = 7}
        m_Case.CompManager.Add(methane)
        Dim composition = m_Case.CurrentSolver.Dynamic.PVT.BasisComposition
        Dim hypo As New Component(True, "C7*")
        hypo.MolWt.InternalValue = 100.2
        hypo.NBP.InternalValue = 98.4
        hypo.EstimateUnknown()
        hypo.ValidateHypoData()
        m_App.CreateNewComponent(hypo)
        Assert.Equal(8, hypo.ID)
        Assert.Same(hypo, m_App.GetComponents().Last())
        Assert.Equal(2, composition.FractionArray.Length)
    End Sub

    <Fact>
    Public Sub ModelCheck_ListsNamesLinksAndRefusedValues()
        ' After an import ImportWizard shows ModelCheck, which lists CurrentCase.CheckModel().
        Dim pipe = Create(Of Pipe)()
        Dim tee = Create(Of Tee)()
        tee.AddConnection(ConnectionPosition.Upstream, New ConnectionInfo(ConnectionPosition.Downstream, pipe))
        tee.SaveConnectionsFromEditingToSaved()
        Assert.Empty(m_App.CurrentCase.CheckModel())

        Dim lone = Create(Of Connector)()
        Dim valve = Create(Of ControlValve)()
        valve.AddConnection(ConnectionPosition.Upstream, New ConnectionInfo(ConnectionPosition.Upstream, pipe))
        valve.SaveConnectionsFromEditingToSaved()
        lone.Name = tee.Name
        tee.Theta.InternalValue = 200
        valve.SrcData.RatedFlow.InternalValue = 100
        valve.SrcData.MassFlow.InternalValue = 120
        Dim messages = m_App.CurrentCase.CheckModel()
        Assert.DoesNotContain(messages, Function(m) m.Contains(pipe.Name))
        Assert.Contains(messages, Function(m) m.StartsWith("2 nodes are named"))
        Assert.Contains(lone.Name & " is not connected.", messages)
        Assert.Contains(messages, Function(m) m.StartsWith(tee.Name & ": Theta"))
        Assert.Contains(messages, Function(m) m.StartsWith(valve.Name & " (" & m_App.GetCurrentScenario().Name & "): "))
    End Sub

End Class
