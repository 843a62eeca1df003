Imports System.IO

''' <summary>
''' Opens the help page of a topic. Pages are files "Help\&lt;topic id&gt;.htm" under the
''' application folder; when the page is not there nothing happens.
''' </summary>
Public Class HTMLHelp

    Public Shared Sub HtmlHelpExecuted(topicId As Integer)
        Dim page As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Help", topicId.ToString(Globalization.CultureInfo.InvariantCulture) & ".htm")
        If File.Exists(page) Then Process.Start(page)
    End Sub

End Class
