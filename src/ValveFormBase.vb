' Declares the shared routed commands that valve forms bind for inserting, deleting and editing
' fittings.
Imports System.Windows.Input

Public Class ValveFormBase
    Public Shared InsertBeforeCommand As New RoutedCommand
    Public Shared InsertCommand As New RoutedCommand
    Public Shared DeleteCommand As New RoutedCommand
    Public Shared FittingCommand As New RoutedCommand
End Class
