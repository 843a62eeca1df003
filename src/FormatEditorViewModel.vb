' Holds the fixed-point flag and digit count for a popup that edits the display format of numbers.
' PropertyChanged is raised only when a value really changes, so bound controls refresh. AllDigits
' supplies the fixed choices 0 through 9. The OK and use-default commands both set Result to True
' and raise CloseWindowRequested. The use-default command first resets the format to fixed point
' with 4 digits. Result stays False otherwise, so the owner can read it after the window closes to
' decide whether to apply the format.
Imports System.ComponentModel
Imports System.Windows.Input
Imports FnetUtilities

''' <summary>
''' View model for popup to edit display format of numbers.
''' </summary>
Public Class FormatEditorViewModel
    Implements INotifyPropertyChanged
    Private _IsFixedPoint As Boolean
    Private _Digits As Integer
    Private _AllDigits() As Integer
    Private _Result As Boolean
    Private _OKCommand As ICommand
    Private _CancelCommand As ICommand
    Private _UseDefaultCommand As ICommand

    Public Sub New(ByVal isFixedPoint As Boolean, ByVal digits As Integer)
        Me.IsFixedPoint = isFixedPoint
        _AllDigits = {0, 1, 2, 3, 4, 5, 6, 7, 8, 9}
        ' The incoming digit count is stored as given and is not checked against the 0–9 choices.
        Me.Digits = digits
        ' Result starts False, so a window closed without a command reads as a cancel.
        Me.Result = False
    End Sub

    Public Property IsFixedPoint() As Boolean
        Get
            Return Me._IsFixedPoint
        End Get
        Set(ByVal value As Boolean)
            ' The equality guard skips the notification when a binding writes back the value it
            ' already holds.
            If value <> Me._IsFixedPoint Then
                Me._IsFixedPoint = value
                NotifyPropertyChanged("IsFixedPoint")
            End If
        End Set
    End Property

    Public Property Digits() As Integer
        Get
            Return Me._Digits
        End Get
        Set(ByVal value As Integer)
            If value <> Me._Digits Then
                Me._Digits = value
                NotifyPropertyChanged("Digits")
            End If
        End Set
    End Property

    Public ReadOnly Property AllDigits() As Integer()
        Get
            Return _AllDigits
        End Get
    End Property

    ''' <summary>
    ''' Only the commands set Result, through the private setter. The owner can read it but cannot
    ''' change it.
    ''' </summary>
    Friend Property Result() As Boolean
        Get
            Return Me._Result
        End Get
        Private Set(ByVal Value As Boolean)
            Me._Result = Value
        End Set
    End Property

    Public ReadOnly Property OKCommand() As ICommand
        Get
            ' The command is created on first access and then cached, so every binding gets the
            ' same instance.
            If (_OKCommand Is Nothing) Then
                _OKCommand = New RelayCommand(AddressOf ExecuteOK)
            End If
            Return _OKCommand
        End Get
    End Property

    Public ReadOnly Property UseDefaultCommand() As ICommand
        Get
            If (_UseDefaultCommand Is Nothing) Then
                _UseDefaultCommand = New RelayCommand(AddressOf ExecuteUseDefault)
            End If
            Return _UseDefaultCommand
        End Get
    End Property

    Public Event CloseWindowRequested()

    Private Sub ExecuteOK(ByVal obj As Object)
        Me.Result = True
        OnCloseWindow()
    End Sub

    Private Sub ExecuteUseDefault(ByVal obj As Object)
        ' The values change before the close is requested, so bound controls get PropertyChanged
        ' for each value that differs. For example, starting from False and 2, both IsFixedPoint
        ' and Digits notify.
        Me.Result = True
        Me.IsFixedPoint = True
        Me.Digits = 4
        OnCloseWindow()
    End Sub

    Private Sub OnCloseWindow()
        ' Raising an event lets the view close its own window without the view model holding a
        ' reference to it.
        RaiseEvent CloseWindowRequested()
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name is passed as a string, so it must match the property name exactly, or bindings will
    ''' not refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
