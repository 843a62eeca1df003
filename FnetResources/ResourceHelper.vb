Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection

''' <summary>
''' Finds a text by its key in every string table of FnetResources, plus the entries other
''' parts add with <see cref="AddString"/> ("Column_" and "Property_" names, enum names).
''' Touches no WPF type.
''' </summary>
Public Class ResourceHelper

    ''' <summary>The tables whose Shared String properties are looked up by their names.</summary>
    Private Shared ReadOnly m_Tables As Type() = {GetType(Resources), GetType(ResourcesMessage), GetType(ResourcesXaml), GetType(ResourcesProperty), GetType(OneInstanceAppForSonarResource), GetType(ResourcesColumn)}

    Private Shared m_Strings As Dictionary(Of String, String)

    Public Shared ReadOnly Property DefaultDefinitionFileForAccessImport As String = Path.Combine("Definitions", "ImportAccess.fni")
    Public Shared ReadOnly Property DefaultDefinitionFileForExcelImport As String = Path.Combine("Definitions", "ImportExcel.fni")
    Public Shared ReadOnly Property DefaultDefinitionFileForXMLImport As String = Path.Combine("Definitions", "ImportXML.fni")
    Public Shared ReadOnly Property DefaultDefinitionFileForAccessExport As String = Path.Combine("Definitions", "ExportAccess.fne")
    Public Shared ReadOnly Property DefaultDefinitionFileForExcelExport As String = Path.Combine("Definitions", "ExportExcel.fne")
    Public Shared ReadOnly Property DefaultDefinitionFileForXMLExport As String = Path.Combine("Definitions", "ExportXML.fne")
    Public Shared ReadOnly Property DynamicVariablesDefinitionFile As String = Path.Combine("Definitions", "DynamicVariables.xml")

    ''' <summary>
    ''' Returns the text of the key, or the key itself when no table holds it (never Nothing).
    ''' </summary>
    Public Shared Function GetString(key As String) As String
        If key Is Nothing Then Return String.Empty
        Dim text As String = Nothing
        If Strings.TryGetValue(key, text) Then Return text
        Return key
    End Function

    ''' <summary>
    ''' Adds or replaces the text of a key (e.g. "Column_" &amp; column name, "Property_" &amp; name, enum names).
    ''' </summary>
    Public Shared Sub AddString(key As String, text As String)
        SyncLock m_Tables
            Strings(key) = text
        End SyncLock
    End Sub

    Private Shared ReadOnly Property Strings As Dictionary(Of String, String)
        Get
            SyncLock m_Tables
                If m_Strings Is Nothing Then
                    m_Strings = New Dictionary(Of String, String)(KeyTexts)
                    For Each table In m_Tables
                        For Each prop In table.GetProperties(BindingFlags.Public Or BindingFlags.Static)
                            If prop.PropertyType Is GetType(String) Then m_Strings(prop.Name) = CStr(prop.GetValue(Nothing, Nothing))
                        Next
                    Next
                End If
                Return m_Strings
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Texts reached only by key: the Properties attached properties (ManageViewport, SaveViewport)
    ''' and the calculation options page (FnetPublicResources); the flowsheet label kinds
    ''' (en_DisplayLabelType) and node type names, looked up by their enum or class names.
    ''' </summary>
    Private Shared Function KeyTexts() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"Title_ManageViewport", "Manage Viewports"},
            {"Content_Rename", "Rename"}, {"Label_Rename", "Rename"}, {"Hint_RenameViewport", "Rename the selected viewport"},
            {"Content_Up", "Up"}, {"Label_Up", "Up"}, {"Hint_MoveupViewport", "Move the selected viewport up"},
            {"Content_Down", "Down"}, {"Label_Down", "Down"}, {"Hint_MovedownViewport", "Move the selected viewport down"},
            {"Content_Delete", "Delete"}, {"Label_Delete", "Delete"}, {"Hint_DeleteViewport", "Delete the selected viewport"},
            {"Content_Close", "Close"}, {"Label_Close", "Close"}, {"Hint_CloseViewportMngt", "Close the viewport manager"},
            {"Label_OK", "OK"}, {"Label_Cancel", "Cancel"}, {"Content_Cancel", "Cancel"},
            {"Info_ViewportAlreadyExisted", "A viewport with this name already exists."},
            {"CalculationOptions", "Calculation Options"},
            {"DataColumn_Header_RatedFlowCases", "Rated Flow Cases"},
            {"Group_PipeRoughness", "Pipe Roughness"},
            {"Radio_PipeRoughness", "Use the roughness of each pipe"},
            {"Radio_FixedRoughness", "Use a fixed roughness"},
            {"AdvancedSettings_TabHeader_DefaultSizingLibraries", "Default Sizing Methods"},
            {"AIV_Calculate_GroupHeader", "Acoustic Induced Vibration"},
            {"AIVMixedPhaseOption_groupHeader", "Mixed Phase Sources"},
            {"SourceItemGroup_Item1", "Report the outlet conditions at the source"},
            {"SourceItemGroup_Item2", "Use the overflow values"},
            {"SourceItemGroup_Item3", "Consider the vapour only"},
            {"Group_ScreeningMethod", "Screening Method"},
            {"Radio_FixedAPI", "Fixed limit (API)"},
            {"Radio_FixedUser", "Fixed limit (user)"},
            {"Radio_PublishedCure", "Published curve"},
            {"Radio_EnergyInstituteGuidelines2e", "Energy Institute guidelines, 2nd edition"},
            {"Radio_CurveUser", "User curve"},
            {"Button_Add", "Add"},
            {"DeleteButtonCaption", "Delete"},
            {"Temps", "Temperatures"},
            {"CpMinTemp", "Carbon steel minimum temperature"},
            {"CpMaxTemp", "Carbon steel maximum temperature"},
            {"SsMinTemp", "Stainless steel minimum temperature"},
            {"SsMaxTemp", "Stainless steel maximum temperature"},
            {"name", "Name"}, {"pressure", "Pressure"}, {"temperature", "Temperature"},
            {"mass_flow", "Mass Flow"}, {"velocity", "Velocity"}, {"mach_no", "Mach Number"},
            {"FlowBleed", "Flow Bleed"}, {"OrificePlate", "Orifice Plate"}}
    End Function

End Class
