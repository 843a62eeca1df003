Imports System.Windows
Imports FlarenetFramework

''' <summary>
''' Sets up the program with a new case, as the host does, and opens the documentation editor on it.
''' </summary>
Class Application

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)
        FlarenetApplication.Instance.NewCase()

        Dim editor As New WpfDialogs.DocumentationEditor()
        editor.ShowDialog()
        Shutdown()
    End Sub

End Class
