' Asks the user which upgrade actions to run and reports the answers through five Boolean
' properties. The constructor hides the check boxes for questions the caller does not need. One
' button clears every flag and sets a False result; the other raises a flag for each ticked box
' and sets a True result. Callers read the properties once the dialog has closed.
Imports System.Windows

Partial Public Class FlareUpdateDialog
    Inherits DialogBase

    Private m_IsUpdateAPIRatingCode As Boolean
    Private m_IsUpdateAPILiquidMethod As Boolean
    Private m_IsRecalculateSources As Boolean
    Private m_IsUpdateComponentDB As Boolean
    Private m_IsRecalculateNetwork As Boolean

    ''' <summary>
    ''' Besides the buttons, a caller may set these before showing the dialog, which matters because
    ''' the update button never clears a flag.
    ''' </summary>
    Public Property IsUpdateAPIRatingCode() As Boolean
        Get
            Return m_IsUpdateAPIRatingCode
        End Get
        Set(ByVal Value As Boolean)
            m_IsUpdateAPIRatingCode = Value
        End Set
    End Property

    Public Property IsUpdateAPILiquidMethod() As Boolean
        Get
            Return m_IsUpdateAPILiquidMethod
        End Get
        Set(ByVal Value As Boolean)
            m_IsUpdateAPILiquidMethod = Value
        End Set
    End Property

    Public Property IsRecalculateSources() As Boolean
        Get
            Return m_IsRecalculateSources
        End Get
        Set(ByVal Value As Boolean)
            m_IsRecalculateSources = Value
        End Set
    End Property

    Public Property IsUpdateComponentDB() As Boolean
        Get
            Return m_IsUpdateComponentDB
        End Get
        Set(ByVal Value As Boolean)
            m_IsUpdateComponentDB = Value
        End Set
    End Property

    Public Property IsRecalculateNetwork() As Boolean
        Get
            Return m_IsRecalculateNetwork
        End Get
        Set(ByVal Value As Boolean)
            m_IsRecalculateNetwork = Value
        End Set
    End Property


    ''' <summary>
    ''' Each False argument collapses the matching check box; note that the network argument comes
    ''' before the component-database argument, unlike the order of the properties.
    ''' </summary>
    Public Sub New(ByVal IsAskUpdateAPIRatingCode As Boolean, ByVal IsAskRecalculateSource As Boolean, ByVal IsAskRecalculateNetwork As Boolean, ByVal IsAskUpdateComponentDB As Boolean)

        InitializeComponent()
        ' One argument governs two boxes, so the rating-code and liquid-method questions are
        ' always shown or hidden together.
        If IsAskUpdateAPIRatingCode = False Then
            CheckBoxUpdateTo2014Standerd.Visibility = Visibility.Collapsed
            CheckBoxChangeLiquidCase.Visibility = Visibility.Collapsed
        End If
        If IsAskRecalculateSource = False Then
            CheckBoxRecalculateSourceData.Visibility = Visibility.Collapsed
        End If
        If IsAskUpdateComponentDB = False Then
            CheckBoxUpdateComponentDB.Visibility = Visibility.Collapsed
        End If
        If IsAskRecalculateNetwork = False Then
            CheckBoxRecalculateNetwork.Visibility = Visibility.Collapsed
        End If

    End Sub

    Private Sub ButtonIgnoreUpdtaes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonIgnoreUpdtaes.Click
        ' Every flag is cleared, including any preset by the caller, so a False result never
        ' carries a requested action.
        m_IsUpdateAPIRatingCode = False
        m_IsUpdateAPILiquidMethod = False
        m_IsRecalculateSources = False
        m_IsRecalculateNetwork = False
        m_IsUpdateComponentDB = False
        DialogResult = False
    End Sub

    Private Sub ButtonUpdateSelected_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUpdateSelected.Click
        ' IsChecked is a nullable Boolean, so an unset or indeterminate box compares as not True
        ' and leaves its flag unchanged rather than clearing it.
        If CheckBoxUpdateTo2014Standerd.IsChecked = True Then
            m_IsUpdateAPIRatingCode = True
        End If
        If CheckBoxChangeLiquidCase.IsChecked = True Then
            m_IsUpdateAPILiquidMethod = True
        End If
        If CheckBoxRecalculateSourceData.IsChecked = True Then
            m_IsRecalculateSources = True
        End If
        If CheckBoxUpdateComponentDB.IsChecked = True Then
            m_IsUpdateComponentDB = True
        End If
        If CheckBoxRecalculateNetwork.IsChecked = True Then
            m_IsRecalculateNetwork = True
        End If

        DialogResult = True

    End Sub

    Private Sub ButtonHelp_Click(sender As Object, e As RoutedEventArgs) Handles ButtonHelp.Click
        ' Opens the help topic fixed for this dialog through the shared help helper.
        FnetResources.HTMLHelp.HtmlHelpExecuted(192)

    End Sub
End Class
