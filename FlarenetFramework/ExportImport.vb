Imports System.Globalization
Imports System.IO
Imports System.Xml

Namespace FlarenetFramework

    ''' <summary>
    ''' Export and import of model data. The definition (DefDocument, saved as .fne or .fni) has
    ''' one element per object kind, holding one empty element per field and the kinds it
    ''' contains (source data under a source). Attributes flag what is exported or imported and
    ''' where it goes. The data are handled as an XML document of groups, items and fields;
    ''' the Excel and Access formats convert that document to and from tables.
    ''' </summary>
    Public MustInherit Class ExportImportBase

        Public Enum en_FileType
            mdb = 0
            <NotShownInEditor> Access = 0
            xls = 1
            <NotShownInEditor> Excel = 1
            xml = 2
        End Enum

        ''' <summary>Root element name of definitions and data files.</summary>
        Friend Const RootName As String = "Flarenet"
        Friend Const YesText As String = "Yes"

        ''' <summary>Roles of the definition attributes, indexes into AttributeNames.</summary>
        Friend Const FlagRole As Integer = 0, ContainedRole As Integer = 1, GroupRole As Integer = 2, ItemRole As Integer = 3,
            ArrangementRole As Integer = 4, StartRole As Integer = 5, PerItemRole As Integer = 6

        Public Event ProgressEvent(value As String)
        Public Event ItemEvent(value As String)

        Public Property FileType As en_FileType
        Public Property FileName As String
        Public Property Version As String
        ''' <summary>"Yes" or "No": the flag a generated definition gives every kind and field.</summary>
        Public Property ExportOrImport As String = YesText
        Public Property DefDocument As XDocument

        ''' <summary>The attribute names of the roles: flag, contained, group, item, arrangement, start, per item.</summary>
        Friend MustOverride ReadOnly Property AttributeNames As String()

        Friend Function Attr(role As Integer) As String
            Return AttributeNames(role)
        End Function

        ''' <summary>Builds the definition of every kind of the open case, each kind and field flagged with ExportOrImport.</summary>
        Public Sub GetDefXML(generate As Boolean)
            Dim root As New XElement(RootName, New XAttribute("Version", If(Version, String.Empty)))
            For Each kind In ExportKind.Catalog()
                root.Add(DefineKind(kind, False))
            Next
            DefDocument = New XDocument(root)
        End Sub

        ''' <summary>Loads a saved definition (.fne or .fni).</summary>
        Public Sub GetDefXML(path As String)
            DefDocument = XDocument.Load(path)
        End Sub

        Private Function DefineKind(kind As ExportKind, contained As Boolean) As XElement
            Dim el As New XElement(kind.Name)
            Dim values = {ExportOrImport, If(contained, YesText, "No"), kind.Group, kind.Name, "Row", "1", "1"}
            For role = 0 To values.Length - 1
                el.SetAttributeValue(Attr(role), values(role))
            Next
            For Each field In kind.Fields
                el.Add(New XElement(field, New XAttribute(Attr(FlagRole), ExportOrImport), New XAttribute(Common.en_Attribute.customizedname.ToString(), String.Empty)))
            Next
            For Each child In kind.Children
                el.Add(DefineKind(child, True))
            Next
            Return el
        End Function

        ''' <summary>True when the element or anything below it is flagged.</summary>
        Public Function IsExportOrImport(element As XElement) As Boolean
            Return element.DescendantsAndSelf().Any(Function(e) IsFlagged(e))
        End Function

        Friend Function IsFlagged(element As XElement) As Boolean
            Return String.Equals(XmlUtility.GetAttributeValue(element, Attr(FlagRole)), YesText, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The attribute's value; "" when the node has none.</summary>
        Public Function GetAttribute(node As XmlNode, name As String) As String
            Dim attribute = If(node Is Nothing OrElse node.Attributes Is Nothing, Nothing, node.Attributes(name))
            Return If(attribute Is Nothing, String.Empty, attribute.Value)
        End Function

        ''' <summary>True when the kind is marked as contained in its parent.</summary>
        Public Function IsContained(node As XmlNode) As Boolean
            Return String.Equals(GetAttribute(node, Attr(ContainedRole)), YesText, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Gives the contained child the parent's target: group, arrangement, start and size per item.</summary>
        Public Sub HandleContainedChildNode(parent As XElement, child As XElement)
            For Each role In {GroupRole, ArrangementRole, StartRole, PerItemRole}
                child.SetAttributeValue(Attr(role), XmlUtility.GetAttributeValue(parent, Attr(role)))
            Next
        End Sub

        Protected Sub OnProgress(text As String)
            RaiseEvent ProgressEvent(text)
        End Sub

        Protected Sub OnItem(text As String)
            RaiseEvent ItemEvent(text)
        End Sub

        ''' <summary>The definition element of the kind whose group is groupName (Nothing when none).</summary>
        Friend Function KindOfGroup(groupName As String) As XElement
            Return DefDocument.Root.Elements().FirstOrDefault(Function(e) String.Equals(GroupTag(e), groupName, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function GroupTag(kindElement As XElement) As String
            Return Tag(XmlUtility.GetAttributeValue(kindElement, Attr(GroupRole)), kindElement.Name.LocalName)
        End Function

        Friend Function ItemTag(kindElement As XElement) As String
            Return Tag(XmlUtility.GetAttributeValue(kindElement, Attr(ItemRole)), kindElement.Name.LocalName)
        End Function

        ''' <summary>The tag of a field in the data: its customized name, else its own name.</summary>
        Friend Shared Function FieldTag(fieldElement As XElement) As String
            Return Tag(XmlUtility.GetAttributeValue(fieldElement, Common.en_Attribute.customizedname.ToString()), fieldElement.Name.LocalName)
        End Function

        Friend Shared Function Tag(text As String, fallback As String) As String
            Return XmlConvert.EncodeLocalName(If(String.IsNullOrWhiteSpace(text), fallback, text.Trim()))
        End Function

        ''' <summary>The field elements (leaves) of a kind element.</summary>
        Friend Shared Function FieldsOf(kindElement As XElement) As IEnumerable(Of XElement)
            Return kindElement.Elements().Where(Function(e) Not e.HasElements)
        End Function

        ''' <summary>The contained kinds of a kind element.</summary>
        Friend Shared Function ChildKindsOf(kindElement As XElement) As IEnumerable(Of XElement)
            Return kindElement.Elements().Where(Function(e) e.HasElements)
        End Function

        ''' <summary>An integer attribute of a kind; fallback when it is not a number.</summary>
        Friend Function Number(kindElement As XElement, role As Integer, fallback As Integer) As Integer
            Dim value As Integer
            Return If(Integer.TryParse(XmlUtility.GetAttributeValue(kindElement, Attr(role)), value) AndAlso value > 0, value, fallback)
        End Function

        Friend Function IsColumnArrangement(kindElement As XElement) As Boolean
            Return String.Equals(XmlUtility.GetAttributeValue(kindElement, Attr(ArrangementRole)), "Column", StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

    ''' <summary>Writes the flagged model data to a file.</summary>
    Public MustInherit Class Export
        Inherits ExportImportBase

        ''' <summary>The wizard's option; the data are written in internal (SI) units, independent of the display set.</summary>
        Public Property ForceDefaultBasis As Boolean
        ''' <summary>True: replace the file; False: keep the groups of an existing file that this export does not write.</summary>
        Public Property Clear As Boolean = True

        Friend Overrides ReadOnly Property AttributeNames As String()
            Get
                Return {"ExportImport", "Batch", "GroupTag", "ItemTag", "Arrangement", "FirstRow", "RowsPerItem"}
            End Get
        End Property

        ''' <summary>Writes the data of every flagged kind to fileName, raising progress and item events.</summary>
        Public Sub Save(showProgress As Boolean, fileName As String)
            Write(BuildData(), fileName)
            OnProgress("Export finished")
        End Sub

        ''' <summary>Writes the data document in the file's format.</summary>
        Protected MustOverride Sub Write(data As XDocument, fileName As String)

        ''' <summary>The data: one group per flagged kind, one item per object, one element per flagged field.</summary>
        Friend Function BuildData() As XDocument
            Dim root As New XElement(RootName)
            Dim kinds = ExportKind.Catalog()
            For Each kindEl In DefDocument.Root.Elements().Where(Function(e) IsFlagged(e))
                Dim kind = kinds.FirstOrDefault(Function(k) k.Name = kindEl.Name.LocalName)
                If kind Is Nothing Then Continue For
                OnProgress("Exporting " & kind.Group)
                root.Add(New XElement(GroupTag(kindEl), kind.Items(Nothing).Select(Function(o) ItemData(kind, kindEl, Nothing, o))))
            Next
            Return New XDocument(root)
        End Function

        Private Function ItemData(kind As ExportKind, kindEl As XElement, parent As BaseObject, item As BaseObject) As XElement
            OnItem(kind.KeyOf(parent, item))
            Dim el As New XElement(ItemTag(kindEl))
            For Each field In FieldsOf(kindEl).Where(Function(f) IsFlagged(f))
                Dim var = item.PropertyByName(field.Name.LocalName)
                If var IsNot Nothing Then
                    el.Add(New XElement(FieldTag(field), ExportKind.ValueText(var)))
                ElseIf field.Name.LocalName = kind.KeyField Then
                    el.Add(New XElement(FieldTag(field), kind.KeyOf(parent, item)))
                End If
            Next
            For Each childEl In ChildKindsOf(kindEl).Where(Function(e) IsFlagged(e))
                Dim child = kind.Children.FirstOrDefault(Function(k) k.Name = childEl.Name.LocalName)
                If child IsNot Nothing Then el.Add(child.Items(item).Select(Function(o) ItemData(child, childEl, item, o)))
            Next
            Return el
        End Function

        ''' <summary>With Clear off, the groups of an existing data document that data does not hold are kept.</summary>
        Friend Function Merge(data As XDocument, existing As XDocument) As XDocument
            If Clear OrElse existing Is Nothing Then Return data
            For Each group In existing.Root.Elements().Reverse()
                If data.Root.Element(group.Name) Is Nothing Then data.Root.AddFirst(group)
            Next
            Return data
        End Function

    End Class

    ''' <summary>Reads a data file and creates or updates the model objects the definition flags.</summary>
    Public MustInherit Class Import
        Inherits ExportImportBase

        Private m_Data As XDocument
        Private m_Skipped As Boolean
        Private ReadOnly m_Log As New List(Of String)

        ''' <summary>Import into a new case.</summary>
        Public Property AsNew As Boolean
        Public Property LogImport As Boolean
        Public Property LogFileName As String

        Friend Overrides ReadOnly Property AttributeNames As String()
            Get
                Return {"export", "contains", "itemGroupTag", "ItemTag", "dataInCells", "dataStartAt", "RowsPerItem"}
            End Get
        End Property

        ''' <summary>The file's data as a document of groups, items and fields.</summary>
        Protected MustOverride Function ReadData() As XDocument

        Private ReadOnly Property Data As XDocument
            Get
                If m_Data Is Nothing Then m_Data = ReadData()
                Return m_Data
            End Get
        End Property

        ''' <summary>The names of the groups in the file.</summary>
        Public Function GetItemNames() As IEnumerable(Of String)
            Return Data.Root.Elements().Select(Function(e) XmlConvert.DecodeName(e.Name.LocalName)).ToList()
        End Function

        ''' <summary>The first element of the file at a path such as "Pipes/Pipe", as an XmlNode.</summary>
        Public Function GetNodeThroughPath(path As String) As XmlNode
            Dim names = path.Split("/"c).Select(Function(p) XmlConvert.EncodeLocalName(p.Trim()))
            Dim el = Data.Root
            For Each name In names
                If el IsNot Nothing Then el = el.Element(name)
            Next
            Return If(el Is Nothing, Nothing, el.GetXMLNode())
        End Function

        ''' <summary>True when the last load skipped items or values that were missing or invalid.</summary>
        Public Function SkippedInCompleteData() As Boolean
            Return m_Skipped
        End Function

        ''' <summary>Creates or updates the flagged objects (optionally in a new case) and writes the log.</summary>
        Public Sub LoadDataToFramework(showProgress As Boolean)
            m_Skipped = False
            m_Log.Clear()
            m_Data = Nothing
            Dim data = Me.Data
            If AsNew Then FlarenetApplication.Instance.NewCase()
            Dim kinds = ExportKind.Catalog()
            For Each kindEl In DefDocument.Root.Elements().Where(Function(e) IsFlagged(e))
                Dim kind = kinds.FirstOrDefault(Function(k) k.Name = kindEl.Name.LocalName)
                Dim group = data.Root.Element(GroupTag(kindEl))
                If kind Is Nothing OrElse group Is Nothing Then Continue For
                OnProgress("Importing " & kind.Group)
                For Each itemEl In group.Elements(ItemTag(kindEl))
                    LoadItem(kind, kindEl, Nothing, itemEl)
                Next
            Next
            If LogImport AndAlso Not String.IsNullOrEmpty(LogFileName) Then File.WriteAllLines(LogFileName, m_Log)
            OnProgress("Import finished")
        End Sub

        Private Sub LoadItem(kind As ExportKind, kindEl As XElement, parent As BaseObject, itemEl As XElement)
            Dim fields = FieldsOf(kindEl).Where(Function(f) IsFlagged(f)).ToList()
            Dim keyField = fields.FirstOrDefault(Function(f) f.Name.LocalName = kind.KeyField)
            Dim keyEl = If(keyField Is Nothing, Nothing, itemEl.Element(FieldTag(keyField)))
            If keyEl Is Nothing OrElse String.IsNullOrWhiteSpace(keyEl.Value) Then
                Skip(kind.Name & ": an item without " & kind.KeyField & " was skipped.")
                Return
            End If
            Dim key = keyEl.Value.Trim()
            OnItem(key)
            Dim item = kind.Find(parent, key)
            If item Is Nothing Then item = If(kind.Create Is Nothing, Nothing, kind.Create(parent, key))
            If item Is Nothing Then
                Skip(kind.Name & " " & key & " was skipped: it cannot be created.")
                Return
            End If
            m_Log.Add(kind.Name & " " & key & " imported.")
            For Each field In fields
                Dim valueEl = itemEl.Element(FieldTag(field))
                Dim var = item.PropertyByName(field.Name.LocalName)
                If valueEl Is Nothing OrElse var Is Nothing Then Continue For
                Dim message = ExportKind.SetValueText(var, valueEl.Value)
                If Not String.IsNullOrEmpty(message) Then Skip(kind.Name & " " & key & ": " & message)
            Next
            For Each childEl In ChildKindsOf(kindEl).Where(Function(e) IsFlagged(e))
                Dim child = kind.Children.FirstOrDefault(Function(k) k.Name = childEl.Name.LocalName)
                If child Is Nothing Then Continue For
                For Each childItem In itemEl.Elements(ItemTag(childEl))
                    LoadItem(child, childEl, item, childItem)
                Next
            Next
        End Sub

        Private Sub Skip(message As String)
            m_Skipped = True
            m_Log.Add(message)
        End Sub

    End Class

    ''' <summary>
    ''' One kind of exportable object: its fields (the key, then the sim vars of a sample), the
    ''' objects of the open case, the key naming an object, how a missing one is created, and
    ''' the kinds it contains.
    ''' </summary>
    Friend Class ExportKind

        Public Property Name As String
        Public Property Group As String
        ''' <summary>The field naming an object: a sim var, or a field of its own when Key computes it.</summary>
        Public Property KeyField As String = "Name"
        Public Property Sample As BaseObject
        ''' <summary>Parent object (Nothing for top-level kinds) → its objects of this kind.</summary>
        Public Property Items As Func(Of BaseObject, IEnumerable(Of BaseObject))
        ''' <summary>Parent, object → its key; Nothing: the KeyField var.</summary>
        Public Property Key As Func(Of BaseObject, BaseObject, String)
        ''' <summary>Parent, key → a new object; Nothing when objects of the kind cannot be created.</summary>
        Public Property Create As Func(Of BaseObject, String, BaseObject)
        Public ReadOnly Property Children As New List(Of ExportKind)

        Public ReadOnly Property Fields As IEnumerable(Of String)
            Get
                Dim names = Sample.SimVars.Select(Function(v) v.PropertyName).ToList()
                If Not names.Contains(KeyField) Then names.Insert(0, KeyField)
                Return names
            End Get
        End Property

        Public Function KeyOf(parent As BaseObject, item As BaseObject) As String
            If Key IsNot Nothing Then Return Key(parent, item)
            Dim var = item.PropertyByName(KeyField)
            Return If(var Is Nothing, String.Empty, var.ToString())
        End Function

        Public Function Find(parent As BaseObject, key As String) As BaseObject
            Return Items(parent).FirstOrDefault(Function(i) String.Equals(KeyOf(parent, i).Trim(), key, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The kinds of the open case: scenarios first (source data refer to them), then one kind
        ''' per node class, sources with their data in each scenario.
        ''' </summary>
        Public Shared Function Catalog() As List(Of ExportKind)
            Dim app = FlarenetApplication.Instance
            Dim kinds As New List(Of ExportKind)
            kinds.Add(New ExportKind With {
                .Name = "Scenario", .Group = "Scenarios", .Sample = app.CurrentCase.ScenManager.CreateScenario(Nothing, True),
                .Items = Function(p) app.GetScenarios(), .Create = Function(p, key) NewScenario(key)})
            Dim nodeTypes = ModelTypes().Where(Function(t) t.IsSubclassOf(GetType(UnitOperationBase)) AndAlso
                Not t.IsAbstract AndAlso t.IsPublic AndAlso t.GetConstructor(Type.EmptyTypes) IsNot Nothing).OrderBy(Function(t) t.Name)
            For Each nodeType In nodeTypes
                Dim type = nodeType
                Dim kind As New ExportKind With {
                    .Name = type.Name, .Group = type.Name & "s", .Sample = DirectCast(Activator.CreateInstance(type), BaseObject),
                    .Items = Function(p) app.GetUnitOps().Where(Function(n) n.GetType() Is type).ToList(),
                    .Create = Function(p, key) NewNode(type, key)}
                If GetType(SourceBase).IsAssignableFrom(type) Then
                    kind.Children.Add(New ExportKind With {
                        .Name = "SourceData", .Group = "SourceData", .KeyField = "Scenario", .Sample = New SourceData(),
                        .Items = Function(p) app.GetScenarios().Select(Function(s) DirectCast(s.GetSourceData(DirectCast(p, UnitOperationBase).UID), BaseObject)).ToList(),
                        .Key = Function(p, sd) app.GetScenarios().First(Function(s) s.GetSourceData(DirectCast(p, UnitOperationBase).UID) Is sd).Name})
                End If
                kinds.Add(kind)
            Next
            Return kinds
        End Function

        ''' <summary>The model's classes that load (those tied to WPF do not load where WPF is missing).</summary>
        Private Shared Function ModelTypes() As IEnumerable(Of Type)
            Try
                Return GetType(UnitOperationBase).Assembly.GetTypes()
            Catch ex As Reflection.ReflectionTypeLoadException
                Return ex.Types.Where(Function(t) t IsNot Nothing)
            End Try
        End Function

        Private Shared Function NewScenario(name As String) As Scenario
            Dim list = FlarenetApplication.Instance.CurrentCase.ScenManager
            Dim s = list.CreateScenario(name, False)
            list.AddScenario(s)
            Return s
        End Function

        Private Shared Function NewNode(type As Type, name As String) As UnitOperationBase
            Dim node = DirectCast(FlarenetApplication.Instance.CreateNewUnitOperationObject(Nothing, type, True, False), UnitOperationBase)
            node.Name = name
            Return node
        End Function

        ''' <summary>The stored text of a value: quantities in internal (SI) units, all in the invariant culture.</summary>
        Public Shared Function ValueText(var As SimVarBase) As String
            Dim quantity = TryCast(var, DoubleSimVar)
            Return If(quantity Is Nothing, var.ToString(), quantity.InternalValue.ToString("R", CultureInfo.InvariantCulture))
        End Function

        ''' <summary>Sets a value from its stored text after the var's rule; returns "" or the rule's message.</summary>
        Public Shared Function SetValueText(var As SimVarBase, text As String) As String
            Dim quantity = TryCast(var, DoubleSimVar)
            Dim message As String
            If quantity Is Nothing Then
                message = var.Validate(text)
                If String.IsNullOrEmpty(message) Then var.CopyValue(text, Common.en_Units.DEFAULT)
                Return message
            End If
            Dim internal As Double
            If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, internal) Then Return var.PropertyName & ": '" & text & "' is not a number."
            message = If(internal = EmptyValue, var.Validate(String.Empty), var.Validate(UnitConversion.FromInternal(internal, quantity.UnitType, Common.en_Units.DEFAULT)))
            If String.IsNullOrEmpty(message) Then quantity.InternalValue = internal
            Return message
        End Function

    End Class

End Namespace
