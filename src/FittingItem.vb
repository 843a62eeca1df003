' Holds a named fitting with two coefficients, K1 and K2, fixed by the constructor and only
' readable afterwards; ToString yields the name, so anything displaying the object shows that
' name.
Imports System.ComponentModel

Public Class FittingItem


    Public Sub New(ByVal name As String, ByVal k1 As Double, ByVal k2 As Double)

        _name = name
        _K1 = k1
        _K2 = k2

    End Sub


    Private _name As String
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property


    Private _K1 As Double
    Public ReadOnly Property K1() As Double
        Get
            Return _K1
        End Get
    End Property


    Private _K2 As Double
    Public ReadOnly Property K2() As Double
        Get
            Return _K2
        End Get
    End Property


    Public Overrides Function ToString() As String

        Return Name

    End Function

    ''' <summary>
    ''' Since only the constructor sets the fields, the copy is equal in value but a distinct
    ''' reference.
    ''' </summary>
    Public Function Clone() As FittingItem
        Return New FittingItem(Name, K1, K2)
    End Function
End Class
