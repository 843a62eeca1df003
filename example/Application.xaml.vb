Imports System.Windows
Imports FlarenetFramework

''' <summary>
''' Sets up the program with a new case, as the host does, and opens the documentation editor on it, as for a new case.
''' </summary>
Class Application

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)
        FlarenetApplication.Instance.DefaultPreferences.LoadSettings()
        FlarenetApplication.Instance.NewCase()

        ' A new case starts with its documentation, then the component manager.
        Dim editor As New WpfDialogs.DocumentationEditor(isNewCase:=True)
        editor.ShowDialog()
        Shutdown()
    End Sub

End Class
