' Edits a Component in a window, working on the live object and restoring it from a clone taken at
' construction unless OK succeeds. On initialization the values are loaded and the edit boxes are
' made editable only for hypothetical components; the Hypothetical button converts a component and
' unlocks the boxes. Estimate saves the box values into the component, asks it to estimate
' unknowns, reloads the values and marks changed or derived fields as calculated. OK validates and
' saves, registers a newly built component and raises hypoAdded, then closes and raises
' btnOKClicked; any error keeps the window open and shows a message.
Imports System.Windows
Imports FlarenetFramework
Imports FlarenetFramework.Exceptions
Imports FnetResources

Partial Public Class ComponentEditor
    Inherits FormBase

    ''' <summary>
    ''' The component being edited. SaveValues writes into it directly, so it changes before OK
    ''' succeeds.
    ''' </summary>
    Private m_Component As Component

    ''' <summary>
    ''' Set only by the second constructor; it decides whether a successful OK registers the
    ''' component with the application.
    ''' </summary>
    Private m_NewHypo As Boolean = False

    Public Event btnOKClicked()

    Public Event hypoAdded(sender As Object, comp As Component)

    ''' <summary>
    ''' Snapshot taken before any edit. Window_Closing copies it back into m_Component to undo
    ''' changes.
    ''' </summary>
    Private m_cloneComp As Component

    ''' <summary>
    ''' Stays True unless OK succeeds, so closing by any other path rolls the component back.
    ''' </summary>
    Private m_closeFromCancel As Boolean = True

    Public sub New(comp As FlarenetFramework.Component)
        MyBase.New(comp)
        m_Component = comp
        ' The clone is taken before InitializeComponent and LoadValues, so it holds the
        ' component's state before any load or edit.
        m_cloneComp = comp.Clone()

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Every component built here counts as new, whatever isHypo says, so it is registered when
    ''' OK succeeds (ValidateHypoData passes and no other errors).
    ''' </summary>
    Public sub New(isHypo As Boolean, Optional compName As String = Nothing)
        ' The base receives Nothing, so the new component is set as DataContext here instead.
        MyBase.New(CType(Nothing, BaseObject))
        m_NewHypo = True
        m_Component = new Component(isHypo, compName)
        DataContext = m_Component
        m_cloneComp = m_Component.Clone()

        InitializeComponent()
    End Sub

    Protected Overrides Sub OnInitialized(e As EventArgs)
        MyBase.OnInitialized(e)
        LoadValues(True)
        ' Both branches disable the ID box and set box editability from Hypothetical. Only the
        ' hypothetical branch also hides the Hypothetical button, so it cannot be pressed again.
        If m_Component.Hypothetical Then
            UltraButtonHypothetical.Visibility = CByte(IIf(m_Component.Hypothetical = False, Visibility.Visible, Visibility.Hidden))
            UltraButtonEstimate.IsEnabled = m_Component.Hypothetical
            FlarenetEditBoxID.IsEnabled = False
            EnabledFlarenetEditBox(m_Component.Hypothetical)
        Else
            UltraButtonEstimate.IsEnabled = m_Component.Hypothetical
            FlarenetEditBoxID.IsEnabled = False
            EnabledFlarenetEditBox(m_Component.Hypothetical)
        End If
        ' The ID is shown as read-only calculated in either branch.
        FlarenetEditBoxID.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
    End Sub

    ''' <summary>
    ''' Hiding this button is the state that OK later reads to set Hypothetical. The name is trimmed
    ''' and then gets "*", so "Water " becomes "Water*".
    ''' </summary>
    Private Sub UltraButtonHypothetical_Click(sender As Object, e As EventArgs) Handles UltraButtonHypothetical.Click
        UltraButtonHypothetical.Visibility = Visibility.Hidden
        FlarenetEditBoxName.Value = FlarenetEditBoxName.Value.ToString.Trim & "*"
        ' A value set by code does not enable OK.
        OkButton.IsEnabled = True
        UltraButtonEstimate.IsEnabled = True
        EnabledFlarenetEditBox(True)
    End Sub

    Private Sub UltraButtonEstimate_Click(sender As Object, e As EventArgs) Handles UltraButtonEstimate.Click

        ' Captures the entered values before estimating, so afterwards it can tell which ones
        ' EstimateUnknown changed. A non-numeric box keeps the -32767 placeholder.
        Dim molecularWeightB4 As Double = -32767
        Dim normalBoilingPointB4 As Double = -32767
        Dim stdLiquidDensityB4 As Double = -32767

        If (IsNumeric(FlarenetEditBoxMolWt.Value)) Then
            molecularWeightB4 = CType(FlarenetEditBoxMolWt.Value, Double)
        End If
        If (IsNumeric(FlarenetEditBoxNBP.Value)) Then
            normalBoilingPointB4 = CType(FlarenetEditBoxNBP.Value, Double)
        End If
        If (IsNumeric(FlarenetEditBoxStdDensity.Value)) Then
            stdLiquidDensityB4 = CType(FlarenetEditBoxStdDensity.Value, Double)
        End If

        ' Boxes showing errors are cleared and unmarked, so bad input is not saved as data for the
        ' estimate.
        For Each editBox As FlarenetEditBox In
            GetAllEditBoxes.Where(Function(box) box.HasError)

            editBox.Value = ""
            editBox.MarkWithWarningOrError("")
        Next

        ' Box values must be in the component before EstimateUnknown runs. Any save error is kept
        ' for the message.
        Dim errorString As String = SaveValues()


        Dim sucessOrNot As Boolean = m_Component.EstimateUnknown()

        ' And does not short-circuit, so LoadValues still runs when estimation fails. Success
        ' needs both calls to return True.
        sucessOrNot = sucessOrNot And LoadValues(False)

        ' With no save error but a failed estimate, the generic not-enough-data message is shown
        ' instead.
        If (String.IsNullOrEmpty(errorString) And sucessOrNot = False) Then
            errorString = FnetResources.Resources.NotEnoughData
        End If
        If (Not String.IsNullOrEmpty(errorString)) Then
            MessageBox.Show(errorString, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer,
                             MessageBoxButton.OK, MessageBoxImage.Error)
        End If

        ' A specified box whose number differs from before was overwritten by the estimate, so it
        ' is shown as calculated. An entered 18 that is still 18 stays specified; a box that was
        ' blank and now holds a number changes status.
        If (IsNumeric(FlarenetEditBoxMolWt.Value) AndAlso FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.SpecifiedValue AndAlso Not molecularWeightB4 = CType(FlarenetEditBoxMolWt.Value, Double)) Then
            FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.CalculatedValue
        End If
        If (IsNumeric(FlarenetEditBoxNBP.Value) AndAlso FlarenetEditBoxNBP.ValueStatus = EditBoxValueStatus.SpecifiedValue AndAlso Not normalBoilingPointB4 = CType(FlarenetEditBoxNBP.Value, Double)) Then
            FlarenetEditBoxNBP.ValueStatus = EditBoxValueStatus.CalculatedValue
        End If
        If (IsNumeric(FlarenetEditBoxStdDensity.Value) AndAlso FlarenetEditBoxStdDensity.ValueStatus = EditBoxValueStatus.SpecifiedValue AndAlso Not stdLiquidDensityB4 = CType(FlarenetEditBoxStdDensity.Value, Double)) Then
            FlarenetEditBoxStdDensity.ValueStatus = EditBoxValueStatus.CalculatedValue
        End If

        ' The derived property boxes are marked calculated after every estimate, even a failed
        ' one.
        ChangeEditBoxCalculated()

    End Sub

    Private Sub ChangeEditBoxCalculated()
        FlarenetEditBoxWatsonK.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxCriticalPres.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxCriticalTemp.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxCriticalVolume.ValueStatus = EditBoxValueStatus.CalculatedValue

        FlarenetEditBoxCharVolume.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxAccentricFactor.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxSRK.ValueStatus = EditBoxValueStatus.CalculatedValue

        FlarenetEditBoxHiA.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxHiB.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxHiC.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxHiD.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxHiE.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxHiF.ValueStatus = EditBoxValueStatus.CalculatedValue

        FlarenetEditBoxEntropyCoef.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxViscosityA.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxViscosityB.ValueStatus = EditBoxValueStatus.CalculatedValue
    End Sub

    Private Sub UltraButtonOK_Click(sender As Object, e As EventArgs) Handles UltraButtonOK.Click

        ' Hypothetical comes from the button's visibility, which UltraButtonHypothetical_Click or
        ' OnInitialized sets.
        m_Component.Hypothetical = (UltraButtonHypothetical.Visibility = Visibility.Hidden)

        Dim errorString As String = String.Empty

        errorString.AppendLine(ValidateData(m_Component, GetAllEditBoxes))

        ' SaveValues still runs when ValidateData reported errors, and both messages are
        ' collected.
        errorString.AppendLine(SaveValues())

        Dim successful As Boolean = True

        Try
            ' Only DataInvalidException is turned into a message; any other exception leaves the
            ' handler.
            m_Component.ValidateHypoData()
        Catch ex As DataInvalidException
            successful = False
            errorString.AppendLine(ex.Message)
        End Try

        ' Registration needs ValidateHypoData to pass and no errors from ValidateData or SaveValues.
        If (m_NewHypo And successful And String.IsNullOrEmpty(errorString)) Then
            FlarenetApplication.Instance.CreateNewComponent(m_Component)
            RaiseEvent hypoAdded(Me, m_Component)
        End If

        If (String.IsNullOrEmpty(errorString)) Then
            ' Cleared before Close so Window_Closing keeps the edits. btnOKClicked is raised only
            ' after the window has closed.
            m_closeFromCancel = False
            DialogResult = True
            Close()
            RaiseEvent btnOKClicked()
        Else
            MessageBox.Show(errorString, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer,
                             MessageBoxButton.OK, MessageBoxImage.Error)
        End If


    End Sub

    ''' <summary>
    ''' Read-only boxes get ReadOnlyCalculatedValue and editable ones SpecifiedValue, replacing any
    ''' earlier status.
    ''' </summary>
    Private Sub EnabledFlarenetEditBox(enabledOrNot As Boolean)
        For Each editBox In GetAllEditBoxes()
            editBox.IsReadOnly = Not enabledOrNot
            If enabledOrNot = False Then
                editBox.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
            Else
                editBox.ValueStatus = EditBoxValueStatus.SpecifiedValue
            End If
        Next
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' With m_NewHypo, the restore acts on the new, unregistered component.
        If (m_closeFromCancel) Then
            m_Component.CopyFrom(m_cloneComp)
        End If
    End Sub

    Private Sub CalculatedFlarenetEditBox_ValueChanged(sender As Object, e As RoutedEventArgs)
        ' A user change in a calculated box marks it specified again, which the Estimate
        ' comparison relies on.
        DirectCast(sender, FlarenetEditBox).ValueStatus = EditBoxValueStatus.SpecifiedValue
    End Sub

End Class
