Imports System.Globalization

Namespace FlarenetFramework

    ''' <summary>
    ''' The storage of one model property, registered with its owner by BaseObject.AddVar. It
    ''' carries the property's rule: Required, the type's own checks (numbers, enum members, the
    ''' range of DoubleSimVar/IntegerSimVar) and an optional Check on the owner. WriteRaw and
    ''' ReadRaw give its value as text for the settings files.
    ''' </summary>
    Public MustInherit Class SimVarBase

        Protected Sub New(propertyName As String)
            Me.PropertyName = propertyName
        End Sub

        Public ReadOnly Property PropertyName As String
        ''' <summary>The object the var is registered with.</summary>
        Public Property Owner As BaseObject
        ''' <summary>An empty value is refused.</summary>
        Public Property Required As Boolean
        ''' <summary>An extra rule on (owner, raw value): "" or a message.</summary>
        Public Property Check As Func(Of BaseObject, Object, String)

        ''' <summary>The owner's class name, the first key of DefaultValue.DefaultValueDictionary.</summary>
        Public ReadOnly Property ClassName As String
            Get
                Return If(Owner Is Nothing, String.Empty, Owner.GetType().Name)
            End Get
        End Property

        Public MustOverride ReadOnly Property ValueAsObject As Object

        ''' <summary>The display unit; "" for values without one.</summary>
        Public Overridable ReadOnly Property Unit As String
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>Sets the value from a raw value given in the unit set (DEFAULT = current).</summary>
        Public MustOverride Sub CopyValue(value As Object, units As Common.en_Units)

        ''' <summary>"" when the raw edit-box value is acceptable, else the message.</summary>
        Public Function Validate(value As Object) As String
            Dim message As String = String.Empty
            If String.IsNullOrWhiteSpace(Convert.ToString(value, CultureInfo.CurrentCulture)) Then
                If Required Then message = PropertyName & " must not be empty."
            Else
                message = CheckValue(value)
            End If
            If String.IsNullOrEmpty(message) AndAlso Check IsNot Nothing Then message = Check(Owner, value)
            Return message
        End Function

        ''' <summary>The type's own check of a non-empty raw value.</summary>
        Protected MustOverride Function CheckValue(value As Object) As String

        ''' <summary>A copy not yet registered with any owner.</summary>
        Friend Function Copy() As SimVarBase
            Return DirectCast(MemberwiseClone(), SimVarBase)
        End Function

        ''' <summary>Takes the value of another var of the same kind.</summary>
        Friend Overridable Sub SetFrom(other As SimVarBase)
            CopyValue(other.ValueAsObject, Common.en_Units.DEFAULT)
        End Sub

        ''' <summary>The value as text that ReadRaw reads back: quantities as internal values, invariant culture.</summary>
        Friend Function WriteRaw() As String
            Dim quantity = TryCast(Me, DoubleSimVar)
            If quantity IsNot Nothing Then Return quantity.InternalValue.ToString("R", CultureInfo.InvariantCulture)
            Return Convert.ToString(ValueAsObject, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Sets the value from WriteRaw's text.</summary>
        Friend Sub ReadRaw(text As String)
            Dim quantity = TryCast(Me, DoubleSimVar)
            If quantity IsNot Nothing Then
                quantity.InternalValue = Double.Parse(text, CultureInfo.InvariantCulture)
            ElseIf TypeOf ValueAsObject Is Integer Then
                CopyValue(Integer.Parse(text, CultureInfo.InvariantCulture), Common.en_Units.DEFAULT)
            Else
                CopyValue(text, Common.en_Units.DEFAULT)
            End If
        End Sub

        Protected Sub NotifyOwner()
            If Owner IsNot Nothing Then Owner.OnPropertyChanged(PropertyName)
        End Sub

        Protected Function InvalidValueMessage(value As Object) As String
            Return String.Format(CultureInfo.CurrentCulture, "{0}: '{1}' is not a valid value.", PropertyName, value)
        End Function

    End Class

    ''' <summary>A sim var holding a T: String, Boolean, an enum...</summary>
    Public Class SimVarBase(Of T)
        Inherits SimVarBase

        Protected m_Value As T

        Public Sub New(propertyName As String, defaultValue As T)
            MyBase.New(propertyName)
            m_Value = defaultValue
        End Sub

        Public Overridable Property Value As T
            Get
                Return m_Value
            End Get
            Set(value As T)
                m_Value = value
                NotifyOwner()
            End Set
        End Property

        Public Overrides ReadOnly Property ValueAsObject As Object
            Get
                Return Value
            End Get
        End Property

        Public Overrides Sub CopyValue(value As Object, units As Common.en_Units)
            Dim result As T
            If Not TryConvert(value, result) Then Throw New Exceptions.DataInvalidException(InvalidValueMessage(value))
            Me.Value = result
        End Sub

        ''' <summary>Takes the stored (internal) value as it is.</summary>
        Friend Overrides Sub SetFrom(other As SimVarBase)
            m_Value = DirectCast(other, SimVarBase(Of T)).m_Value
            NotifyOwner()
        End Sub

        Protected Overrides Function CheckValue(value As Object) As String
            Dim result As T
            Return If(TryConvert(value, result), String.Empty, InvalidValueMessage(value))
        End Function

        ''' <summary>Converts a raw value (current culture; enum names ignoring case, or numbers of defined members).</summary>
        Protected Overridable Function TryConvert(value As Object, ByRef result As T) As Boolean
            If TypeOf value Is T Then
                result = DirectCast(value, T)
                Return True
            End If
            Try
                If GetType(T).IsEnum Then
                    Dim text = Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
                    result = DirectCast([Enum].Parse(GetType(T), text, True), T)
                    Return [Enum].IsDefined(GetType(T), result)
                End If
                result = DirectCast(Convert.ChangeType(value, GetType(T), CultureInfo.CurrentCulture), T)
                Return True
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                Return False
            End Try
        End Function

        ''' <summary>The value's text in the invariant culture.</summary>
        Public Overrides Function ToString() As String
            Return Convert.ToString(Value, CultureInfo.InvariantCulture)
        End Function

    End Class

    ''' <summary>
    ''' A quantity: InternalValue in internal (SI) units, Value in the current display units.
    ''' Minimum and Maximum are internal values. -32767 (no value) is never converted.
    ''' </summary>
    Public Class DoubleSimVar
        Inherits SimVarBase(Of Double)
        Implements Interfaces.IDouble

        Public Sub New(propertyName As String, unitType As Common.en_UnitEnum, defaultValue As Double, Optional minimum As Double = Double.NegativeInfinity, Optional maximum As Double = Double.PositiveInfinity)
            MyBase.New(propertyName, defaultValue)
            Me.UnitType = unitType
            Me.Minimum = minimum
            Me.Maximum = maximum
        End Sub

        Public ReadOnly Property UnitType As Common.en_UnitEnum
        Public Property Minimum As Double
        Public Property Maximum As Double

        Public Property InternalValue As Double
            Get
                Return m_Value
            End Get
            Set(value As Double)
                m_Value = value
                NotifyOwner()
            End Set
        End Property

        Public Overrides Property Value As Double
            Get
                Return UnitConversion.FromInternal(m_Value, UnitType, Common.en_Units.DEFAULT)
            End Get
            Set(value As Double)
                InternalValue = UnitConversion.ToInternal(value, UnitType, Common.en_Units.DEFAULT)
            End Set
        End Property

        Public Overrides ReadOnly Property Unit As String
            Get
                Return UnitConversion.GetUnit(UnitType, Common.en_Units.DEFAULT)
            End Get
        End Property

        ''' <summary>A blank value sets -32767 (no value).</summary>
        Public Overrides Sub CopyValue(value As Object, units As Common.en_Units)
            Dim result As Double = EmptyValue
            If Not String.IsNullOrWhiteSpace(Convert.ToString(value, CultureInfo.CurrentCulture)) AndAlso Not TryConvert(value, result) Then Throw New Exceptions.DataInvalidException(InvalidValueMessage(value))
            InternalValue = UnitConversion.ToInternal(result, UnitType, units)
        End Sub

        Protected Overrides Function CheckValue(value As Object) As String
            Dim result As Double
            If Not TryConvert(value, result) Then Return InvalidValueMessage(value)
            Dim internal = UnitConversion.ToInternal(result, UnitType, Common.en_Units.DEFAULT)
            If internal < Minimum Then Return LimitMessage("less", Minimum)
            If internal > Maximum Then Return LimitMessage("more", Maximum)
            Return String.Empty
        End Function

        Private Function LimitMessage(word As String, limit As Double) As String
            Dim shown = UnitConversion.FromInternal(limit, UnitType, Common.en_Units.DEFAULT)
            Return String.Format(CultureInfo.CurrentCulture, "{0} must not be {1} than {2:G6} {3}", PropertyName, word, shown, Unit).TrimEnd() & "."
        End Function

        Protected Overrides Function TryConvert(value As Object, ByRef result As Double) As Boolean
            Return Double.TryParse(Convert.ToString(value, CultureInfo.CurrentCulture), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, result)
        End Function

    End Class

    ''' <summary>A whole number between Minimum and Maximum; never empty, as CopyValue takes no blank.</summary>
    Public Class IntegerSimVar
        Inherits SimVarBase(Of Integer)

        Public Sub New(propertyName As String, defaultValue As Integer, Optional minimum As Integer = Integer.MinValue, Optional maximum As Integer = Integer.MaxValue)
            MyBase.New(propertyName, defaultValue)
            Required = True
            Me.Minimum = minimum
            Me.Maximum = maximum
        End Sub

        Public Property Minimum As Integer
        Public Property Maximum As Integer

        Protected Overrides Function CheckValue(value As Object) As String
            Dim result As Integer
            If Not TryConvert(value, result) Then Return InvalidValueMessage(value)
            If result < Minimum OrElse result > Maximum Then
                Return String.Format(CultureInfo.CurrentCulture, "{0} must be between {1} and {2}.", PropertyName, Minimum, Maximum)
            End If
            Return String.Empty
        End Function

        Protected Overrides Function TryConvert(value As Object, ByRef result As Integer) As Boolean
            Return Integer.TryParse(Convert.ToString(value, CultureInfo.CurrentCulture), NumberStyles.Integer Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, result)
        End Function

    End Class

    ''' <summary>
    ''' Class name → property name → default text (display value, invariant culture). AddVar
    ''' enters each registered var's initial value unless an entry exists; editors may overwrite.
    ''' </summary>
    Public Class DefaultValue

        Public Shared ReadOnly Property DefaultValueDictionary As New Dictionary(Of String, Dictionary(Of String, String))

        Friend Shared Sub Register(var As SimVarBase)
            Dim props As Dictionary(Of String, String) = Nothing
            If Not DefaultValueDictionary.TryGetValue(var.ClassName, props) Then
                props = New Dictionary(Of String, String)
                DefaultValueDictionary.Add(var.ClassName, props)
            End If
            If Not props.ContainsKey(var.PropertyName) Then props.Add(var.PropertyName, var.ToString())
        End Sub

    End Class

End Namespace
