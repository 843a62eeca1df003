' Edits the heat-loss settings of the dynamic tank model attached to a source unit operation, in a
' WPF dialog whose fields bind to this class's notifying properties. The constructor keeps the
' unit operation, and OnInitialized then fetches the tank, copies its values into the bound
' properties, loads number formats and unit captions from XML and fills the U-option list. Each
' numeric editor is checked against its tank property when editing ends, marking errors with a red
' glow and disabling OK. OK re-validates every edit box, saves, and in Detailed mode writes the
' editor values and U option back to the tank before re-enabling the owner editor's OK button.
Imports System.ComponentModel
Imports System.Windows.Controls

Imports FlarenetFramework
Imports FnetResources
Imports System.Windows.Media.Effects
Imports Infragistics.Windows.Editors
Imports System.Windows.Media
Imports Infragistics.Windows.Editors.Events

Public Class TankHeatlossDialog
    Inherits FormEditorBase
    Implements INotifyPropertyChanged

#Region "Private Members for Bound"
    ''' <summary>
    ''' Set in OnInitialized from the source's DynamicBoundary and used by every load, validate and
    ''' save method, so none of them can run before OnInitialized.
    ''' </summary>
    Private m_DynTank As DynamicTankModel
    ''' <summary>
    ''' The unit operation given to the base editor, passed to ValidateData when OK is pressed.
    ''' </summary>
    Private m_source As SourceBase
    ''' <summary>
    ''' Display formats built by RetrieveVariableFormat, such as "{double:10.3}", for the metal and
    ''' insulation editors.
    ''' </summary>
    Private m_ThickFormat As String = String.Empty
    Private m_CondFormat As String = String.Empty
    Private m_HeatFormat As String = String.Empty
    Private m_DenFormat As String = String.Empty

    ''' <summary>
    ''' Backing fields for the metal (m) and insulation (i) values, loaded from the tank by
    ''' InitializePropertyValue.
    ''' </summary>
    Private m_mThickValue As Double
    Private m_iThickValue As Double
    Private m_mCondValue As Double
    Private m_iCondValue As Double
    Private m_mHeatValue As Double
    Private m_iHeatValue As Double
    Private m_mDenValue As Double
    Private m_iDenValue As Double
#End Region

#Region "Public Bind Members"
    ''' <summary>
    ''' Each bound setter raises PropertyChanged only when the new value differs, so assigning the
    ''' same value again causes no rebinding.
    ''' </summary>
    Public Property ThickFormat() As String
        Get
            Return m_ThickFormat
        End Get
        Set(ByVal value As String)
            If (m_ThickFormat <> value) Then
                m_ThickFormat = value
                NotifyPropertychanged("ThickFormat")

            End If

        End Set
    End Property

    Public Property CondFormat() As String
        Get
            Return m_CondFormat
        End Get
        Set(ByVal value As String)
            If (m_CondFormat <> value) Then
                m_CondFormat = value
                NotifyPropertychanged("CondFormat")
            End If

        End Set
    End Property
    Public Property HeatFormat() As String
        Get
            Return m_HeatFormat
        End Get
        Set(ByVal value As String)
            If (m_HeatFormat <> value) Then
                m_HeatFormat = value
                NotifyPropertychanged("HeatFormat")

            End If

        End Set
    End Property
    Public Property DensityFormat() As String
        Get
            Return m_DenFormat
        End Get
        Set(ByVal value As String)
            If (m_DenFormat <> value) Then
                m_DenFormat = value
                NotifyPropertychanged("DensityFormat")
            End If
        End Set
    End Property
    ' To avoid truncation issue due to TwoWay binding
    Public Property MetalThick() As Double
        Get
            Return m_mThickValue
        End Get
        Set(ByVal value As Double)
            ' Doubles are compared exactly, so only a bit-identical value skips the notification.
            If (m_mThickValue <> value) Then
                m_mThickValue = value
                NotifyPropertychanged("MetalThick")
            End If
        End Set
    End Property

    Public Property InsuThick() As Double
        Get
            Return m_iThickValue
        End Get
        Set(ByVal value As Double)
            If (m_iThickValue <> value) Then
                m_iThickValue = value
                NotifyPropertychanged("InsuThick")
            End If
        End Set
    End Property

    Public Property MetalCond() As Double
        Get
            Return m_mCondValue
        End Get
        Set(ByVal value As Double)
            If (m_mCondValue <> value) Then
                m_mCondValue = value
                NotifyPropertychanged("MetalCond")
            End If
        End Set
    End Property

    Public Property InsuCond() As Double
        Get
            Return m_iCondValue
        End Get
        Set(ByVal value As Double)
            If (m_iCondValue <> value) Then
                m_iCondValue = value
                NotifyPropertychanged("InsuCond")
            End If
        End Set
    End Property
    ' To avoid truncation issue due to TwoWay binding
    Public Property MetalHeat() As Double
        Get
            Return m_mHeatValue
        End Get
        Set(ByVal value As Double)
            If (m_mHeatValue <> value) Then
                m_mHeatValue = value
                NotifyPropertychanged("MetalHeat")
            End If
        End Set
    End Property

    Public Property InsuHeat() As Double
        Get
            Return m_iHeatValue
        End Get
        Set(ByVal value As Double)
            If (m_iHeatValue <> value) Then
                m_iHeatValue = value
                NotifyPropertychanged("InsuHeat")
            End If
        End Set
    End Property
    Public Property MetalDensity() As Double
        Get
            Return m_mDenValue
        End Get
        Set(ByVal value As Double)
            If (m_mDenValue <> value) Then
                m_mDenValue = value
                NotifyPropertychanged("MetalDensity")
            End If
        End Set
    End Property

    Public Property InsuDensity() As Double
        Get
            Return m_iDenValue
        End Get
        Set(ByVal value As Double)
            If (m_iDenValue <> value) Then
                m_iDenValue = value
                NotifyPropertychanged("InsuDensity")
            End If
        End Set
    End Property

    ' To set Label Text of property fields
    Public Property Thickness As String
    ''' <summary>
    ''' These caption properties raise no PropertyChanged, so a change made after OnInitialized
    ''' would not reach bindings; they are filled there before MyBase.InitializeControls.
    ''' </summary>
    Public Property Conductivity As String

    Public Property SpecificHeat As String
    Public Property Density As String

    ' To capture format and unit of variables from Xml
    Public Property VapWallCFormat As String = String.Empty
    ''' <summary>
    ''' These auto properties hold the strings RetrieveVariableFormat returns and, like the
    ''' captions, raise no notification.
    ''' </summary>
    Public Property LiqWallCFormat As String = String.Empty
    Public Property AirWallCFormat As String = String.Empty
    Public Property VapLiqWallCFormat As String = String.Empty
    Public Property VapWallmFormat As String = String.Empty
    Public Property LiqWallmFormat As String = String.Empty
    Public Property AirWallmFormat As String = String.Empty
    Public Property VapLiqWallmFormat As String = String.Empty

    ''' <summary>
    ''' The wall coefficient properties below follow the same pattern, each with its backing field
    ''' declared just after it and loaded from the tank's property of the same kind.
    ''' </summary>
    Public Property VapWallC As Double
        Get
            Return m_vapWallC
        End Get
        Set(ByVal value As Double)
            If (m_vapWallC <> value) Then
                m_vapWallC = value
                NotifyPropertychanged("VapWallC")
            End If
        End Set
    End Property

    Private m_vapWallC As Double

    Public Property VapWallm As Double
        Get
            Return m_vapWallm
        End Get
        Set(ByVal value As Double)
            If (m_vapWallm <> value) Then
                m_vapWallm = value
                NotifyPropertychanged("VapWallm")
            End If
        End Set
    End Property

    Private m_vapWallm As Double

    Public Property LiqWallC As Double
        Get
            Return m_liqWallC
        End Get
        Set(ByVal value As Double)
            If (m_liqWallC <> value) Then
                m_liqWallC = value
                NotifyPropertychanged("LiqWallC")
            End If
        End Set
    End Property

    Private m_liqWallC As Double

    Public Property LiqWallm As Double
        Get
            Return m_liqWallm
        End Get
        Set(ByVal value As Double)
            If (m_liqWallm <> value) Then
                m_liqWallm = value
                NotifyPropertychanged("LiqWallm")
            End If
        End Set
    End Property

    Private m_liqWallm As Double

    Public Property AirWallC As Double
        Get
            Return m_airWallC
        End Get
        Set(ByVal value As Double)
            If (m_airWallC <> value) Then
                m_airWallC = value
                NotifyPropertychanged("AirWallC")
            End If
        End Set
    End Property

    Private m_airWallC As Double

    Public Property AirWallm As Double
        Get
            Return m_airWallm
        End Get
        Set(ByVal value As Double)
            If (m_airWallm <> value) Then
                m_airWallm = value
                NotifyPropertychanged("AirWallm")
            End If
        End Set
    End Property

    Private m_airWallm As Double

    Public Property VapLiqWallC As Double
        Get
            Return m_vapliqWallC
        End Get
        Set(ByVal value As Double)
            If (m_vapliqWallC <> value) Then
                m_vapliqWallC = value
                NotifyPropertychanged("VapLiqWallC")
            End If
        End Set
    End Property

    Private m_vapliqWallC As Double

    Public Property VapLiqWallm As Double
        Get
            Return m_vapliqWallm
        End Get
        Set(ByVal value As Double)
            If (m_vapliqWallm <> value) Then
                m_vapliqWallm = value
                NotifyPropertychanged("VapLiqWallm")
            End If
        End Set
    End Property
    Private m_vapliqWallm As Double

    ''' <summary>
    ''' Stays None until InitializePropertyValue copies the tank's HeatLoss; the OK handler writes
    ''' the detailed values back only when this equals Detailed.
    ''' </summary>
    Public Property HeatLossCalType As Common.en_DynTankHeatLoss
        Get
            Return m_heatlosscalType
        End Get
        Set(ByVal value As Common.en_DynTankHeatLoss)
            If (m_heatlosscalType <> value) Then
                m_heatlosscalType = value
                NotifyPropertychanged("HeatLossCalType")
            End If
        End Set
    End Property
    Private m_heatlosscalType As Common.en_DynTankHeatLoss = Common.en_DynTankHeatLoss.None

    ''' <summary>
    ''' Loaded from the tank's AutoSelectCm and then mirrored from the FlarenetBoxAuto control.
    ''' </summary>
    Public Property AutoSelect As Boolean
        Get
            Return m_autoSelect
        End Get
        Set(value As Boolean)
            If m_autoSelect <> value Then
                m_autoSelect = value
                Me.NotifyPropertychanged("AutoSelect")
            End If
        End Set
    End Property

    Private m_autoSelect As Boolean = False
#End Region

    ''' <summary>
    ''' MyBase.New receives the node list and provides m_UnitOperationObject, which is kept in
    ''' m_source for validation on OK.
    ''' </summary>
    Public Sub New(ByVal p_Nodes As List(Of UnitOperationBase))
        MyBase.New(p_Nodes)
        InitializeComponent()

        m_source = m_UnitOperationObject
    End Sub

#Region "Overriding Function"
    ''' <summary>
    ''' Order matters: m_DynTank must be set before InitializePropertyValue and BindHeatLossType
    ''' read it, and the DirectCast throws if the unit operation is not a SourceBase.
    ''' </summary>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)

        MyBase.OnInitialized(e)

        m_DynTank = DirectCast(m_UnitOperationObject, SourceBase).DynamicBoundary.DynTank

        InitializePropertyValue()

        ' Format names are tank property names looked up under "DynamicTankModel" in the XML.
        ThickFormat = RetrieveVariableFormat("MetalThk")
        CondFormat = RetrieveVariableFormat("MetalConductivity")
        HeatFormat = RetrieveVariableFormat("MetalSpecificHeat")
        DensityFormat = RetrieveVariableFormat("MetalDensity")

        ' The wall coefficient formats are kept raw and are not passed through the "f" rewrite a
        ' second time.
        VapLiqWallCFormat = RetrieveVariableFormat("VapLiqC")
        VapWallCFormat = RetrieveVariableFormat("VapWallC")
        AirWallCFormat = RetrieveVariableFormat("AirWallC")
        LiqWallCFormat = RetrieveVariableFormat("LiqWallC")

        VapWallmFormat = RetrieveVariableFormat("VapWallm")
        VapLiqWallmFormat = RetrieveVariableFormat("VapLiqm")
        LiqWallmFormat = RetrieveVariableFormat("LiqWallm")
        AirWallmFormat = RetrieveVariableFormat("AirWallm")

        ''Hardcoded Description for Property labels

        Thickness = ResourcesXaml.Caption_HT_Thick & " (" & RetrieveVariableUnit("SmallLength") & ")"
        ' Each caption is the resource text followed by the unit string in parentheses, where the
        ' unit comes from a unit category name rather than a tank property name.
        Conductivity = ResourcesXaml.Caption_HT_Cond & " (" & RetrieveVariableUnit("Conductivity") & ")"
        SpecificHeat = ResourcesXaml.Caption_HT_SpecHeat & " (" & RetrieveVariableUnit("HeatCapacity") & ")"
        Density = ResourcesXaml.Caption_HT_Density & " (" & RetrieveVariableUnit("Density") & ")"

        ' The U-option list is filled and selected before the base class sets up the standard
        ' display.
        BindHeatLossType()

        ' Call Standard Way of display
        MyBase.InitializeControls()
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region


    ''' <summary>
    ''' Raises the event with this dialog as sender, so bindings refresh the named property.
    ''' </summary>
    Private Sub NotifyPropertychanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, (New PropertyChangedEventArgs(name)))
    End Sub

    Private Sub FlarenetBoxAuto_CheckedChanged(sender As Object, e As EventArgs) Handles FlarenetBoxAuto.ValueChanged
        ' The control's Value is converted implicitly to Boolean when assigned.
        AutoSelect = FlarenetBoxAuto.Value
    End Sub

#Region "Control Event"
    ''' <summary>
    ''' Saving runs only when ValidateData over all edit boxes leaves errorString empty; otherwise
    ''' the dialog stays open.
    ''' </summary>
    Private Sub UltraButtonOK_Click(sender As Object, e As EventArgs) Handles UltraButtonOK.Click

        Dim errorString As String = String.Empty
        errorString.AppendLine(ValidateData(m_source, GetAllEditBoxes()))

        'save the data of all editors
        If String.IsNullOrEmpty(errorString) Then
            ' SaveValues runs for every heat-loss type, while the detailed fields below are
            ' written only in Detailed mode.
            errorString.AppendLine(SaveValues())

            'Save Detailed U Parameters.
            If HeatLossCalType = Common.en_DynTankHeatLoss.Detailed Then
                SaveEditorValues()
                ' The list index maps straight onto en_DynTankDetailedUOption, because
                ' BindHeatLossType adds the items in enum order 0 and 1.
                m_DynTank.UOption = lstUType.SelectedIndex
            End If

            ' The owner is expected to be a ControlValveEditor when the unit operation is a
            ' ControlValve and a ReliefValveEditor otherwise; any other owner type makes the CType
            ' throw.
            Dim ownerEditor As FormEditorBase = CType(Owner, FormEditorBase)
            If TypeOf m_UnitOperationObject Is ControlValve Then
                CType(ownerEditor, ControlValveEditor).UltraButtonOK.IsEnabled = True
            Else
                CType(ownerEditor, ReliefValveEditor).UltraButtonOK.IsEnabled = True
            End If

            ' Marks the close as coming from OK before DialogResult is set and the window closes.
            m_closeFromCancel = False
            Me.DialogResult = True
            Me.Close()

        End If
    End Sub

    ''' <summary>
    ''' Validates a single numeric editor when its edit mode ends, so errors show while the user
    ''' works instead of only on OK.
    ''' </summary>
    Private Sub igeditor_EditModeEnded(ByVal sender As Object, e As EditModeEndedEventArgs)

        Dim errorString As String = String.Empty

        Dim igeditor As XamNumericEditor = CType(sender, XamNumericEditor)

        If igeditor.Value IsNot Nothing Then
            'if the text is empty, then don't perform validation or set the property...let it keep the old value
            'validate data
            Dim propertyName As String = String.Empty

            ' Maps each editor to the name of its tank property; an editor not listed here keeps
            ' an empty name.
            If igeditor Is mCond Then
                propertyName = "MetalConductivity"
            ElseIf igeditor Is iCond Then
                propertyName = "InsulationConductivity"
            ElseIf igeditor Is mDensity Then
                propertyName = "MetalDensity"
            ElseIf igeditor Is iDensity Then
                propertyName = "InsulationDensity"
            ElseIf igeditor Is mHeat Then
                propertyName = "MetalSpecificHeat"
            ElseIf igeditor Is iHeat Then
                propertyName = "InsulationSpecificHeat"
            ElseIf igeditor Is mThick Then
                propertyName = "MetalThk"
            ElseIf igeditor Is iThick Then
                propertyName = "InsulationThk"
            ElseIf igeditor Is vapliqWallCEdt Then
                propertyName = "VapLiqC"
            ElseIf igeditor Is vapLiqWallmEdt Then
                propertyName = "VapLiqm"
            ElseIf igeditor Is vapWallCEdt Then
                propertyName = "VapWallC"
            ElseIf igeditor Is vapWallmEdt Then
                propertyName = "VapWallm"
            ElseIf igeditor Is liqWallCEdt Then
                propertyName = "LiqWallC"
            ElseIf igeditor Is liqWallmEdt Then
                propertyName = "LiqWallm"
            ElseIf igeditor Is airWallCEdt Then
                propertyName = "AirWallC"
            ElseIf igeditor Is airWallmEdt Then
                propertyName = "AirWallm"
            End If

            ' An empty result means the tank property accepted the value.
            errorString = ValidateIgEditorValue(igeditor, propertyName)

            If Not String.IsNullOrEmpty(errorString) Then
                ' If error
                Dim dropShadow As New DropShadowEffect
                ' Depth 0 with blur 10 gives an even red glow around the editor rather than an
                ' offset shadow, and the tooltip shows the validation message.
                dropShadow.Color = Colors.Red
                dropShadow.ShadowDepth = 0
                dropShadow.BlurRadius = 10
                igeditor.Effect = dropShadow
                igeditor.ToolTip = errorString
                UltraButtonOK.IsEnabled = False
            Else
                igeditor.Effect = Nothing
                igeditor.ToolTip = Nothing
                ' Only the editor just edited decides whether OK is enabled; on OK, ValidateData
                ' still re-checks every box.
                UltraButtonOK.IsEnabled = True
            End If
        End If
    End Sub
#End Region

#Region "Class Methods"
    ''' <summary>
    ''' Copies the current tank values into the bound properties, each setter raising
    ''' PropertyChanged when the value differs from its default.
    ''' </summary>
    Private Sub InitializePropertyValue()
        HeatLossCalType = m_DynTank.HeatLoss

        ' AutoSelectCm exposes its state through Value, which is read as the checkbox's initial
        ' state.
        AutoSelect = m_DynTank.AutoSelectCm.Value

        MetalCond = m_DynTank.MetalConductivity.Value
        MetalDensity = m_DynTank.MetalDensity.Value
        MetalHeat = m_DynTank.MetalSpecificHeat.Value
        MetalThick = m_DynTank.MetalThk.Value
        InsuCond = m_DynTank.InsulationConductivity.Value
        InsuDensity = m_DynTank.InsulationDensity.Value
        InsuHeat = m_DynTank.InsulationSpecificHeat.Value
        InsuThick = m_DynTank.InsulationThk.Value

        VapLiqWallC = m_DynTank.VapLiqC.Value
        VapLiqWallm = m_DynTank.VapLiqm.Value
        VapWallC = m_DynTank.VapWallC.Value
        VapWallm = m_DynTank.VapWallm.Value
        LiqWallC = m_DynTank.LiqWallC.Value
        LiqWallm = m_DynTank.LiqWallm.Value
        AirWallC = m_DynTank.AirWallC.Value
        AirWallm = m_DynTank.AirWallm.Value

    End Sub

    ''' <summary>
    ''' Turns a stored format into editor syntax: "f3" contains "f", so its first character is
    ''' removed, leaving "3", and the result is "{double:10.3}". A format with no "f", or an empty
    ''' one, is returned unchanged.
    ''' </summary>
    Private Function RetrieveVariableFormat(ByVal name As String) As String
        Dim _format As String = String.Empty
        _format = XmlUtility.GetFormat("DynamicTankModel", name)
        If (Not String.IsNullOrEmpty(_format)) Then
            If (_format.IndexOf("f") <> -1) Then
                _format = _format.Remove(0, 1)
                _format = "{double:" & 10 & "." & _format & "}"
            End If
        End If
        Return _format
    End Function

    ''' <summary>
    ''' Returns the unit text for a unit category such as "Density" straight from XmlUtility.
    ''' </summary>
    Private Function RetrieveVariableUnit(ByVal name As String) As String
        Dim _unit As String = String.Empty
        Return XmlUtility.GetUnitString(name)
    End Function

    ''' <summary>
    ''' Adds two items, for enum values 0 and 1, with captions taken from resources by enum name and
    ''' each item's Tag holding its value.
    ''' </summary>
    Private Sub BindHeatLossType()
        For i As Integer = 0 To 1
            Dim uType As New ListBoxItem
            uType.Content = ResourceHelper.GetString(Common.EnumToString(CType(i, Common.en_DynTankDetailedUOption)))
            uType.Tag = i
            lstUType.Items.Add(uType)
        Next


        ' VaporWall selects the first item, and any other stored option selects the second.
        If m_DynTank.UOption = Common.en_DynTankDetailedUOption.VaporWall Then
            lstUType.SelectedIndex = 0
        Else
            lstUType.SelectedIndex = 1
        End If
    End Sub

    ''' <summary>
    ''' Looks up the tank property by name and lets it validate the editor's raw value, returning
    ''' its error text.
    ''' </summary>
    Private Function ValidateIgEditorValue(ByVal igeditor As XamNumericEditor, ByVal propertyName As String) As String
        Return m_DynTank.PropertyByName(propertyName).Validate(igeditor.Value)
    End Function

    ''' <summary>
    ''' Writes the editors' current values, not the bound properties, straight into the tank; the OK
    ''' handler calls this only in Detailed mode.
    ''' </summary>
    Private Sub SaveEditorValues()
        m_DynTank.MetalConductivity.Value = mCond.Value
        m_DynTank.MetalDensity.Value = mDensity.Value
        m_DynTank.MetalSpecificHeat.Value = mHeat.Value
        m_DynTank.MetalThk.Value = mThick.Value
        m_DynTank.InsulationConductivity.Value = iCond.Value
        m_DynTank.InsulationDensity.Value = iDensity.Value
        m_DynTank.InsulationSpecificHeat.Value = iHeat.Value
        m_DynTank.InsulationThk.Value = iThick.Value

        m_DynTank.VapLiqC.Value = vapliqWallCEdt.Value
        m_DynTank.VapLiqm.Value = vapLiqWallmEdt.Value
        m_DynTank.VapWallC.Value = vapWallCEdt.Value
        m_DynTank.VapWallm.Value = vapWallmEdt.Value
        m_DynTank.LiqWallC.Value = liqWallCEdt.Value
        m_DynTank.LiqWallm.Value = liqWallmEdt.Value
        m_DynTank.AirWallC.Value = airWallCEdt.Value
        m_DynTank.AirWallm.Value = airWallmEdt.Value

    End Sub
#End Region

End Class
