Imports System.Windows

Public Class ConfirmPassword
    Inherits DialogBase

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Get the Password concornder in the text box
    ''' </summary>
    Public ReadOnly Property Password() As String
        Get
            Return Me.UltraTextEditorPassword.Password
        End Get
    End Property

    ''' <summary>
    ''' Occurs when OK button is clicked.
    ''' </summary>
    Private Sub UltraButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles UltraButtonOK.Click
        ' Setting DialogResult to True is how the caller knows to read Password; any other close
        ' makes ShowDialog return False.
        DialogResult = True
        Me.Close()
    End Sub
End Class
