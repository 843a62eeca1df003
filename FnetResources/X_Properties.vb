Imports System.Windows.Markup

''' <summary>
''' Markup extension giving the text of a resource key: {X_Properties Title_SaveViewport}.
''' </summary>
<MarkupExtensionReturnType(GetType(String))>
Public Class X_Properties
    Inherits MarkupExtension

    Public Sub New()
    End Sub

    Public Sub New(key As String)
        Me.Key = key
    End Sub

    <ConstructorArgument("key")>
    Public Property Key As String

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return ResourceHelper.GetString(Key)
    End Function

End Class
