''' <summary>
''' Texts of the rating pages.
''' </summary>
Public Class OneInstanceAppForSonarResource

    Public Shared ReadOnly Property Dialog_Rating As String = "Rating"

End Class
