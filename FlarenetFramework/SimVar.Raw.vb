Imports System.Globalization

Namespace FlarenetFramework

    Partial Public Class BaseObject

        ''' <summary>The registered sim vars.</summary>
        Protected Friend ReadOnly Property Vars As IEnumerable(Of SimVarBase)
            Get
                Return m_Vars.Values
            End Get
        End Property

    End Class

    ''' <summary>A var's value as text for the settings files.</summary>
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

    End Class

End Namespace
