Imports System.Windows
Imports FlarenetFramework
Imports System.ComponentModel

''' <summary>
''' For a new case, the dialog cannot be closed until OK is pressed, and OK then opens the
''' ComponentManager.
''' </summary>
Public Class DocumentationEditor
    Inherits FormBase

    Private _isNewCase As Boolean
    Private _isConfirmed As Boolean

#Region "Constructor"

    Public Sub New(Optional ByVal isNewCase As Boolean = False)
        MyBase.New(FlarenetFramework.FlarenetApplication.Instance.GetDocumentationDescriptions())
        InitializeComponent()

        _isNewCase = isNewCase
        _isConfirmed = False

    End Sub

#End Region

#Region "Protected Functions"

    ''' <summary>Overridden Method derived from Window. It is called when the
    ''' dialog box is rendered, since we need to know the initial properties
    ''' of all the controls.</summary>
    Protected Overrides Sub OnContentRendered(ByVal e As System.EventArgs)
        MyBase.OnContentRendered(e)

        'Detect any initial property that is invalid
        Me.MarkPropertyAsValid(String.Empty, True)
    End Sub

    ''' <summary>Overridden Method derived from Window. It performs initialization
    ''' task of the dialog box.
    ''' It populates screen controls from the Model.</summary>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)

        ' Set description
        Me.UltraTextEditorDescription.Document.Blocks.Clear()
        ' The description is shown as a single plain-text paragraph, replacing any existing
        ' content.
        Me.UltraTextEditorDescription.Document.Blocks.Add(New Windows.Documents.Paragraph(New Windows.Documents.Run(FlarenetApplication.Instance.GetDocumentationDescriptions().Description)))

        ' Load model values
        LoadValues(True)

    End Sub

    ''' <summary> Overridden method that cancels closing a new case
    ''' until it is confirmed.</summary>
    ''' <param name="e">Closing event parameters</param>  
    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        MyBase.OnClosing(e)

        ' Blocks closing through the title bar for a new case until OK has set _isConfirmed.
        If (_isNewCase AndAlso (Not _isConfirmed)) Then
            e.Cancel = True
        End If

    End Sub

#End Region

#Region "Event Handlers"

    Private Sub UltraButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UltraButtonOK.Click
        ' Set description
        Dim doc As New Windows.Documents.TextRange(UltraTextEditorDescription.Document.ContentStart, UltraTextEditorDescription.Document.ContentEnd)
        ' TextRange.Text yields plain text, so any formatting typed into the editor is discarded.
        FlarenetFramework.FlarenetApplication.Instance.GetDocumentationDescriptions.Description = doc.Text

        ' Save model values
        SaveValues()

        ' Display new case options
        If (_isNewCase) Then
            ' Hidden while the ComponentManager runs modally with this window as owner. Execution
            ' resumes here only after that dialog closes.
            Me.Hide()

            Dim componentManagerDialog As New WpfDialogs.ComponentManager()
            componentManagerDialog.Owner = Me
            componentManagerDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
            componentManagerDialog.ShowDialog()
        End If

        'Close dialog
        _isConfirmed = True
        ' _isConfirmed must already be True at this point, or OnClosing would cancel the close for
        ' a new case.
        Me.Close()

    End Sub

#End Region

End Class
