Imports System.Windows
Imports FlarenetFramework

''' <summary>
''' Edits one scenario, or several at once (multiple edit: the name box is hidden, "*" boxes keep
''' each scenario's own value). OK saves and raises NodeUpdated once per scenario.
''' </summary>
Public Class ScenarioEditor
    Inherits FormBase

    Public Sub New(scenarios As List(Of BaseObject))
        MyBase.New(scenarios)
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        If IsMultipleEdit Then
            FlarenetEditBoxName.Visibility = Visibility.Collapsed
            InitializeControlsWhenMultipleEdit(GetAllEditBoxes())
        Else
            InitializeControls()
        End If
    End Sub

    Protected Overrides Sub OnContentRendered(e As EventArgs)
        MyBase.OnContentRendered(e)
        MarkPropertyAsValid(String.Empty, True)
    End Sub

    Private Sub UltraButtonOK_Click(sender As Object, e As RoutedEventArgs) Handles UltraButtonOK.Click
        Dim message As String = String.Empty
        If IsMultipleEdit Then
            For Each scen In m_Nodes
                message.AppendLine(SaveWhenMultipleEdit(scen, GetAllEditBoxes()))
            Next
        Else
            message = SaveValues()
        End If
        If Not String.IsNullOrEmpty(message) Then
            MessageBox.Show(message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        For Each scen In m_Nodes
            OnNodeUpdated(scen)
        Next
        DialogResult = True
    End Sub

End Class
