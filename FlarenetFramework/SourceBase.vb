Namespace FlarenetFramework

    ''' <summary>
    ''' A source of flow (relief or control valve). Minimal here, for NodeManager; its data in a
    ''' scenario is Scenario.GetSourceData(UID).
    ''' </summary>
    Partial Public Class SourceBase
        Inherits UnitOperationBase
    End Class

End Namespace
