Namespace FnetUtilities

    ''' <summary>Opens a written report with the program the system associates with its file type.</summary>
    Public Class OpenFileHelp

        Public Shared Sub OpenTextFile(path As String)
            Open(path)
        End Sub

        Public Shared Sub OpenPDFFile(path As String)
            Open(path)
        End Sub

        Private Shared Sub Open(path As String)
            Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
        End Sub

    End Class

End Namespace
