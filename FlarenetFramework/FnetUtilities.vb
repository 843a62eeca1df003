Imports System.ComponentModel
Imports System.Windows.Input

Namespace FnetUtilities

    ''' <summary>A command that runs a delegate; CanExecuteChanged follows CommandManager.RequerySuggested.</summary>
    Public Class RelayCommand
        Implements ICommand

        ''' <summary>
        ''' Delegate run by Execute; it receives the command parameter unchanged.
        ''' </summary>
        Private ReadOnly m_Execute As Action(Of Object)
        ''' <summary>
        ''' Optional guard; when Nothing, CanExecute reports True for any parameter.
        ''' </summary>
        Private ReadOnly m_CanExecute As Predicate(Of Object)

        Public Sub New(execute As Action(Of Object), Optional canExecute As Predicate(Of Object) = Nothing)
            m_Execute = execute
            m_CanExecute = canExecute
        End Sub

        ''' <summary>A command running a parameterless Sub (PipeClassWindowViewModel, under Option Strict On).</summary>
        Public Sub New(execute As Action)
            ' Wraps the parameterless Sub in a lambda that ignores the command parameter, so both
            ' constructors end up storing the same delegate type.
            Me.New(Sub(parameter) execute())
        End Sub

        ''' <summary>
        ''' Stores no handlers of its own: subscribers are attached to the shared
        ''' CommandManager.RequerySuggested event, so WPF asks every such command again whenever it
        ''' requeries, without this class raising anything.
        ''' </summary>
        Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
            AddHandler(value As EventHandler)
                AddHandler CommandManager.RequerySuggested, value
            End AddHandler
            RemoveHandler(value As EventHandler)
                RemoveHandler CommandManager.RequerySuggested, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As EventArgs)
                ' Raising the event asks CommandManager to requery all commands, not only this
                ' one.
                CommandManager.InvalidateRequerySuggested()
            End RaiseEvent
        End Event

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return m_CanExecute Is Nothing OrElse m_CanExecute(parameter)
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' Runs the delegate without calling CanExecute first; checking it is left to the
            ' caller.
            m_Execute(parameter)
        End Sub

    End Class

    ''' <summary>A key and a value that can change, raising PropertyChanged.</summary>
    Public Class UpdatableKeyValuePair(Of TKey, TValue)
        Implements INotifyPropertyChanged

        Private m_Value As TValue

        ''' <summary>
        ''' Sets the field directly, so construction raises no PropertyChanged.
        ''' </summary>
        Public Sub New(key As TKey, value As TValue)
            Me.Key = key
            m_Value = value
        End Sub

        Public ReadOnly Property Key As TKey

        Public Property Value As TValue
            Get
                Return m_Value
            End Get
            Set(value As TValue)
                ' Raises PropertyChanged on every set, even when the new value equals the old.
                m_Value = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
            End Set
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    End Class

End Namespace
