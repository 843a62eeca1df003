Imports System.Globalization

Namespace FlarenetFramework

    ''' <summary>Copying and writing out the values of the registered sim vars.</summary>
    Partial Public Class BaseObject

        ''' <summary>The registered sim vars.</summary>
        Protected Friend ReadOnly Property Vars As IEnumerable(Of SimVarBase)
            Get
                Return m_Vars.Values
            End Get
        End Property

        ''' <summary>Gives every var the value of the var of the same name in source (quantities as internal values).</summary>
        Protected Sub CopyVarValues(source As BaseObject)
            For Each var In Vars
                var.CopyRaw(source.PropertyByName(var.PropertyName))
            Next
        End Sub

    End Class

    Partial Public MustInherit Class SimVarBase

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

        ''' <summary>Takes the value of another var of the same kind.</summary>
        Friend Overridable Sub CopyRaw(source As SimVarBase)
            Dim quantity = TryCast(Me, DoubleSimVar)
            If quantity IsNot Nothing Then
                quantity.InternalValue = DirectCast(source, DoubleSimVar).InternalValue
            Else
                CopyValue(source.ValueAsObject, Common.en_Units.DEFAULT)
            End If
        End Sub

    End Class

End Namespace
