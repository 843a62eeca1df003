Imports System.IO

Namespace FlarenetFramework

    Partial Public Class FlarenetApplication

        Private Const PrintOptionsFile As String = "PrintOptions.txt"
        Private m_PrintOptions As List(Of String)

        ''' <summary>
        ''' The captions of the print dialog's ticked boxes as last saved, in this session or an
        ''' earlier one (the settings folder keeps them); Nothing when never saved.
        ''' </summary>
        Public Function GetPrintOptions() As List(Of String)
            Dim file = Path.Combine(XmlUtility.SettingsFolder, PrintOptionsFile)
            If m_PrintOptions Is Nothing AndAlso IO.File.Exists(file) Then m_PrintOptions = IO.File.ReadAllLines(file).ToList()
            Return m_PrintOptions
        End Function

        ''' <summary>Keeps the ticked captions for the next opening and writes them to the settings folder.</summary>
        Public Sub UpdatePrintOptions(options As List(Of String))
            m_PrintOptions = New List(Of String)(options)
            Directory.CreateDirectory(XmlUtility.SettingsFolder)
            IO.File.WriteAllLines(Path.Combine(XmlUtility.SettingsFolder, PrintOptionsFile), options)
        End Sub

    End Class

End Namespace
