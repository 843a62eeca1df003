' Recalculates the relief valve editor's derived fields (rated flow, MABP, relieving pressure,
' outlet temperature, molecular weight and composition) from what is typed in the form, and keeps
' field states, sizing-method choices and the inlet-pipe grid in step. Most recalculations follow
' one order: read the raw edit-box text, check that the needed inputs parse, call SaveValues to
' push the form into the valve object, and only when it returns no error call the valve's Update
' method and reload the box with LoadPropertyValue. Each "Auto" check box works inverted: when its
' value is False the field is recalculated and locked as read-only calculated, and when True the
' user specifies it. Change handlers that start with an IsMultipleEdit check do nothing while
' several objects are edited at once.
Imports System.Collections.Generic
Imports Infragistics.Windows.DataPresenter
Imports System.Globalization
Imports FlarenetFramework.Common
Imports FlarenetFramework.SourceBase
Imports FnetResources
Imports FnetResources.Resources
Imports FlarenetFramework.Sizing
Imports FlarenetFramework

Partial Public Class ReliefValveEditor
    Inherits FormEditorBase

#Region "Material Balance"

    ''' <summary>
    ''' Runs the source-data calculation with the case's current unit temporarily set to Kelvin,
    ''' then puts the previous unit back so the rest of the editor sees the user's unit again.
    ''' </summary>
    Private Sub RefreshCalcInletTemp()
        Const reliefInletTempUnit As Common.en_Units = Common.en_Units.K
        Dim aSourceData As SourceData
        Dim preUnit As Common.en_Units
        aSourceData = FlarenetApplication.Instance.CurrentCase.CurrentScenario.GetSourceData(mReliefValve.UID)
        ' The previous unit must be captured before SetCurrentUnit changes it, or it could not be
        ' restored after the calculation.
        preUnit = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(reliefInletTempUnit)


        aSourceData.Calculate(True, True, False)
        ' Update SrcData 
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(preUnit)

    End Sub

    ''' <summary>
    ''' Recomputes rated flow on the button click. When the Auto box is True the field would
    ''' otherwise read as user-specified, so its status is set to calculated here.
    ''' </summary>
    Private Sub RatedFlowSet(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonSetRatedFlow.Click
        RefreshRatedFlow()
        'refresh data. test needed for classic
        If CBool(FlarenetEditBoxRatedFlowAuto.Value) Then
            FlarenetEditBoxRatedFlow.ValueStatus = EditBoxValueStatus.CalculatedValue
        End If
    End Sub

    ''' <summary>
    ''' Saves the form first. Only when SaveValues reports no error does it update the relieving
    ''' phase, re-check the chosen sizing method, rebuild the sizing-method list and reload the
    ''' Cp/Cv and compressibility boxes from the valve.
    ''' </summary>
    Private Sub RefreshReliefCondition()
        Dim aReliefValve As ReliefValve
        Dim aScenario As Scenario
        Dim errMsg As String
        aReliefValve = m_UnitOperationObject
        aScenario = FlarenetApplication.Instance.GetCurrentScenario
        errMsg = SaveValues()
        If String.IsNullOrEmpty(errMsg) Then
            UpdateRelievingPhase(aReliefValve, aScenario)
            ValidateSizingMethodSelection(aReliefValve, aScenario)
            RefreshSizingMethod()

            aScenario.GetSourceData(m_UnitOperationObject.UID)

            FlarenetEditBoxCpCv.LoadPropertyValue()
            FlarenetEditBoxCompressibility.LoadPropertyValue()
        End If

    End Sub

    ''' <summary>
    ''' Recomputes rated flow only when validation passes. A rated-flow violation on its own is
    ''' tolerated, and any other validation message stops the recalculation.
    ''' </summary>
    Private Sub RefreshRatedFlow()
        Dim mawpText As String
        Dim valveTypeText As String
        Dim valveCnt As String
        Dim orificeArea As String
        Dim valveType As Integer
        Dim valveCount As Integer
        Dim errMsg As String

        'First Check if the input of Relieving Case is valid
        'Set the Relieving Case value
        mawpText = CStr(FlarenetEditBoxMAWP.Value)
        valveTypeText = String.Empty
        valveCnt = String.Empty
        orificeArea = String.Empty
        valveTypeText = CStr(FlarenetEditBoxValveType.Value)
        valveCnt = CStr(FlarenetEditBoxValveCount.Value)
        orificeArea = CStr(FlarenetEditBoxOrificeAreaPerValve.Value)

        FlarenetApplication.Instance.CurrentCase.CurrentScenario.GetSourceData(m_UnitOperationObject.UID)

        'Validate case
        Dim results As String = String.Empty
        ' ValidateData returns every message for all edit boxes joined by new lines; an empty
        ' string means nothing was found.
        results = ValidateData(m_UnitOperationObject, GetAllEditBoxes())

        ' StringSplitOptions.None keeps empty entries, which is why empty lines are skipped below.
        ' For example, "A" followed by a new line splits into {"A", ""}.
        Dim split() As String = results.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
        For i = 0 To split.Count - 1
            If Not String.IsNullOrEmpty(split(i)) Then
                ' The rated-flow violation line only re-marks mass flow and rated flow as valid
                ' and lets the loop go on. The first other non-empty line shows the whole message
                ' text, including any violation line, and ends the method before anything is
                ' saved.
                If split(i).Equals(ResourcesMessage.Message_RatedFlow_Violation) Then
                    'So, if ValidateData has only warning of rated flow violation ->
                    '1. Mark MassFlow as Valid
                    MarkPropertyAsValid(FlarenetEditBoxMassFlow.PropertyName)
                    '2. Mark RatedFlow as Valid
                    MarkPropertyAsValid(FlarenetEditBoxRatedFlow.PropertyName)
                Else
                    MessageBox.Show(results, Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
            End If
        Next

        errMsg = SaveValues()
        ' Valve type is parsed with NumberStyles.Any in the current culture, while valve count
        ' uses the plain Integer.TryParse overload. MAWP and orifice area only need to pass
        ' IsNumeric.
        If String.IsNullOrEmpty(errMsg) AndAlso
            IsNumeric(mawpText) AndAlso
            Integer.TryParse(valveTypeText, NumberStyles.Any, CultureInfo.CurrentCulture, valveType) AndAlso
            Integer.TryParse(valveCnt, valveCount) AndAlso
            IsNumeric(orificeArea) Then
            ' Rated flow is recomputed from the values SaveValues just wrote, and the box then
            ' reloads the new value from the valve.
            CType(m_UnitOperationObject, ReliefValve).UpdateRatedFlow()
            FlarenetEditBoxRatedFlow.LoadPropertyValue()
        End If
    End Sub

    ''' <summary>
    ''' Recomputes MABP when one of its inputs loses focus or the valve type changes, but only while
    ''' the MABP Auto box is False, meaning MABP is calculated.
    ''' </summary>
    Private Sub MABPDependencyChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlarenetEditBoxMAWP.LostFocus, FlarenetEditBoxOutletTemperature.LostFocus, FlarenetEditBoxValveCount.LostFocus, FlarenetEditBoxValveType.ValueChanged
        If IsMultipleEdit Then Return
        If Not FlarenetEditBoxMABPAuto.Value Then
            RefreshMABP()
        End If
    End Sub

    ''' <summary>
    ''' Refresh new value from framework when MABP Auto checkbox changed value
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub MABPAuto(sender As Object, e As EventArgs) Handles FlarenetEditBoxMABPAuto.ValueChanged
        ' Auto False means calculated: MABP is recomputed first and then locked. Auto True hands
        ' the field back to the user as a specified value.
        If Not FlarenetEditBoxMABPAuto.Value Then
            RefreshMABP()
            ' CalculationVar for OK button should not be enabled for CalculatedValue.
            FlarenetEditBoxMABP.IsReadOnly = True
            FlarenetEditBoxMABP.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            FlarenetEditBoxMABP.IsReadOnly = False
            FlarenetEditBoxMABP.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
    End Sub

    ''' <summary>
    ''' Recomputes MABP on the button click; when Auto is True the status is forced to calculated.
    ''' </summary>
    Private Sub MABPSet(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonSetMABP.Click
        RefreshMABP()
        If CBool(FlarenetEditBoxMABPAuto.Value) Then
            FlarenetEditBoxMABP.ValueStatus = EditBoxValueStatus.CalculatedValue
        End If
    End Sub
    ''' <summary>
    '''  update MABP value based on the relieving condition.
    ''' </summary>
    Private Sub RefreshMABP()
        ' Checks its inputs in order, valve count, MAWP and then outlet temperature. The first one
        ' that fails is marked invalid and the method returns, so later inputs are not checked on
        ' that call.
        Dim valveCnt As String
        Dim MAWP As String
        Dim outletTemperature As String
        Dim valveCount As Integer
        Dim valveMAWP As Double
        Dim outletTemp As Double
        Dim errMsg As String

        valveCnt = String.Empty
        MAWP = String.Empty
        outletTemperature = String.Empty

        errMsg = String.Empty

        valveCnt = CStr(FlarenetEditBoxValveCount.Value)
        ' With NumberStyles.Any, "2" and "2.0" both give 2, while "2.5" fails to parse and "0"
        ' fails the positive check. Either failure marks the count box invalid.
        If Not Integer.TryParse(valveCnt, NumberStyles.Any, CultureInfo.CurrentCulture, valveCount) OrElse valveCount <= 0 Then
            MarkPropertyAsValid(FlarenetEditBoxValveCount.PropertyName, False)
            Return
        End If

        MAWP = CStr(FlarenetEditBoxMAWP.Value)
        ' Writing Not valveMAWP > 0 rejects zero, negative values and NaN alike.
        If Not Double.TryParse(MAWP, NumberStyles.Any, CultureInfo.CurrentCulture, valveMAWP) OrElse Not valveMAWP > 0 Then
            MarkPropertyAsValid(FlarenetEditBoxMAWP.PropertyName, False)
            Return
        End If

        outletTemperature = CStr(FlarenetEditBoxOutletTemperature.Value)
        ' Outlet temperature only has to parse; zero and negative values are accepted.
        If Not Double.TryParse(outletTemperature, NumberStyles.Any, CultureInfo.CurrentCulture, outletTemp) Then
            MarkPropertyAsValid(FlarenetEditBoxOutletTemperature.PropertyName, False)
            Return
        End If
        ' Use the error message from SaveValues instead of SourceData.Validate.
        errMsg = SaveValues()
        If String.IsNullOrEmpty(errMsg) Then

            CType(m_UnitOperationObject, ReliefValve).UpdateMABP()
            FlarenetEditBoxMABP.LoadPropertyValue()
        End If


    End Sub

    ''' <summary>
    ''' Recomputes outlet temperature on the button click. The four inputs are read as raw text
    ''' before SaveValues, and any error shown to the user comes from SaveValues rather than from
    ''' ValidateData.
    ''' </summary>
    Private Sub OutletTemperatureSet(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonSetOutTemperature.Click

        Dim erMsg As String = String.Empty
        Dim maWp As String = CStr(FlarenetEditBoxMAWP.Value)
        Dim relievePressure As String = CStr(FlarenetEditBoxRelievingPressure.Value)
        Dim inletTemperature As String = CStr(FlarenetEditBoxInletTempSpec.Value)
        Dim mabp As String = CStr(FlarenetEditBoxMABP.Value)

        ValidateData(m_UnitOperationObject, GetAllEditBoxes())

        erMsg = SaveValues()

        Dim calcSizing As New Sizing()
        If String.IsNullOrEmpty(erMsg) Then
            ' If any of MAWP, relieving pressure, inlet temperature or MABP is not numeric,
            ' nothing is recalculated, but the status lines after this block still run.
            If IsNumeric(maWp) AndAlso IsNumeric(relievePressure) AndAlso IsNumeric(inletTemperature) AndAlso IsNumeric(mabp) Then 'set variable that store MAWP,ReliefPressure,MABP, and Amp
                calcSizing.UpdateSrcDownstreamTemp(m_UnitOperationObject, False, True)
                ' The new outlet temperature is read back from the valve's source data and
                ' formatted for this box through ProcessValue.
                FlarenetEditBoxOutletTemperature.Value = ProcessValue(CType(m_UnitOperationObject, ReliefValve).SrcData.OutletTemperature.Value, FlarenetEditBoxOutletTemperature.PropertyName)
            End If
        Else
            MessageBox.Show(erMsg, Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        ' This runs on every path, including after an error message, so the box is always marked
        ' calculated and then revalidated.
        FlarenetEditBoxOutletTemperature.ValueStatus = EditBoxValueStatus.CalculatedValue
        FlarenetEditBoxOutletTemperature.OnTextBoxValidating()
    End Sub


#End Region

#Region "Relieving Pressure"

    ''' <summary>
    ''' Recomputes relieving pressure when MAWP or valve count loses focus or contingency changes,
    ''' while the Relieving Pressure Auto box is False.
    ''' </summary>
    Private Sub RelievingPressureDependencyChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlarenetEditBoxMAWP.LostFocus, FlarenetEditBoxMAWP.KeyUp, FlarenetEditBoxContingency.ValueChanged, FlarenetEditBoxValveCount.LostFocus
        If IsMultipleEdit Then Return
        ' Only key releases in the MAWP box get this filter. Enter in calculated mode refreshes,
        ' and any other key, or Enter while Auto is True, returns at once so typing does not
        ' recalculate on every key.
        If TypeOf e Is KeyEventArgs And sender Is FlarenetEditBoxMAWP Then
            If CType(e, KeyEventArgs).Key = Input.Key.Enter And Not FlarenetEditBoxRelievingPressureAuto.Value Then
                RefreshRelievingPressure()
            Else
                Return
            End If
        End If


        If Not FlarenetEditBoxRelievingPressureAuto.Value Then
            RefreshRelievingPressure()
        End If
    End Sub

    ''' <summary>
    ''' Refresh value from framework when Relief Pressure Auto check box value changed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub RelievingPressureAuto(sender As Object, e As EventArgs) Handles FlarenetEditBoxRelievingPressureAuto.ValueChanged
        ' As with MABP, Auto False recomputes and locks the field, and Auto True makes it
        ' user-specified and editable.
        If Not FlarenetEditBoxRelievingPressureAuto.Value Then
            RefreshRelievingPressure()
            ' CalculationVar for OK button should not be enabled for CalculatedValue.
            FlarenetEditBoxRelievingPressure.IsReadOnly = True
            FlarenetEditBoxRelievingPressure.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            FlarenetEditBoxRelievingPressure.IsReadOnly = False
            FlarenetEditBoxRelievingPressure.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
    End Sub

    ''' <summary>
    ''' Recomputes relieving pressure on the button click; when Auto is True the status is forced to
    ''' calculated.
    ''' </summary>
    Private Sub RelievingPressureSet(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraButtonSetRelievingPressure.Click
        RefreshRelievingPressure()
        If CBool(FlarenetEditBoxRelievingPressureAuto.Value) Then
            FlarenetEditBoxRelievingPressure.ValueStatus = EditBoxValueStatus.CalculatedValue
        End If
    End Sub
    ''' <summary>
    '''  update relieving pressure value based on the relieving condition.
    ''' </summary>
    ''' <remarks>original name: FrmValveInfo.btnReliefPres_Click </remarks>
    Private Sub RefreshRelievingPressure()

        'first check if the input of relieving pressure is valid
        Dim valveCnt As String
        ' Relieving pressure needs only a positive integer valve count and a positive MAWP. A
        ' failing input is marked invalid and nothing is saved or recalculated.
        Dim MAWP As String
        Dim valveCount As Integer
        Dim valveMAWP As Double
        Dim errMsg As String

        errMsg = String.Empty
        valveCnt = String.Empty
        MAWP = String.Empty
        valveCount = Nothing
        valveMAWP = Nothing

        'Set the Relieving pressure value
        valveCnt = CStr(FlarenetEditBoxValveCount.Value)
        'If the valve count is not a positive integer, alert and return 
        If Not Integer.TryParse(valveCnt, NumberStyles.Any, CultureInfo.CurrentCulture, valveCount) OrElse valveCount <= 0 Then
            MarkPropertyAsValid(FlarenetEditBoxValveCount.PropertyName, False)
            Return
        End If

        MAWP = CStr(FlarenetEditBoxMAWP.Value)

        'If the MAWP is not a positive number, alert and return 
        If Not Double.TryParse(MAWP, NumberStyles.Any, CultureInfo.CurrentCulture, valveMAWP) OrElse valveMAWP <= 0 Then
            MarkPropertyAsValid(FlarenetEditBoxMAWP.PropertyName, False)
            Return
        End If

        ' Use the error message from SaveValues instead of SourceData.Validate.
        errMsg = SaveValues()
        ' The recalculation runs only after a clean save, so the valve works from the form's
        ' current values.
        If String.IsNullOrEmpty(errMsg) Then
            CType(m_UnitOperationObject, ReliefValve).UpdateRelievingPressure()
            FlarenetEditBoxRelievingPressure.LoadPropertyValue()
        End If
    End Sub
#End Region

#Region "Composition"
    ''' <summary>
    ''' Only the molecular-weight box gets its own check here; every other box goes to the base
    ''' validation. With a molar basis and at least one component, the typed value is turned into a
    ''' composition. If that composition gives a different molecular weight, the box takes the
    ''' achieved value and a warning is returned. For any other basis, or with no components, the
    ''' base validation is not called and an empty warning is returned.
    ''' </summary>
    Protected Overrides Function ValidateData(baseObject As BaseObject, editBox As FlarenetEditBox) As String
        If editBox Is FlarenetEditBoxMolWt Then
            Dim warning As String = String.Empty
            Dim aReliefValve As ReliefValve = CType(Me.m_UnitOperationObject, ReliefValve)
            Dim userMolWt As Double = Nothing

            If aReliefValve.SrcData.Composition.Basis.Value = Common.en_Basis.Molar And FlarenetApplication.Instance.GetComponents.Count > 0 Then
                ' An unparsable value returns the input-error message. The box is marked invalid
                ' because the warning is no longer empty.
                If Not Double.TryParse(FlarenetEditBoxMolWt.Value, NumberStyles.Any, CultureInfo.CurrentCulture, userMolWt) Then
                    warning = ResourcesMessage.Message_ErrorInputValue
                    MarkPropertyAsValid(FlarenetEditBoxMolWt.PropertyName, String.IsNullOrEmpty(warning))
                    Return warning
                End If

                ' The valve's stored molecular weight is passed through FormatValue before it is
                ' compared with the typed value.
                Dim molWt As Double = CDbl(baseObject.FormatValue("SrcData.Composition.MolWt", aReliefValve.SrcData.Composition.MolWt))
                If CompareValue(userMolWt, molWt) Then
                    ' The fluid type from its own box is passed along, so the same typed value can
                    ' give a different composition for a different fluid type.
                    Dim molWtFromComp As Double = aReliefValve.SrcData.Composition.CompositionFromMolWt(userMolWt, CInt(FlarenetEditBoxFluidType.Value), False, True)
                    If molWtFromComp <> userMolWt Then
                        warning = FlarenetFramework.BaseObject.WarningMessageLeadingString & CompCalc_InvalidMolWt
                        FlarenetEditBoxMolWt.Value = molWtFromComp
                    End If
                    ' The composition display is reloaded whenever CompareValue returns True,
                    ' whether or not the achieved molecular weight matched.
                    LoadComposition()
                End If
            End If


            Return warning

        End If
        Return MyBase.ValidateData(baseObject, editBox)
    End Function
    ''' <summary>
    ''' Only for a non-molar basis does the box show the valve's computed molecular weight,
    ''' formatted with formatMolWt in the current culture. With a molar basis the typed value is
    ''' left alone.
    ''' </summary>
    Private Sub RefreshMolecularWeight()

        Dim aReliefValve As ReliefValve = m_UnitOperationObject
        If aReliefValve.SrcData.Composition.Basis.Value <> Common.en_Basis.Molar Then
            FlarenetEditBoxMolWt.Value = aReliefValve.SrcData.Composition.MolWt.ToString(formatMolWt, CultureInfo.CurrentCulture)
        End If
    End Sub

    ''' <summary>
    ''' When the fluid type changes under a molar basis, the composition is rebuilt from the current
    ''' molecular-weight text with the new fluid type. Unparsable text leaves both the box and the
    ''' composition as they are.
    ''' </summary>
    Private Sub FlarenetEditBoxFluidType_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim aReliefValve As ReliefValve = m_UnitOperationObject
        If aReliefValve.SrcData.Composition.Basis.Value = Common.en_Basis.Molar Then
            Dim molWt As Double = Nothing
            If Double.TryParse(FlarenetEditBoxMolWt.Value, NumberStyles.Any, CultureInfo.CurrentCulture, molWt) Then
                Dim molWtFromComp As Double = aReliefValve.SrcData.Composition.CompositionFromMolWt(molWt, CInt(FlarenetEditBoxFluidType.Value), False, True)
                If molWtFromComp <> molWt Then
                    FlarenetEditBoxMolWt.Value = molWtFromComp
                End If
                LoadComposition()
            End If
        End If
    End Sub
#End Region


#Region "General"

    ''' <summary>
    ''' A rupture-disk change recomputes rated flow no matter how the Rated Flow Auto box is set.
    ''' </summary>
    Private Sub FlarenetEditBoxRuptureDisk_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles FlarenetEditBoxRuptureDisk.ValueChanged
        If IsMultipleEdit Then Return
        RefreshRatedFlow()
    End Sub


    ''' <summary>
    ''' Fills the "ReliefValve" defaults from the application preferences, and only when exactly one
    ''' valve is being edited. The pipe-size defaults depend on whether preferences say to use pipe
    ''' classes.
    ''' </summary>
    Private Sub GeneratePartDefaultValue(ByVal p_Nodes As List(Of UnitOperationBase))
        If p_Nodes.Count = 1 Then
            Dim valve As ReliefValve = CType(p_Nodes(0), ReliefValve)
            Dim objAppPrefs As Preference
            objAppPrefs = FlarenetApplication.Instance.GetPreferences

            DefaultValue.DefaultValueDictionary("ReliefValve")("Material") = objAppPrefs.DefaultMaterial.ToString
            ' Carbon steel takes the carbon-steel roughness preference; every other material takes
            ' the stainless one.
            If valve.Material = Common.en_Material.CarbonSteel Then
                DefaultValue.DefaultValueDictionary("ReliefValve")("Roughness") = objAppPrefs.DefaultCsRoughness.ToString
            Else
                DefaultValue.DefaultValueDictionary("ReliefValve")("Roughness") = objAppPrefs.DefaultSsRoughness.ToString
            End If

            If objAppPrefs.DefaultUseClass = Common.en_YesNo.No Then
                DefaultValue.DefaultValueDictionary("ReliefValve")("UsePipeClass") = Common.en_YesNo.No.ToString
                Dim strNominal = "12 inch"
                ' The first choice is a 12 inch pipe with schedule "40" for carbon steel or "40S"
                ' otherwise. Both strings must match exactly.
                Dim strSchedule = If(valve.Material = Common.en_Material.CarbonSteel, "40", "40S")
                Dim psNode = (From itm In FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes
                              Where itm.Nominal.Equals(strNominal) AndAlso itm.Schedule.Equals(strSchedule)).FirstOrDefault()


                If psNode Is Nothing Then
                    ' String.Compare compares the text, not the number. So a nominal of "6" counts
                    ' as at least "51", while "100" does not.
                    Dim psNode2 = From itm In FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes
                                  Where String.Compare(itm.Nominal, "51") >= 0


                    If psNode2 IsNot Nothing AndAlso psNode2.Count() > 0 Then
                        ' The fallback is the pipe size whose nominal sorts first as text among
                        ' the sizes that passed the comparison.
                        psNode = (From itm In psNode2 Order By itm.Nominal).First()
                    End If
                End If

                ' If no pipe size is found, the diameter and schedule defaults are not written.
                If psNode IsNot Nothing Then
                    DefaultValue.DefaultValueDictionary("ReliefValve")("NominalDiameter") = psNode.Nominal.ToString
                    DefaultValue.DefaultValueDictionary("ReliefValve")("Schedule") = psNode.Schedule.ToString
                    DefaultValue.DefaultValueDictionary("ReliefValve")("InternalDiameter") = psNode.InternalDiameter.ToString
                End If

            Else
                DefaultValue.DefaultValueDictionary("ReliefValve")("UsePipeClass") = Common.en_YesNo.Yes.ToString
                ' Keeps the pipe classes named exactly "150#" for carbon steel or "150#S"
                ' otherwise, comparing case-sensitively. Entries that are Nothing are skipped.
                Dim lstPipeSizeFiltered = From pipeSize In FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList.Values
                                     Where pipeSize IsNot Nothing AndAlso
                                        ((valve.Material = Common.en_Material.CarbonSteel AndAlso String.Compare(pipeSize.PipeClass, "150#", False) = 0) _
                                           OrElse (valve.Material <> Common.en_Material.CarbonSteel AndAlso String.Compare(pipeSize.PipeClass, "150#S", False) = 0))
                ' The smallest nominal is chosen by text order, so "10" comes before "2".
                Dim psNode = lstPipeSizeFiltered.OrderBy(Function(p) p.Nominal).FirstOrDefault()

                If psNode IsNot Nothing Then
                    DefaultValue.DefaultValueDictionary("ReliefValve")("NominalDiameter") = psNode.Nominal.ToString
                    DefaultValue.DefaultValueDictionary("ReliefValve")("Schedule") = psNode.Schedule.ToString
                    DefaultValue.DefaultValueDictionary("ReliefValve")("InternalDiameter") = psNode.InternalDiameter.ToString
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the relieving-pressure status in line with its Auto box after a value change:
    ''' read-only calculated when Auto is False, specified when it is True.
    ''' </summary>
    Private Sub FlarenetEditBoxRelievingPressure_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If IsMultipleEdit Then Return
        If Not FlarenetEditBoxRelievingPressureAuto.Value Then
            FlarenetEditBoxRelievingPressure.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            FlarenetEditBoxRelievingPressure.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
    End Sub

    ''' <summary>
    ''' Does the same for MABP, following the MABP Auto box.
    ''' </summary>
    Private Sub FlarenetEditBoxMABP_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If IsMultipleEdit Then Return
        If Not FlarenetEditBoxMABPAuto.Value Then
            FlarenetEditBoxMABP.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            FlarenetEditBoxMABP.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
    End Sub

    ''' <summary>
    ''' A changed outlet temperature is treated as user-specified. Because the relieving phase may
    ''' change with it, the allowed sizing methods are checked again. This handler has no
    ''' multiple-edit check.
    ''' </summary>
    Private Sub FlarenetEditBoxOutletTemperature_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        FlarenetEditBoxOutletTemperature.ValueStatus = EditBoxValueStatus.SpecifiedValue
        Dim aReliefValve As ReliefValve = CType(m_UnitOperationObject, ReliefValve)
        Dim aScenario As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
        UpdateRelievingPhase(aReliefValve, aScenario)
        ValidateSizingMethodSelection(aReliefValve, aScenario)
    End Sub

    ''' <summary>
    ''' Does the same for rated flow, following the Rated Flow Auto box.
    ''' </summary>
    Private Sub FlarenetEditBoxRatedFlow_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If IsMultipleEdit Then Return
        If Not FlarenetEditBoxRatedFlowAuto.Value Then
            FlarenetEditBoxRatedFlow.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue
        Else
            FlarenetEditBoxRatedFlow.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
    End Sub

    Private Sub RefreshRestrictedLiftCheckBox()
        ' Restricted lift can be edited only under the GasLiquid rating code, and the lift
        ' fraction is enabled only when that code is set and the lift box is checked. Any other
        ' code locks both.
        If FlarenetEditBoxCalculationCode.Value = en_PSVRatingCode.GasLiquid Then
            FlarenetEditBoxRestrictedLiftCheck.IsReadOnly = False
            FlarenetEditBoxRestrictedLiftFrac.IsEnabled = CBool(FlarenetEditBoxRestrictedLiftCheck.Value)
        Else
            FlarenetEditBoxRestrictedLiftCheck.IsReadOnly = True
            FlarenetEditBoxRestrictedLiftFrac.IsEnabled = False

        End If
    End Sub

    ''' <summary>
    ''' The order matters: the restricted-lift state is updated first, then the current sizing
    ''' method is checked against the new code, and then the sizing-method list is rebuilt.
    ''' </summary>
    Private Sub FlarenetEditBoxCalculationCode_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If IsMultipleEdit Then Return
        If sender Is FlarenetEditBoxCalculationCode Then
            RefreshRestrictedLiftCheckBox()
            Dim aReliefValve As ReliefValve = CType(m_UnitOperationObject, ReliefValve)
            Dim aScenario As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
            ValidateSizingMethodSelection(aReliefValve, aScenario)
            RefreshSizingMethod()
        End If
    End Sub

    ''' <summary>
    ''' Unlike RefreshRestrictedLiftCheckBox, this follows only the check box and ignores the rating
    ''' code.
    ''' </summary>
    Private Sub RefreshRestrictedLiftFracEditBoxState()

        If CBool(FlarenetEditBoxRestrictedLiftCheck.Value) Then
            FlarenetEditBoxRestrictedLiftFrac.IsEnabled = True
        Else
            FlarenetEditBoxRestrictedLiftFrac.IsEnabled = False
        End If
    End Sub
    ''' <summary>
    ''' Toggling restricted lift changes the lift fraction's enabled state, and it recomputes rated
    ''' flow while Rated Flow Auto is False.
    ''' </summary>
    Private Sub FlarenetEditBoxRestrictedLiftCheck_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles FlarenetEditBoxRestrictedLiftCheck.ValueChanged
        If IsMultipleEdit Then Return
        If sender Is FlarenetEditBoxRestrictedLiftCheck Then
            RefreshRestrictedLiftFracEditBoxState()
            If Not FlarenetEditBoxRatedFlowAuto.Value Then
                RefreshRatedFlow()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Leaving the lift-fraction box recomputes rated flow when Rated Flow Auto is False.
    ''' </summary>
    Private Sub FlarenetEditBoxRestrictedLiftFrac_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles FlarenetEditBoxRestrictedLiftFrac.LostFocus
        If IsMultipleEdit Then Return
        If Not FlarenetEditBoxRatedFlowAuto.Value Then
            RefreshRatedFlow()
        End If
    End Sub


    ''' <summary>
    ''' The rating method is refreshed first and the fluid-state and sizing-method boxes are
    ''' reloaded. Then the drop-down is rebuilt with one entry per valid method, showing the enum's
    ''' display text and storing the enum value.
    ''' </summary>
    Private Sub RefreshSizingMethod()
        Dim aScenario As Scenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
        Dim aReliefValve As ReliefValve = CType(m_UnitOperationObject, ReliefValve)
        RefreshRatingMethod(aReliefValve, aScenario)
        FlarenetEditBoxFluidState.LoadPropertyValue()
        FlarenetEditBoxSizingMethod.LoadPropertyValue()

        Dim validMethods = GetValidSizingMethods(CType(m_UnitOperationObject, ReliefValve), aScenario)
        Dim dataSource As New List(Of TextValuePair)
        For Each validMethod In validMethods
            dataSource.Add(New TextValuePair(EnumToString(validMethod), validMethod))
        Next


        FlarenetEditBoxSizingMethod.DataSource = dataSource
        FlarenetEditBoxSizingMethod.DisplayMember = "Text"
        FlarenetEditBoxSizingMethod.ValueMember = "Value"
    End Sub

#End Region

#Region "Commands"
    ''' <summary>
    ''' Every grid row is written back to the framework before the new pipe is added and the grid is
    ''' rebuilt, so values typed into the rows reach the valve first. Passing -1 means no row index
    ''' is given, unlike insert-before.
    ''' </summary>
    Private Sub ExecutedInsertCommand(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        If Me.PipeSegments IsNot Nothing Then
            For Each pp In Me.PipeSegments
                pp.WriteValueToFramework()
            Next
        End If

        Dim newPipe As New InletPipe("", True)
        mReliefValve.AddInletPipe(newPipe, -1)
        BuildPipingGrid()
        EnableOKButton()
    End Sub
    ''' <summary>
    ''' Pipes can be added only while the grid holds fewer rows than SourceBase.SupportedPipes.
    ''' </summary>
    Private Sub CanExecuteInsertCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' figure out if we can add more pipes
        e.CanExecute = RecordCount() < SourceBase.SupportedPipes
    End Sub
    ''' <summary>
    ''' Inserts a new inlet pipe at the active row's position in PipeSegments, after writing every
    ''' row back. Once the grid is rebuilt, the first segment becomes the active row. Nothing
    ''' happens when no row is active.
    ''' </summary>
    Private Sub ExecutedInsertBeforeCommand(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim p As PipeSegment = CType(pipeGrid.ActiveDataItem, PipeSegment)
        If p IsNot Nothing Then
            If Me.PipeSegments IsNot Nothing Then
                For Each pp In Me.PipeSegments
                    pp.WriteValueToFramework()
                Next
            End If

            Dim index As Integer = Me.PipeSegments.IndexOf(p)
            Dim newPipe As New InletPipe("", True)
            mReliefValve.AddInletPipe(newPipe, index)
            BuildPipingGrid()
            pipeGrid.ActiveDataItem = Me.PipeSegments.First
            EnableOKButton()
        End If
    End Sub
    ''' <summary>
    ''' Insert-before also needs a selected record, on top of the same pipe-count limit as a plain
    ''' insert.
    ''' </summary>
    Private Sub CanExecuteInsertBeforeCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = RecordCount() < SourceBase.SupportedPipes AndAlso IsAnyRecordSelected()
    End Sub

#End Region


End Class
