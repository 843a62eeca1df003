Imports System.Windows.Input

Namespace FnetUtilities

    ''' <summary>A command that runs a delegate; CanExecuteChanged follows CommandManager.RequerySuggested.</summary>
    Public Class RelayCommand
        Implements ICommand

        Private ReadOnly m_Execute As Action(Of Object)
        Private ReadOnly m_CanExecute As Predicate(Of Object)

        Public Sub New(execute As Action(Of Object), Optional canExecute As Predicate(Of Object) = Nothing)
            m_Execute = execute
            m_CanExecute = canExecute
        End Sub

        Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
            AddHandler(value As EventHandler)
                AddHandler CommandManager.RequerySuggested, value
            End AddHandler
            RemoveHandler(value As EventHandler)
                RemoveHandler CommandManager.RequerySuggested, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As EventArgs)
                CommandManager.InvalidateRequerySuggested()
            End RaiseEvent
        End Event

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return m_CanExecute Is Nothing OrElse m_CanExecute(parameter)
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            m_Execute(parameter)
        End Sub

    End Class

End Namespace
