''' <summary>
''' The program's texts by key for XAML: {Binding Source={x:Static FnetPublicResources.Instance}, Path=[key]}.
''' A key without text gives the key itself; "ControlMargin" gives the margin of an option box.
''' </summary>
Public Class FnetPublicResources

    Public Shared ReadOnly Property Instance As New FnetPublicResources()

    Default Public ReadOnly Property Item(key As String) As Object
        Get
            If key = "ControlMargin" Then Return New Thickness(10, 0, 3, 3)
            Return FnetResources.ResourceHelper.GetString(key)
        End Get
    End Property

End Class
