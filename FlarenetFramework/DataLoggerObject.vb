Namespace FlarenetFramework

    ''' <summary>A data logger of the dynamic run.</summary>
    Public Class DataLoggerObject

        Public Property Name As String

    End Class

End Namespace
