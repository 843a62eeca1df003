' Carries a ValidationResult on a routed event that is tied to FlarenetEditBox.ValidatingEvent,
' and handlers may read or replace it; the parameterless constructor starts it as valid with no
' error content.
Imports System.Windows.Controls

''' <summary>
''' Validating event argument.
''' </summary>
Public Class ValidatingEventArgs
    Inherits System.Windows.RoutedEventArgs

    Private m_ValidationResult As ValidationResult

    Public Sub New(ByVal validationResult As ValidationResult)
        MyBase.New(FlarenetEditBox.ValidatingEvent)
        m_ValidationResult = validationResult
    End Sub

    Public Sub New()
        Me.New(New ValidationResult(True, Nothing))
    End Sub

    Public Property ValidationResult() As ValidationResult
        Get
            Return m_ValidationResult
        End Get
        Set(ByVal value As ValidationResult)
            m_ValidationResult = value
        End Set
    End Property

End Class
