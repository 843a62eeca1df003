Namespace FlarenetFramework

    ''' <summary>
    ''' A control valve letting fluid down into the network. Its per-scenario data (inlet pressure
    ''' and temperature, flow, allowable back pressure, fluid) is its SrcData.
    ''' </summary>
    Partial Public Class ControlValve
        Inherits SourceBase

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(ControlValve))
        End Function

    End Class

End Namespace
