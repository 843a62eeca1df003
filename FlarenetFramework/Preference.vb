Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.IO

Namespace FlarenetFramework

    ''' <summary>
    ''' The preferences of a case, or the defaults for new cases: the display unit set, file
    ''' paths, print and pipe defaults, flowsheet font, number formats, flowsheet labels and saved
    ''' views, and their saving and loading as the defaults for new cases.
    ''' </summary>
    Public Class Preference
        Inherits BaseObject

        ''' <summary>
        ''' The same file name is combined with XmlUtility.SettingsFolder by both SaveSettings and
        ''' LoadSettings. Changing it means defaults saved under the old name are no longer found,
        ''' so LoadSettings returns False.
        ''' </summary>
        Private Const SettingsFile As String = "Preferences.xml"

        ''' <summary>
        ''' Each Preference gets its own collection from the shared DefaultLabels. LoadSettings
        ''' replaces it when the saved file holds at least one label, and Clone and CopyFrom replace
        ''' it with rebuilt copies.
        ''' </summary>
        Private m_CustomerLabelList As ObservableCollection(Of CustomerLabel) = DefaultLabels()
        ''' <summary>
        ''' Views start empty. SaveSettings does not write them and LoadSettings does not read them;
        ''' they move between instances only through Clone and CopyFrom.
        ''' </summary>
        Private m_ViewPortsList As New ObservableCollection(Of ViewPort)

        ''' <summary>
        ''' AddVar registers each variable. SaveSettings then writes it as a Var element under this
        ''' name string, and LoadSettings finds it again by PropertyByName. If a name string is
        ''' renamed, a value saved under the old name is skipped on load and the variable keeps its
        ''' initial value.
        ''' </summary>
        Private ReadOnly m_ExportDefXML As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("ExportDefXML", String.Empty))
        Private ReadOnly m_ExportDefExcel As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("ExportDefExcel", String.Empty))
        Private ReadOnly m_ExportDefAccess As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("ExportDefAccess", String.Empty))
        Private ReadOnly m_ImportDefXML As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("ImportDefXML", String.Empty))
        Private ReadOnly m_ImportDefExcel As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("ImportDefExcel", String.Empty))
        Private ReadOnly m_ImportDefAccess As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("ImportDefAccess", String.Empty))
        Private ReadOnly m_DatabaseComponents As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("DatabaseComponents", String.Empty))
        Private ReadOnly m_DatabaseSchedules As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("DatabaseSchedules", String.Empty))
        Private ReadOnly m_DatabaseFittings As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("DatabaseFittings", String.Empty))
        Private ReadOnly m_ReportFormatFile As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("ReportFormatFile", String.Empty))
        ''' <summary>
        ''' These variables have read-only properties, but they are still registered. Loading saved
        ''' defaults or CopyValuesFrom in CopyFrom can therefore still change them.
        ''' </summary>
        Private ReadOnly m_PrintHeader As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("PrintHeader", True))
        Private ReadOnly m_PrintFooter As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("PrintFooter", True))
        Private ReadOnly m_ViewPhaseProperties As SimVarBase(Of Boolean) = AddVar(New SimVarBase(Of Boolean)("ViewPhaseProperties", False))
        Private ReadOnly m_DefaultMaterial As SimVarBase(Of en_Material) = AddVar(New SimVarBase(Of en_Material)("DefaultMaterial", en_Material.CarbonSteel))
        Private ReadOnly m_DefaultUseClass As SimVarBase(Of en_YesNo) = AddVar(New SimVarBase(Of en_YesNo)("DefaultUseClass", en_YesNo.No))
        ''' <summary>
        ''' The thermal conductivities are held in the Conductivity unit type, but their properties
        ''' expose only the plain Double from Value.
        ''' </summary>
        Private ReadOnly m_DefaultCsConductivity As DoubleSimVar = AddVar(New DoubleSimVar("DefaultCsThermalConductivity", en_UnitEnum.Conductivity, 45, 0))
        Private ReadOnly m_DefaultSsConductivity As DoubleSimVar = AddVar(New DoubleSimVar("DefaultSsThermalConductivity", en_UnitEnum.Conductivity, 16, 0))
        Private ReadOnly m_PfdFontName As SimVarBase(Of String) = AddVar(New SimVarBase(Of String)("PfdFontName", "Arial"))
        Private ReadOnly m_PfdFontSize As IntegerSimVar = AddVar(New IntegerSimVar("PfdFontSize", 8, 1))
        ''' <summary>
        ''' The font style is kept as an Integer so that it can be saved like any other variable.
        ''' FontStyle is a flags enum, so a combination survives as one number: Bold Or Italic is
        ''' stored as 3 and read back as both flags.
        ''' </summary>
        Private ReadOnly m_PfdFontStyle As IntegerSimVar = AddVar(New IntegerSimVar("PfdFontStyle", FontStyle.Regular))
        ''' <summary>
        ''' The colour is kept as its 32-bit ARGB value, packing alpha, red, green and blue, so that
        ''' it saves as one integer.
        ''' </summary>
        Private ReadOnly m_PfdFontColor As IntegerSimVar = AddVar(New IntegerSimVar("PfdFontColor", Color.Black.ToArgb()))
        ''' <summary>
        ''' Priority starts at 9.
        ''' </summary>
        Private ReadOnly m_Priority As IntegerSimVar = AddVar(New IntegerSimVar("Priority", 9, 7, 10))
        Private ReadOnly m_BackupInterval As IntegerSimVar = AddVar(New IntegerSimVar("BackupInterval", 10, 0))

        ''' <summary>
        ''' The roughness and tee defaults expose the DoubleSimVar itself rather than a plain value,
        ''' so callers reach its unit type and can set its value through it.
        ''' </summary>
        Public ReadOnly Property DefaultCsRoughness As DoubleSimVar = AddVar(New DoubleSimVar("DefaultCsRoughness", en_UnitEnum.SmallLength, 0.0457, 0))
        Public ReadOnly Property DefaultSsRoughness As DoubleSimVar = AddVar(New DoubleSimVar("DefaultSsRoughness", en_UnitEnum.SmallLength, 0.0457, 0))
        ''' <summary>The default tee angle, degrees.</summary>
        Public ReadOnly Property DefaultTee As DoubleSimVar = AddVar(New DoubleSimVar("DefaultTee", en_UnitEnum.None, 90, 0, 180))

        ''' <summary>
        ''' The unit set is stored as its en_Units value and registered like the other variables, so
        ''' it is saved and loaded with them.
        ''' </summary>
        Private ReadOnly m_Units As SimVarBase(Of en_Units) = AddVar(New SimVarBase(Of en_Units)("Units", en_Units.SI))

        ''' <summary>Raised by RaiseResultsFormatChanged for the result views.</summary>
        Public Event ResultsFormatChanged As EventHandler

        ''' <summary>The display unit set.</summary>
        Public Property Units As en_Units
            Get
                Return m_Units.Value
            End Get
            Set(value As en_Units)
                m_Units.Value = value
            End Set
        End Property

        Public Property ExportDefXML As String
            Get
                Return m_ExportDefXML.Value
            End Get
            Set(value As String)
                m_ExportDefXML.Value = value
            End Set
        End Property

        Public Property ExportDefExcel As String
            Get
                Return m_ExportDefExcel.Value
            End Get
            Set(value As String)
                m_ExportDefExcel.Value = value
            End Set
        End Property

        Public Property ExportDefAccess As String
            Get
                Return m_ExportDefAccess.Value
            End Get
            Set(value As String)
                m_ExportDefAccess.Value = value
            End Set
        End Property

        Public Property ImportDefXML As String
            Get
                Return m_ImportDefXML.Value
            End Get
            Set(value As String)
                m_ImportDefXML.Value = value
            End Set
        End Property

        Public Property ImportDefExcel As String
            Get
                Return m_ImportDefExcel.Value
            End Get
            Set(value As String)
                m_ImportDefExcel.Value = value
            End Set
        End Property

        Public Property ImportDefAccess As String
            Get
                Return m_ImportDefAccess.Value
            End Get
            Set(value As String)
                m_ImportDefAccess.Value = value
            End Set
        End Property

        Public Property DatabaseComponents As String
            Get
                Return m_DatabaseComponents.Value
            End Get
            Set(value As String)
                m_DatabaseComponents.Value = value
            End Set
        End Property

        Public Property DatabaseSchedules As String
            Get
                Return m_DatabaseSchedules.Value
            End Get
            Set(value As String)
                m_DatabaseSchedules.Value = value
            End Set
        End Property

        Public Property DatabaseFittings As String
            Get
                Return m_DatabaseFittings.Value
            End Get
            Set(value As String)
                m_DatabaseFittings.Value = value
            End Set
        End Property

        Public Property ReportFormatFile As String
            Get
                Return m_ReportFormatFile.Value
            End Get
            Set(value As String)
                m_ReportFormatFile.Value = value
            End Set
        End Property

        ''' <summary>
        ''' PrintHeader, PrintFooter and ViewPhaseProperties have no setter here. Their values
        ''' change only through loading or copying.
        ''' </summary>
        Public ReadOnly Property PrintHeader As Boolean
            Get
                Return m_PrintHeader.Value
            End Get
        End Property

        Public ReadOnly Property PrintFooter As Boolean
            Get
                Return m_PrintFooter.Value
            End Get
        End Property

        Public ReadOnly Property ViewPhaseProperties As Boolean
            Get
                Return m_ViewPhaseProperties.Value
            End Get
        End Property

        Public ReadOnly Property DefaultMaterial As en_Material
            Get
                Return m_DefaultMaterial.Value
            End Get
        End Property

        Public ReadOnly Property DefaultUseClass As en_YesNo
            Get
                Return m_DefaultUseClass.Value
            End Get
        End Property

        Public ReadOnly Property DefaultCsThermalConductivity As Double
            Get
                Return m_DefaultCsConductivity.Value
            End Get
        End Property

        Public ReadOnly Property DefaultSsThermalConductivity As Double
            Get
                Return m_DefaultSsConductivity.Value
            End Get
        End Property

        ''' <summary>The flowsheet font.</summary>
        Public Property PfdFontName As String
            Get
                Return m_PfdFontName.Value
            End Get
            Set(value As String)
                m_PfdFontName.Value = value
            End Set
        End Property

        Public Property PfdFontSize As Integer
            Get
                Return m_PfdFontSize.Value
            End Get
            Set(value As Integer)
                m_PfdFontSize.Value = value
            End Set
        End Property

        Public Property PfdFontStyle As FontStyle
            Get
                ' CType turns the stored integer back into the flags value, for example 1 into
                ' FontStyle.Bold.
                Return CType(m_PfdFontStyle.Value, FontStyle)
            End Get
            Set(value As FontStyle)
                m_PfdFontStyle.Value = value
            End Set
        End Property

        Public Property PfdFontColor As Color
            Get
                ' Color.FromArgb returns an unnamed colour with the same ARGB value. For example,
                ' comparing the default with Color.Black using = is False, because Color equality
                ' also compares the name. Compare ToArgb() values instead.
                Return Color.FromArgb(m_PfdFontColor.Value)
            End Get
            Set(value As Color)
                m_PfdFontColor.Value = value.ToArgb()
            End Set
        End Property

        ''' <summary>The host's dispatcher priority (7 to 10).</summary>
        Public Property Priority As Integer
            Get
                Return m_Priority.Value
            End Get
            Set(value As Integer)
                m_Priority.Value = value
            End Set
        End Property

        ''' <summary>Minutes between automatic backups; 0 = none.</summary>
        Public Property BackupInterval As Integer
            Get
                Return m_BackupInterval.Value
            End Get
            Set(value As Integer)
                m_BackupInterval.Value = value
            End Set
        End Property

        ''' <summary>The number formats, class → variable → "fN"/"eN": the table XmlUtility.GetFormat reads.</summary>
        Public ReadOnly Property FormatDictionary As Dictionary(Of String, Dictionary(Of String, String))
            Get
                ' The table is a shared member of XmlUtility, not held by this instance. Every
                ' Preference returns the same dictionary, Clone and CopyFrom do not copy it, and
                ' an edit through one Preference is seen through all of them.
                Return XmlUtility.Formats
            End Get
        End Property

        ''' <summary>The flowsheet labels: the locked built-in ones first, then the user's own.</summary>
        Public ReadOnly Property CustomerLabelList As ObservableCollection(Of CustomerLabel)
            Get
                ' This returns the live collection. CopyFrom and LoadSettings swap in a new
                ' collection object, so anything holding the earlier one must read this property
                ' again.
                Return m_CustomerLabelList
            End Get
        End Property

        ''' <summary>The saved views, in the user's order.</summary>
        Public ReadOnly Property ViewPortsList As ObservableCollection(Of ViewPort)
            Get
                Return m_ViewPortsList
            End Get
        End Property

        ''' <summary>Takes every value of other, with copies of its labels and views.</summary>
        Public Sub CopyFrom(other As Preference)
            ' The variable values are copied first. The two lists are then taken from a clone of
            ' other, so this object never shares a collection with other.
            CopyValuesFrom(other)
            ' Only the clone's freshly built label and view collections are used; the rest of the
            ' clone is dropped.
            Dim lists = DirectCast(other.Clone(), Preference)
            m_CustomerLabelList = lists.m_CustomerLabelList
            m_ViewPortsList = lists.m_ViewPortsList
        End Sub

        Public Sub RaiseResultsFormatChanged()
            ' Nothing in this class raises the event on its own; callers must call this after
            ' changing formats that result views show.
            RaiseEvent ResultsFormatChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>A copy with its own labels and views, so a case's edits leave the defaults alone.</summary>
        Public Overrides Function Clone() As Object
            ' After the base copy, the two collection fields are replaced, so edits to the copy's
            ' labels or views do not reach this object's collections.
            Dim copy = DirectCast(MyBase.Clone(), Preference)
            ' Each label is rebuilt with its name and locked flag. A label whose unit list is
            ' Nothing gets an empty list in the copy.
            copy.m_CustomerLabelList = New ObservableCollection(Of CustomerLabel)(m_CustomerLabelList.Select(Function(l) New CustomerLabel(l.LabelName, l.Locked, If(l.LabelUnitList, New ObservableCollection(Of String)))))
            ' Each view is rebuilt from its Name alone; no other member of ViewPort is set on the
            ' copy.
            copy.m_ViewPortsList = New ObservableCollection(Of ViewPort)(m_ViewPortsList.Select(Function(v) New ViewPort With {.Name = v.Name}))
            Return copy
        End Function

        ''' <summary>Writes these preferences to the settings folder as the defaults for new cases.</summary>
        Public Sub SaveSettings()
            ' Every registered variable is written as <Var name="...">raw text</Var>, followed by
            ' one Label element per label with its locked flag and one Unit child per unit. A
            ' label with no unit list is written with no Unit children. Views are not written.
            Dim root = <Preference>
                           <%= From v In SimVars Select <Var name=<%= v.PropertyName %>><%= v.WriteRaw() %></Var> %>
                           <%= From l In CustomerLabelList Select
                               <Label name=<%= l.LabelName %> locked=<%= l.Locked %>>
                                   <%= From u In If(l.LabelUnitList, New ObservableCollection(Of String)) Select <Unit><%= u %></Unit> %>
                               </Label> %>
                       </Preference>
            ' CreateDirectory does nothing when the folder already exists, so it can run before
            ' every save.
            Directory.CreateDirectory(XmlUtility.SettingsFolder)
            ' XElement.Save replaces any earlier file at this path.
            root.Save(Path.Combine(XmlUtility.SettingsFolder, SettingsFile))
        End Sub

        ''' <summary>Reads the saved defaults and the variable formats; False when nothing was saved.</summary>
        Public Function LoadSettings() As Boolean
            ' The variable formats are read before the file check, so they are loaded even when
            ' the method returns False.
            XmlUtility.ReadVariableFormatFile()
            Dim file = Path.Combine(XmlUtility.SettingsFolder, SettingsFile)
            ' With no saved file, every variable and both lists keep the values they already hold.
            If Not IO.File.Exists(file) Then Return False
            Dim root = XElement.Load(file)
            For Each element In root.Elements("Var")
                ' A Var name that matches no registered variable gets Nothing back and is skipped.
                ' Variables that are absent from the file keep their current values.
                Dim var = PropertyByName(element.@name)
                If var IsNot Nothing Then var.ReadRaw(element.Value)
            Next
            ' Labels are rebuilt in file order, taking the name, the locked flag parsed from its
            ' text, and the text of each Unit child.
            Dim labels = root.<Label>.Select(Function(l) New CustomerLabel(l.@name, CBool(l.@locked), l.<Unit>.Select(Function(u) u.Value))).ToList()
            ' A file with no Label elements leaves the current label list in place instead of
            ' emptying it.
            If labels.Count > 0 Then m_CustomerLabelList = New ObservableCollection(Of CustomerLabel)(labels)
            Return True
        End Function

        ''' <summary>The locked built-in labels, each with at most three units.</summary>
        Private Shared Function DefaultLabels() As ObservableCollection(Of CustomerLabel)
            ' The built-in labels are created fresh on every call, so no two instances share label
            ' objects.
            Return New ObservableCollection(Of CustomerLabel) From {
                BuiltInLabel("Name", en_DisplayLabelType.name),
                BuiltInLabel("Pressure and Temperature", en_DisplayLabelType.name, en_DisplayLabelType.pressure, en_DisplayLabelType.temperature),
                BuiltInLabel("Mass Flow", en_DisplayLabelType.name, en_DisplayLabelType.mass_flow),
                BuiltInLabel("Velocity", en_DisplayLabelType.name, en_DisplayLabelType.velocity, en_DisplayLabelType.mach_no)}
        End Function

        Private Shared Function BuiltInLabel(name As String, ParamArray units() As en_DisplayLabelType) As CustomerLabel
            ' Built-in labels are always locked. Each display type is turned into its unit text by
            ' EnumToString, so "Mass Flow" gets the texts for name and mass_flow.
            Return New CustomerLabel(name, True, units.Select(Function(u) EnumToString(u)))
        End Function

    End Class

End Namespace
