Namespace FlarenetFramework

    ''' <summary>
    ''' One pipe fitting of the fittings table, held by a pipe or an inlet pipe. Its loss is
    ''' K = KOffset + KMultipler * ft (ft the fully turbulent friction factor).
    ''' </summary>
    Public Class Fitting
        Inherits BaseObject

        Public Sub New(owner As BaseObject, description As String)
            Me.Owner = owner
            Me.Description = description
        End Sub

        ''' <summary>The pipe or inlet pipe that holds the fitting.</summary>
        Public Property Owner As BaseObject
        Public Property Description As String
        ''' <summary>The row id in the fittings table.</summary>
        Public Property ID As Integer
        Public Property KOffset As Double
        Public Property KMultipler As Double

        ''' <summary>A copy of the fitting held by newOwner.</summary>
        Public Overloads Function Clone(newOwner As BaseObject) As Object
            Dim copy = DirectCast(MyBase.Clone(), Fitting)
            copy.Owner = newOwner
            Return copy
        End Function

        Public Overrides Function ToString() As String
            Return Description
        End Function

        Public Shared Function PropertyDisplayNameDictionaryOne() As IDictionary(Of String, String)
            Return DisplayNames(NameOf(Fitting))
        End Function

    End Class

End Namespace
