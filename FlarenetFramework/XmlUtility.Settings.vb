Imports System.IO

Namespace FlarenetFramework

    ''' <summary>The program's settings files: the application configuration and the variable-format file.</summary>
    Partial Public Class XmlUtility

        Private Const ConfigurationFile As String = "AppConfiguration.xml"
        Private Const VariableFormatFile As String = "VariableFormats.xml"

        ''' <summary>The folder of the settings files (preferences, formats, configuration).</summary>
        Public Shared Property SettingsFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "FlarenetFramework")

        ''' <summary>The configuration value of key, stored as given; "" when it was never set.</summary>
        Public Shared Function GetAppConfigurationValue(key As String) As String
            Dim entry = ReadConfiguration().Elements("add").FirstOrDefault(Function(e) e.@key = key)
            Return If(entry Is Nothing, String.Empty, entry.@value)
        End Function

        ''' <summary>Sets a configuration value and writes the configuration file.</summary>
        Public Shared Sub SetAppConfigurationValue(key As String, value As String)
            Dim root = ReadConfiguration()
            Dim entry = root.Elements("add").FirstOrDefault(Function(e) e.@key = key)
            If entry Is Nothing Then
                entry = <add key=<%= key %>/>
                root.Add(entry)
            End If
            entry.@value = value
            Directory.CreateDirectory(SettingsFolder)
            root.Save(Path.Combine(SettingsFolder, ConfigurationFile))
        End Sub

        Private Shared Function ReadConfiguration() As XElement
            Dim file = Path.Combine(SettingsFolder, ConfigurationFile)
            Return If(IO.File.Exists(file), XElement.Load(file), <appSettings/>)
        End Function

        ''' <summary>Writes the preference's number formats to the variable-format file.</summary>
        Public Shared Sub UpdateVariableFormatFile(p As Preference)
            Dim root = <VariableFormats>
                           <%= From c In p.FormatDictionary Select
                               <Class name=<%= c.Key %>>
                                   <%= From v In c.Value Select <Variable name=<%= v.Key %> format=<%= v.Value %>/> %>
                               </Class> %>
                       </VariableFormats>
            Directory.CreateDirectory(SettingsFolder)
            root.Save(Path.Combine(SettingsFolder, VariableFormatFile))
        End Sub

        ''' <summary>Takes the formats of the variable-format file, when there is one, into the format table.</summary>
        Friend Shared Sub ReadVariableFormatFile()
            Dim file = Path.Combine(SettingsFolder, VariableFormatFile)
            If Not IO.File.Exists(file) Then Return
            For Each c In XElement.Load(file).<Class>
                If Not Formats.ContainsKey(c.@name) Then Formats(c.@name) = New Dictionary(Of String, String)
                For Each v In c.<Variable>
                    Formats(c.@name)(v.@name) = v.@format
                Next
            Next
        End Sub

    End Class

End Namespace
