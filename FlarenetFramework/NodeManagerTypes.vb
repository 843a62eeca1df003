Namespace FlarenetFramework

    ' Minimal declarations of node kinds that NodeManager tests for and offers in its menu; the
    ' tasks that bring in their editors complete them.

    Partial Public Class ControlValve
        Inherits SourceBase
    End Class

    Partial Public Class ReliefValve
        Inherits SourceBase
    End Class

End Namespace
