Namespace FlarenetFramework

    ''' <summary>The importers create and recognise relief valves; the valve model completes the class.</summary>
    Partial Public Class ReliefValve
        Inherits SourceBase
    End Class

    ''' <summary>The importers create and recognise control valves; the valve model completes the class.</summary>
    Partial Public Class ControlValve
        Inherits SourceBase
    End Class

End Namespace
