Imports System.ComponentModel
Imports System.Xml
Imports FlarenetFramework

''' <summary>Data loggers, their variables and histories, the variables file and the scenario flags of the dynamics dialogs.</summary>
<Collection("FlarenetApplication")>
Public Class DynamicsTests

    ''' <summary>
    ''' Each call builds a new Variable, so the other tests compare separate instances; Contains and
    ''' Remove succeed only through equality by content, where the object name, the stream end in
    ''' PropertyIndex and the phase all count.
    ''' </summary>
    Private Shared Function PipeTemperature(objectName As String, streamEnd As Integer) As Variable
        Return New Variable(objectName, GetType(Pipe), "Temperature", "Temperature") With {.PropertyClass = "ResObj.", .PropertyIndex = streamEnd, .UnitType = Common.en_UnitEnum.Temperature}
    End Function

    <Fact>
    Public Sub NewLogger_NameMustBeGivenAndUnlikeTheOtherLoggers()
        ' Every test in the collection shares FlarenetApplication.Instance, so a fresh case is
        ' needed for the logger list to hold only what this test adds.
        FlarenetApplication.Instance.NewCase()
        Dim loggers = FlarenetApplication.Instance.GetSolver().Dynamic.ListDataLoggerObjects
        loggers.Add(New DataLoggerObject With {.Name = "Data Logger 1"})
        ' dl is not in the list yet, but its Name error is already non-empty because the name
        ' check compares against the loggers listed in the solver.
        Dim dl As New DataLoggerObject With {.Name = "Data Logger 1"}
        Dim errors As IDataErrorInfo = dl
        Assert.NotEqual("", errors("Name"))
        dl.Name = "Data Logger 2"
        Assert.Equal("", errors("Name"))
        ' Once dl is in the list, its own entry does not count as a clash, so Error stays empty.
        loggers.Add(dl)
        Assert.Equal("", errors.Error)
        ' A name made only of a space is refused like an empty one.
        dl.Name = " "
        Assert.NotEqual("", errors.Error)
    End Sub

    <Fact>
    Public Sub LoggedVariable_AddedOnceAndDeletedWithItsHistory()
        ' As VariablesNavigator adds and deletes: Contains finds an equal variable, Remove a fresh history of it.
        Dim logger As New DataLoggerObject With {.Name = "Data Logger 1"}
        ' There are two time points, and the history below gets one entry for each.
        logger.TimeArray.AddRange({0, 1})
        Dim v = PipeTemperature("Pipe 1", 1)
        logger.VariablesList.Add(v)
        logger.VariableHistoryList.Add(New VariableHistory With {.VariableReference = v})
        logger.VariableHistoryList(0).Histrory.AddRange({-32767, -32767})
        Assert.Contains(PipeTemperature("Pipe 1", 1), logger.VariablesList)
        ' This line and the next two checks each change one part that equality compares: the
        ' stream end, the object name, then the phase.
        Assert.DoesNotContain(PipeTemperature("Pipe 1", 2), logger.VariablesList)
        Assert.DoesNotContain(PipeTemperature("Pipe 2", 1), logger.VariablesList)
        Dim other = PipeTemperature("Pipe 1", 1)
        other.PhaseIndex = 1
        Assert.DoesNotContain(other, logger.VariablesList)

        ' Removing the variable leaves its history in place, so the history has to be removed
        ' separately, as the navigator does.
        logger.VariablesList.Remove(v)
        ' Remove returns True for a new VariableHistory built on a new but equal variable, which
        ' shows that history equality follows VariableReference.
        Assert.True(logger.VariableHistoryList.Remove(New VariableHistory With {.VariableReference = PipeTemperature("Pipe 1", 1)}))
        Assert.Empty(logger.VariablesList)
        Assert.Empty(logger.VariableHistoryList)
    End Sub

    <Fact>
    Public Sub VariablesFile_OffersTypedNamedVariables()
        ' Every flagged property has the attributes the navigator reads, a unit quantity and a display name.
        Dim doc As New XmlDocument
        doc.Load(IO.Path.GetFullPath(FnetResources.ResourceHelper.DynamicVariablesDefinitionFile))
        Dim classes = doc.SelectSingleNode("Root").ChildNodes.Cast(Of XmlElement)().ToList()
        ' The file must hold exactly these three class elements, in this order.
        Assert.Equal({"ResultOfPipe", "ResultOfFlareTip", "SourceData"}, classes.Select(Function(c) c.GetAttribute("Name")))
        ' Maps PropertyClass to the suffix of the resource key; for example, Temperature in class
        ' "ResObj.Phase." looks up "Property_TemperaturePhase". An unlisted class throws
        ' KeyNotFoundException and fails the test.
        Dim suffixes As New Dictionary(Of String, String) From {{"ResObj.", ""}, {"ResObj.Phase.", "Phase"}, {"ResObj.Phase.Composition.", "PhaseComposition"},
            {"SrcData.Composition.", "Composition"}, {"DynamicBoundary.", "DynamicBoundary"}, {"DynamicBoundary.CurrentComposition.", "DynCom"}}
        For Each p As XmlElement In doc.SelectNodes("Root/*/Property[@Flag='True']")
            ' PresTotal always takes the suffix "Calc", whatever its class.
            Dim name = p.InnerText.Trim() & If(p.InnerText.Trim() = "PresTotal", "Calc", suffixes(p.GetAttribute("PropertyClass")))
            ' The assertion treats a result equal to the key itself as a missing display name.
            Assert.NotEqual("Property_" & name, FnetResources.ResourceHelper.GetString("Property_" & name))
            ' Enum.Parse throws on a unit name that is not in en_UnitEnum, and that exception is
            ' the check.
            [Enum].Parse(GetType(Common.en_UnitEnum), p.GetAttribute("UnitType"))
            For Each flag In {"HasStreamInfo", "HasVarSpeInfo", "HasMorSpeInfo"}
                ' GetAttribute returns an empty string for a missing attribute, so Boolean.Parse
                ' throws both when a flag is absent and when it is not a boolean.
                Boolean.Parse(p.GetAttribute(flag))
            Next
            ' XMLPropertyIndex must be unique within its class, counted over all properties,
            ' flagged or not.
            Assert.Single(p.ParentNode.SelectNodes("Property[@XMLPropertyIndex='" & p.GetAttribute("XMLPropertyIndex") & "']"))
        Next
    End Sub

    <Fact>
    Public Sub Scenario_HasActiveDynamicSources_WhenASourceIsNotIgnored()
        Dim s = FlarenetApplication.Instance.NewCase().CurrentScenario
        Assert.False(s.HasActiveDynamicSources)
        ' Creating a source gives the current scenario source data that is not ignored, so the
        ' case now has an active source.
        Dim src = DirectCast(FlarenetApplication.Instance.CreateNewUnitOperationObject(Nothing, GetType(SourceBase), True, False), SourceBase)
        Assert.True(s.HasActiveDynamicSources)
        ' Ignoring the only source in this scenario clears the flag again.
        s.GetSourceData(src.UID).Ignored = True
        Assert.False(s.HasActiveDynamicSources)
    End Sub

End Class
