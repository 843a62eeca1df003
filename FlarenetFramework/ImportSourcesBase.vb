Imports System.Globalization

Namespace FlarenetFramework

    ''' <summary>
    ''' The base of the source importers. ReadData fills a buffer of imported rows (a stream, a
    ''' relief block or a report line each) and the link table the dialogs show; the user links
    ''' each row to a flare source and its type; ExtractData writes the linked rows into the
    ''' source data of the chosen scenarios. An import set (XML) saves and restores the links.
    ''' </summary>
    Public MustInherit Class ImportSourcesBase

        Public Event ProgressEvent(value As String)
        Public Event AddUOToPFD(type As Integer, valveName As String)
        Public Event DeleteUOFromPFD(uo As UnitOperationBase)
        Public Event UpdateStatus()
        Public Event UnrecognizedPureComponent(compName As String, ByRef result As Boolean)

        ''' <summary>Link-table column of the flare source name and of its type (0 control valve, 1 relief valve).</summary>
        Friend Const SourceColumn As Integer = 1, TypeColumn As Integer = 2

        Friend ReadOnly m_Rows As New List(Of ImportedSource)
        Private m_Table As DataTable

        ''' <summary>The file read; Nothing until set (the dialogs take its folder).</summary>
        Public Property ModelFileName As String
        ''' <summary>Which of the alternatives the file offers to read the conditions from (-1: the first).</summary>
        Public Property LocationIndex As Integer = -1
        ''' <summary>Which composition set the file offers to take (-1: the first).</summary>
        Public Property ComponentDataIndex As Integer = -1
        Public ReadOnly Property ScenarioSelected As New List(Of Scenario)

        ''' <summary>True while a simulator case (or file) is open, so the rows can be read again.</summary>
        Public Overridable ReadOnly Property HasSourceObject As Boolean

        ''' <summary>Reads the file into the buffer and the link table; False when nothing could be read.</summary>
        Public MustOverride Function ReadData() As Boolean

        ''' <summary>Drops the buffered rows, their table rows and the chosen scenarios.</summary>
        Public Overridable Sub Clear()
            ClearRows()
            ScenarioSelected.Clear()
        End Sub

        ''' <summary>Drops the buffered rows and the rows of the link table the dialog shows.</summary>
        Protected Sub ClearRows()
            m_Rows.Clear()
            If m_Table IsNot Nothing Then m_Table.Rows.Clear()
        End Sub

        Public Sub RaiseUpdateStatusEvent()
            RaiseEvent UpdateStatus()
        End Sub

        Protected Sub OnProgress(text As String)
            RaiseEvent ProgressEvent(text)
        End Sub

        Protected Sub OnAddUOToPFD(type As Integer, name As String)
            RaiseEvent AddUOToPFD(type, name)
        End Sub

        Protected Sub OnDeleteUOFromPFD(uo As UnitOperationBase)
            RaiseEvent DeleteUOFromPFD(uo)
        End Sub

        ''' <summary>Asks the host whether an unknown component may be left out; True = leave it out and go on.</summary>
        Protected Function OnUnrecognizedPureComponent(name As String) As Boolean
            Dim result As Boolean
            RaiseEvent UnrecognizedPureComponent(name, result)
            Return result
        End Function

        ''' <summary>
        ''' The link table: imported name (mode 0 streams, 1 relief blocks), flare source, type,
        ''' then mass flow, temperature, pressure and mol wt in the display units. The buffered rows
        ''' are entered again.
        ''' </summary>
        Public Overridable Function ConstructTable(mode As Integer) As DataTable
            m_Table = New DataTable("Sources")
            m_Table.Columns.Add(If(mode = 1, "Relief Block", "Stream"), GetType(String))
            m_Table.Columns.Add("Flare Source", GetType(String))
            m_Table.Columns.Add("Type", GetType(Integer))
            For Each column In {"Mass Flow|MassFlow", "Temperature|Temperature", "Pressure|Pressure", "Mol Wt|None"}
                Dim parts = column.Split("|"c)
                Dim unit = XmlUtility.GetUnitString(parts(1))
                m_Table.Columns.Add(parts(0) & If(unit.Length > 0, " (" & unit & ")", String.Empty), GetType(String))
            Next
            For Each row In m_Rows
                AddTableRow(row)
            Next
            Return m_Table
        End Function

        Private Sub AddTableRow(row As ImportedSource)
            If m_Table Is Nothing Then Return
            m_Table.Rows.Add(row.Name, row.FlareName, row.Type, Shown(row.MassFlow, Common.en_UnitEnum.MassFlow), Shown(row.Temperature, Common.en_UnitEnum.Temperature),
                             Shown(row.Pressure, Common.en_UnitEnum.Pressure), Shown(row.MolWt, Common.en_UnitEnum.None))
        End Sub

        Private Shared Function Shown(value As Double, quantity As Common.en_UnitEnum) As String
            If value = EmptyValue Then Return String.Empty
            Return UnitConversion.FromInternal(value, quantity, Common.en_Units.DEFAULT).ToString(XmlUtility.GetFormat("SourceData", quantity.ToString()), CultureInfo.CurrentCulture)
        End Function

        ''' <summary>Buffers a row read from the file and shows it in the link table.</summary>
        Friend Sub AddRow(row As ImportedSource)
            m_Rows.Add(row)
            AddTableRow(row)
        End Sub

        Public Function HasSourceBufferData() As Boolean
            Return m_Rows.Count > 0
        End Function

        ''' <summary>True when no buffered row is linked to a flare source of that name.</summary>
        Public Function IsUniqueSource(name As String) As Boolean
            Return Not m_Rows.Any(Function(r) String.Equals(r.FlareName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Links the row to a flare source and type ("" unlinks it).</summary>
        Public Sub ChangeSourceAndType(name As String, type As Integer, recordIndex As Integer)
            If recordIndex < 0 OrElse recordIndex >= m_Rows.Count Then Return
            m_Rows(recordIndex).FlareName = If(name, String.Empty).Trim()
            m_Rows(recordIndex).Type = If(type = 1, 1, 0)
        End Sub

        ''' <summary>Saves the links as an import set.</summary>
        Public Sub CreateXML(fileName As String, description As String)
            Dim root As New XElement("ImportSet", New XAttribute("Model", If(ModelFileName, String.Empty)), New XAttribute("Description", If(description, String.Empty)))
            For Each row In m_Rows
                root.Add(New XElement("Source", New XAttribute("Name", row.Name), New XAttribute("Flare", row.FlareName), New XAttribute("Type", row.Type)))
            Next
            root.Save(fileName)
        End Sub

        ''' <summary>Applies the links of an import set to the rows of the same names; False when the file is no import set.</summary>
        Public Function AnalyzeXML(fileName As String) As Boolean
            Dim root As XElement
            Try
                root = XElement.Load(fileName)
            Catch ex As Xml.XmlException
                Return False
            End Try
            If root.Name <> "ImportSet" Then Return False
            For Each link In root.Elements("Source")
                Dim index = m_Rows.FindIndex(Function(r) String.Equals(r.Name, CStr(link.@Name), StringComparison.OrdinalIgnoreCase))
                If index < 0 Then Continue For
                Dim type As Integer
                Integer.TryParse(link.@Type, type)
                ChangeSourceAndType(link.@Flare, type, index)
                If m_Table IsNot Nothing AndAlso index < m_Table.Rows.Count Then
                    m_Table.Rows(index)(SourceColumn) = m_Rows(index).FlareName
                    m_Table.Rows(index)(TypeColumn) = m_Rows(index).Type
                End If
            Next
            Return True
        End Function

        ''' <summary>The case's sources by name: 1 relief valve, 0 any other source.</summary>
        Public Function GetAllSourceNames() As Dictionary(Of String, Integer)
            Dim names As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For Each source In FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)()
                names(source.Name) = If(TypeOf source Is ReliefValve, 1, 0)
            Next
            Return names
        End Function

        ''' <summary>The source of that name; Nothing when the case has none.</summary>
        Friend Shared Function FindSource(name As String) As SourceBase
            Return FlarenetApplication.Instance.GetUnitOps().OfType(Of SourceBase)().FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>A new relief valve (type 1) or control valve of that name, with its data in every scenario, announced to the flowsheet.</summary>
        Friend Function CreateSource(name As String, type As Integer) As SourceBase
            Dim valveType = If(type = 1, GetType(ReliefValve), GetType(ControlValve))
            Dim source = DirectCast(FlarenetApplication.Instance.CreateNewUnitOperationObject(Me, valveType, True, True), SourceBase)
            source.Name = name
            OnAddUOToPFD(type, name)
            Return source
        End Function

        ''' <summary>
        ''' Writes every linked row into its flare source (created when missing) for each chosen
        ''' scenario. True when some value could not be written.
        ''' </summary>
        Public Overridable Function ExtractData() As Boolean
            Dim errors = False
            For Each row In m_Rows.Where(Function(r) r.FlareName.Length > 0)
                OnProgress("Extracting " & row.Name)
                Dim source = If(FindSource(row.FlareName), CreateSource(row.FlareName, row.Type))
                For Each scen In ScenarioSelected
                    errors = WriteSourceData(scen.GetSourceData(source.UID), row) OrElse errors
                Next
            Next
            FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
            Return errors
        End Function

        ''' <summary>
        ''' Sets mass flow, inlet pressure and temperature of the source data from the row, then its
        ''' fractions, or, for a row with a mol wt and no fractions, its mol wt on the mol-wt basis;
        ''' True when a value was refused.
        ''' </summary>
        Friend Function WriteSourceData(data As SourceData, row As ImportedSource) As Boolean
            Dim errors = False
            For Each pair In {Tuple.Create("MassFlow", row.MassFlow), Tuple.Create("InletPressure", row.Pressure), Tuple.Create("InletTemperature", row.Temperature)}
                Dim var = TryCast(data.PropertyByName(pair.Item1), DoubleSimVar)
                If var Is Nothing OrElse pair.Item2 = EmptyValue Then Continue For
                errors = Not String.IsNullOrEmpty(ExportKind.SetValueText(var, pair.Item2.ToString("R", Globalization.CultureInfo.InvariantCulture))) OrElse errors
            Next
            If row.Components.Count = 0 AndAlso row.MolWt <> EmptyValue Then
                data.Composition.Basis.Value = Common.en_Basis.MolecularWeight
                data.MolWt = row.MolWt
            End If
            Return WriteComposition(data, row) OrElse errors
        End Function

        ''' <summary>
        ''' Sets the source data's composition (its Composition, once the source model has one)
        ''' from the row's fractions, normalised, matching the case's components by name. An
        ''' unknown component is offered to the host, which may add it; True when one stays unknown.
        ''' </summary>
        Private Function WriteComposition(data As SourceData, row As ImportedSource) As Boolean
            Dim info = GetType(SourceData).GetProperty("Composition")
            Dim composition = If(info Is Nothing OrElse row.Components.Count = 0, Nothing, TryCast(info.GetValue(data, Nothing), Composition))
            If composition Is Nothing Then Return False
            Dim errors = False
            For Each name In row.Components.Keys.Where(Function(n) ComponentIndex(n) < 0)
                If Not OnUnrecognizedPureComponent(name) AndAlso ComponentIndex(name) < 0 Then errors = True
            Next
            Dim fractions(FlarenetApplication.Instance.GetComponents().Count - 1) As Double
            For Each pair In row.Components.Where(Function(p) ComponentIndex(p.Key) >= 0)
                fractions(ComponentIndex(pair.Key)) = pair.Value
            Next
            composition.SetFractionsOn(fractions, If(row.MassBasis, Common.en_Basis.Mass, Common.en_Basis.MoleFraction))
            composition.Normalise()
            Return errors
        End Function

        Private Shared Function ComponentIndex(name As String) As Integer
            Return FlarenetApplication.Instance.GetComponents().FindIndex(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

    ''' <summary>One imported row: its name in the file, its link and its conditions in internal units (-32767 = not given).</summary>
    Friend Class ImportedSource

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public Property FlareName As String = String.Empty
        ''' <summary>0 control valve, 1 relief valve.</summary>
        Public Property Type As Integer
        Public Property MassFlow As Double = EmptyValue
        Public Property Temperature As Double = EmptyValue
        Public Property Pressure As Double = EmptyValue
        Public Property MolWt As Double = EmptyValue
        ''' <summary>Component name → fraction.</summary>
        Public ReadOnly Property Components As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>True when the fractions are mass fractions.</summary>
        Public Property MassBasis As Boolean

    End Class

End Namespace
