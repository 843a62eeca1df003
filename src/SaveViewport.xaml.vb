' Dialog that saves a new viewport name or renames one, with the mode chosen by the constructor
' flag. As the user types, the name is checked against the existing viewports. Only pressing OK
' with non-empty text sets ViewName, which the caller reads after the dialog closes.
Imports System.Windows
Imports BelneLia.Visualisation.CommonShell.Wpf
Imports Infragistics.Windows.Editors
Imports FlarenetFramework

Public Class SaveViewport
    Private _viewName As String
    Public Property ViewName() As String
        Get
            Return _viewName
        End Get
        Private Set(ByVal value As String)
            _viewName = value
        End Set
    End Property

    Public Sub New(ByVal isAddNew As Boolean, ByVal selectedIdx As Integer)
        InitializeComponent()

        If isAddNew Then
            Me.Title = FnetResources.ResourcesXaml.Title_SaveViewport
            btnOKToSave.Content = FnetResources.ResourcesXaml.Content_SaveViewport
        Else
            Me.Title = FnetResources.ResourcesXaml.Title_RenameViewport
            btnOKToSave.Content = FnetResources.ResourcesXaml.Content_RenameViewport
        End If
        ViewListCombEditor.ItemsSource = (FlarenetApplication.Instance).GetPreferences().ViewPortsList
        ViewListCombEditor.DisplayMemberPath = "Name "
    End Sub

    Private Sub btnOkToSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOKToSave.Click
        If Not String.IsNullOrEmpty(ViewListCombEditor.Text) Then
            _viewName = ViewListCombEditor.Text
        End If

        Me.Close()
    End Sub


    Public Function FindExistingView(ByVal name As String) As ViewPort
        Dim existingViewPort As ViewPort = Nothing
        For Each candidate As ViewPort In (FlarenetApplication.Instance).GetPreferences().ViewPortsList
            ' Compare with ignoreCase True ignores case, and the loop does not stop early, so with
            ' duplicate names the last match is returned.
            If [String].Compare(candidate.Name, name, True) = 0 Then
                existingViewPort = candidate
            End If
        Next

        Return existingViewPort
    End Function


    Private Sub ViewListCombEditor_TextChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of String))
        Dim foundViewPort As ViewPort = FindExistingView(ViewListCombEditor.Text)
        If foundViewPort IsNot Nothing Then
            ' The mode is read back from the button text set in the constructor. In save mode a
            ' clash only shows textInfo and OK stays enabled. In rename mode a clash disables OK.
            If btnOKToSave.Content = FnetResources.ResourcesXaml.Content_SaveViewport Then
                textInfo.Visibility = Visibility.Visible
            ElseIf btnOKToSave.Content = FnetResources.ResourcesXaml.Content_RenameViewport Then
                btnOKToSave.IsEnabled = False
            End If

        Else
            ' Hidden, unlike Collapsed, keeps the note's layout space, so the dialog does not
            ' reflow.
            textInfo.Visibility = Visibility.Hidden
            btnOKToSave.IsEnabled = True
        End If
    End Sub

End Class
