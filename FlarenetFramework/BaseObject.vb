Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports FnetResources

Namespace FlarenetFramework

    ''' <summary>
    ''' Base of every model object. A property that edit boxes reach by name is stored in a sim var
    ''' registered with AddVar, which makes it known to PropertyByName, Validate, SetPropertyValue
    ''' and DefaultValue:
    '''   Public ReadOnly Property Pressure As DoubleSimVar = AddVar(New DoubleSimVar("Pressure", en_UnitEnum.Pressure, EmptyValue, 0))
    ''' A plain-typed property wraps the var's Value in its Get/Set. Groups of properties checked
    ''' together are registered with AddCoupledRule.
    ''' </summary>
    Public MustInherit Class BaseObject
        Implements INotifyPropertyChanged

        ''' <summary>Messages starting with this text are warnings, not errors.</summary>
        Public Const WarningMessageLeadingString As String = "Warning: "

        Public Enum StageType
            Calculated = 0
        End Enum

        Private m_Vars As New Dictionary(Of String, SimVarBase)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_CoupledNames As New Dictionary(Of String, String())
        Private ReadOnly m_CoupledRules As New Dictionary(Of String, Func(Of Object(), String()))

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>Registers a sim var under its PropertyName and enters its default text.</summary>
        Protected Function AddVar(Of T As SimVarBase)(var As T) As T
            var.Owner = Me
            m_Vars(var.PropertyName) = var
            DefaultValue.Register(var)
            Return var
        End Function

        ''' <summary>
        ''' Registers a group checked together: rule gets the raw values in the order of names and
        ''' returns one message per member ("" = valid). It runs once every member passes its own rule.
        ''' </summary>
        Protected Sub AddCoupledRule(groupKey As String, names As String(), rule As Func(Of Object(), String()))
            m_CoupledNames(groupKey) = names
            m_CoupledRules(groupKey) = rule
        End Sub

        ''' <summary>Group key → the property names of the group.</summary>
        Public ReadOnly Property CoupledProperties As IDictionary(Of String, String())
            Get
                Return m_CoupledNames
            End Get
        End Property

        ''' <summary>The sim vars registered with AddVar, in registration order (export definitions list them).</summary>
        Friend ReadOnly Property SimVars As IEnumerable(Of SimVarBase)
            Get
                Return m_Vars.Values
            End Get
        End Property

        ''' <summary>The sim var of a property; dotted names walk nested objects. Nothing when unknown.</summary>
        Public Function PropertyByName(name As String) As SimVarBase
            If String.IsNullOrEmpty(name) Then Return Nothing
            Dim dot = name.IndexOf("."c)
            If dot >= 0 Then
                Dim child = TryCast(GetMember(Me, name.Substring(0, dot)), BaseObject)
                Return If(child Is Nothing, Nothing, child.PropertyByName(name.Substring(dot + 1)))
            End If
            Dim var As SimVarBase = Nothing
            m_Vars.TryGetValue(name, var)
            Return var
        End Function

        ''' <summary>"" when the raw edit-box value suits the property's rule (no sim var: no rule).</summary>
        Public Overridable Function Validate(propertyName As String, value As Object, index As Integer) As String
            Dim var = PropertyByName(propertyName)
            Return If(var Is Nothing, String.Empty, var.Validate(value))
        End Function

        ''' <summary>One message per member of the group: each member's own rule, then the group's rule.</summary>
        Public Overridable Function Validate(groupKey As String, values As Object(), index As Integer) As String()
            Dim names As String() = Nothing
            If Not m_CoupledNames.TryGetValue(groupKey, names) Then Return values.Select(Function(v) String.Empty).ToArray()
            Dim messages = names.Select(Function(n, i) Validate(n, values(i), index)).ToArray()
            If messages.All(Function(m) String.IsNullOrEmpty(m)) Then messages = m_CoupledRules(groupKey)(values)
            Return messages
        End Function

        ''' <summary>
        ''' The display text of a number (a sim var gives its display value) in the format of the
        ''' property (XmlUtility.GetFormat of the class that owns the last segment of the path).
        ''' Non-numbers and -32767 come back unchanged.
        ''' </summary>
        Public Function FormatValue(propertyPath As String, value As Object) As Object
            If TypeOf value Is SimVarBase Then value = DirectCast(value, SimVarBase).ValueAsObject
            If Not (TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal) Then Return value
            Dim number = Convert.ToDouble(value, CultureInfo.InvariantCulture)
            If number = EmptyValue Then Return value
            Dim parts = propertyPath.Split("."c)
            Dim owner As Object = Me
            For i = 0 To parts.Length - 2
                If owner IsNot Nothing Then owner = GetMember(owner, parts(i))
            Next
            Return number.ToString(XmlUtility.GetFormat(If(owner, Me).GetType().Name, parts.Last()), CultureInfo.CurrentCulture)
        End Function

        ''' <summary>The named public property, formatted as FormatValue does.</summary>
        Public Function GetPropertyValue(name As String, stage As StageType) As Object
            Dim info = Me.GetType().GetProperty(name)
            Return FormatValue(name, If(info Is Nothing, PropertyByName(name), info.GetValue(Me, Nothing)))
        End Function

        ''' <summary>Sets a property from a display value: through its sim var, else by reflection.</summary>
        Public Sub SetPropertyValue(name As String, value As Object)
            Dim var = PropertyByName(name)
            If var IsNot Nothing Then
                var.CopyValue(value, en_Units.DEFAULT)
                Return
            End If
            Dim info = Me.GetType().GetProperty(name)
            If value IsNot Nothing AndAlso Not info.PropertyType.IsInstanceOfType(value) Then
                value = If(info.PropertyType.IsEnum, [Enum].Parse(info.PropertyType, value.ToString(), True), Convert.ChangeType(value, info.PropertyType, CultureInfo.CurrentCulture))
            End If
            info.SetValue(Me, value, Nothing)
        End Sub

        ''' <summary>The resource text keyed by the class name.</summary>
        Public Overridable Function GetTypeDisplayName() As String
            Return FnetResources.ResourceHelper.GetString(Me.GetType().Name)
        End Function

        ''' <summary>
        ''' Variable key → display name for the formatted variables of a model class: the resource
        ''' text "Property_" &amp; key where there is one, else the key spelled out in words.
        ''' </summary>
        Friend Shared Function DisplayNames(className As String) As IDictionary(Of String, String)
            Dim names As New Dictionary(Of String, String)
            Dim formats As Dictionary(Of String, String) = Nothing
            If FlarenetApplication.Instance.GetPreferences().FormatDictionary.TryGetValue(className, formats) Then
                For Each key In formats.Keys
                    Dim text = ResourceHelper.GetString("Property_" & key)
                    names(key) = If(text = "Property_" & key, Regex.Replace(key, "(?<=[a-z])(?=[A-Z])", " "), text)
                Next
            End If
            Return names
        End Function

        ''' <summary>
        ''' A copy with its own sim vars (fields holding them are re-pointed) and no event handlers.
        ''' Other references are shared; override to copy more.
        ''' </summary>
        Public Overridable Function Clone() As Object
            Dim copy = DirectCast(MemberwiseClone(), BaseObject)
            copy.PropertyChangedEvent = Nothing
            copy.m_Vars = New Dictionary(Of String, SimVarBase)(StringComparer.OrdinalIgnoreCase)
            Dim copies As New Dictionary(Of SimVarBase, SimVarBase)
            For Each pair In m_Vars
                Dim var = pair.Value.Copy()
                var.Owner = copy
                copy.m_Vars.Add(pair.Key, var)
                copies.Add(pair.Value, var)
            Next
            Dim type = Me.GetType()
            While type IsNot Nothing
                For Each field In type.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    Dim var = TryCast(field.GetValue(Me), SimVarBase)
                    If var IsNot Nothing AndAlso copies.ContainsKey(var) Then field.SetValue(copy, copies(var))
                Next
                type = type.BaseType
            End While
            Return copy
        End Function

        ''' <summary>Copies the value of each sim var of source into this object's var of the same name.</summary>
        Protected Sub CopyValuesFrom(source As BaseObject)
            For Each pair In source.m_Vars
                Dim var As SimVarBase = Nothing
                If m_Vars.TryGetValue(pair.Key, var) Then var.SetFrom(pair.Value)
            Next
        End Sub

        Private Shared Function GetMember(target As Object, name As String) As Object
            Dim info = target.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            Return If(info Is Nothing, Nothing, info.GetValue(target, Nothing))
        End Function

    End Class

End Namespace
