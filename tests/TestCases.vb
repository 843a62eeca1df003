Imports FlarenetFramework

''' <summary>Cases the tests start from.</summary>
Friend Module TestCases

    ''' <summary>A new case with methane (16), ethane (30) and propane (44), all paraffins.</summary>
    Friend Function NewCaseWithParaffins() As FlarenetCase
        Dim c = FlarenetApplication.Instance.NewCase()
        For Each pair In {("Methane", 16.0), ("Ethane", 30.0), ("Propane", 44.0)}
            Dim comp As New Component(False, pair.Item1) With {.Type = "Paraffin"}
            comp.MolWt.InternalValue = pair.Item2
            c.CompManager.Add(comp)
        Next
        Return c
    End Function

End Module
