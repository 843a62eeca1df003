Option Explicit On
Option Strict On
Imports System.Windows
Imports System.Windows.Controls
Imports FlarenetFramework
Imports Infragistics.Windows.DataPresenter
Imports FlarenetInfrastructure

''' <summary>
''' Interaction logic for Integrator.xaml
''' </summary>
Partial Public Class Integrator
    Inherits FormBase

    ''' <summary>
    ''' Cancel copies this snapshot back onto m_Integrator, so edits made to the live integrator
    ''' while the dialog is open are undone.
    ''' </summary>
    Private m_cloneIntegrator As FlarenetFramework.Integrator = Nothing
    Private m_Integrator As FlarenetFramework.Integrator = Nothing


#Region " Dialog events "

    ''' <summary>
    ''' Event raised when a reset button click
    ''' </summary>
    Public Event ResetClick()

#End Region

#Region " Constructors & destructors "

    ''' <summary>
    ''' Constructor
    ''' </summary>

    Public Sub New(ByVal p_Integrator As FlarenetFramework.Integrator)

        MyBase.New(p_Integrator)

        If p_Integrator Is Nothing Then
            Throw New ArgumentNullException("Integrator")
        End If

        ' InitializeComponent ends by raising OnInitialized, which fills the controls.
        Me.InitializeComponent()

        ' Create the clones
        m_cloneIntegrator = CType(p_Integrator.Clone, FlarenetFramework.Integrator)
        m_Integrator = p_Integrator

    End Sub

#End Region

#Region " Private methods "

    ''' <summary>
    ''' Model initialized event handler
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)

        MyBase.OnInitialized(e)

        ' Fills the dialog
        Me.InitializeControls()

    End Sub

#Region "Button click events"

    ''' <summary>
    ''' Handles the click event of the Cancel Button
    ''' Copy back the clone to the original object
    ''' </summary>
    Private Sub UltraButtonCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' Copy back the clone to the original object
        m_Integrator.CopyFrom(m_cloneIntegrator)

        ' DialogResult is left unset, so a modal caller does not see True.
        Me.Close()

    End Sub

    ''' <summary>
    ''' Handles the click event of the OK Button
    ''' </summary>
    Private Sub UltraButtonOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The dialog closes only if validation and saving both leave errorMsg empty. On a
        ' validation failure the dialog stays open and shows the errors in a message box.
        Dim errorMsg As String = String.Empty

        ' Check entries validity
        errorMsg.AppendLine(Me.ValidateData(m_Integrator, Me.GetAllEditBoxes))

        If String.IsNullOrEmpty(errorMsg) Then
            ' Save control values
            errorMsg.AppendLine(Me.SaveValues)

            ' Update all object which depend on this object
            m_Integrator.IntegratorOptionChanged()

            If String.IsNullOrEmpty(errorMsg) Then
                ' Return true to inform that the dialog has been validated (Ok was clicked)
                DialogResult = True
                Me.Close()
            Else
                System.Windows.MessageBox.Show(errorMsg, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Else
            System.Windows.MessageBox.Show(errorMsg, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Handles the click event of the reset Button
    ''' This resets the integration clock, and the solver
    ''' </summary>
    Private Sub UltraButtonReset_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The solver reset takes effect at once. Cancel does not undo it, because Cancel restores
        ' only the integrator.
        Me.FlarenetEditBoxCurrentTime.Value = 0 ' Reset integration clock
        FlarenetApplication.Instance.GetSolver.ResetDynamics()  ' Reset the solver
        ' ResetClick is raised only when the solver has data loggers. With none, listeners are not
        ' notified.
        If FlarenetApplication.Instance.GetSolver.Dynamic.ListDataLoggerObjects.Count > 0 Then
            ' Raise Reset dialog event, to make external object catch this event and react accordingly (e.g datalogger)
            RaiseEvent ResetClick()
        End If
    End Sub

#End Region

#End Region


End Class
