' Shared routed commands for adding, deleting and editing items; the private constructor blocks
' instantiation.
Imports System.Windows.Input

Public Class ManagerBase

    Public Shared AddItemCommand As New RoutedCommand
    Public Shared DeleteItemCommand As New RoutedCommand
    Public Shared EditItemCommand As New RoutedCommand

    Private Sub New()
    End Sub

End Class
