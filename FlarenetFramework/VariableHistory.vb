Namespace FlarenetFramework

    ''' <summary>
    ''' A variable a data logger records: a property (of the result class PropertyClass) of one
    ''' flowsheet object, with its stream end, phase and component where the property has them.
    ''' Two variables are equal when they name the same value.
    ''' </summary>
    Public Class Variable

        Public Sub New()
        End Sub

        Public Sub New(objectName As String, objectType As Type, propertyName As String, friendlyName As String)
            Me.ObjectName = objectName
            Me.ObjectType = objectType
            Me.PropertyName = propertyName
            PropertyFriendlyName = friendlyName
        End Sub

        Public Property ObjectName As String
        Public Property ObjectType As Type
        Public Property PropertyName As String
        ''' <summary>The name shown, e.g. "Temperature(UpStream)(Vapour)".</summary>
        Public Property PropertyFriendlyName As String
        ''' <summary>The path of the property's owner, e.g. "ResObj.Phase."; Nothing for the object itself.</summary>
        Public Property PropertyClass As String
        ''' <summary>The quantity of the variable, which its logged values are converted by.</summary>
        Public Property UnitType As en_UnitEnum
        ''' <summary>0 = no stream, 1 = upstream end, 2 = downstream end.</summary>
        Public Property PropertyIndex As Integer
        ''' <summary>The phase (0 feed … 4 mixed liquid); -1 = none.</summary>
        Public Property PhaseIndex As Integer = -1
        ''' <summary>The position of the component in the case's list; -1 = none.</summary>
        Public Property ComponentIndex As Integer = -1

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, Variable)
            Return other IsNot Nothing AndAlso other.ObjectName = ObjectName AndAlso Equals(other.ObjectType, ObjectType) AndAlso
                other.PropertyName = PropertyName AndAlso other.PropertyClass = PropertyClass AndAlso
                other.PropertyIndex = PropertyIndex AndAlso other.PhaseIndex = PhaseIndex AndAlso other.ComponentIndex = ComponentIndex
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return (If(ObjectName, "") & "|" & If(PropertyName, "")).GetHashCode() Xor PropertyIndex Xor (PhaseIndex << 4) Xor (ComponentIndex << 8)
        End Function

    End Class

    ''' <summary>The values logged for one variable, in the display units of the case; equal when their variables are.</summary>
    Public Class VariableHistory

        Public Property VariableReference As Variable
        ''' <summary>The logged values, one per time of the logger's TimeArray (the name is the program's own).</summary>
        Public Property Histrory As New myListOfDouble()

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, VariableHistory)
            Return other IsNot Nothing AndAlso Equals(other.VariableReference, VariableReference)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(VariableReference Is Nothing, 0, VariableReference.GetHashCode())
        End Function

    End Class

    ''' <summary>A list of logged values.</summary>
    Public Class myListOfDouble
        Inherits List(Of Double)
    End Class

End Namespace
