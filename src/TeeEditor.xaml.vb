' Provides the WPF editor dialog for one or several tee nodes, built on FormEditorBase. The
' constructor writes the user's preferred tee angle into the shared default-value table before the
' XAML controls are built. In single-node mode, initialisation fills the end summary and internal
' choke grids, turns the six connection boxes into combo boxes and blocks clicks on them in
' dynamic mode; in multiple-edit mode the per-node boxes are hidden. OK validates and saves,
' raises NodeUpdated so the graphics refresh, and closes the dialog only when no error text came
' back.
Imports FlarenetFramework
Imports Infragistics.Windows.DataPresenter.Events
Imports FnetRes = FnetResources
Imports Infragistics.Windows.DataPresenter
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class TeeEditor
    Inherits FormEditorBase
#Region "Consturctor"

    ''' <summary>
    ''' GeneratePartDefaultValue runs before InitializeComponent, so the preference value is already
    ''' in the default dictionary when the XAML controls are created.
    ''' </summary>
    Public Sub New(ByVal p_Nodes As List(Of UnitOperationBase))
        MyBase.New(p_Nodes)

        ' Generate part default value
        GeneratePartDefaultValue(p_Nodes)
        InitializeComponent()
    End Sub
#End Region
#Region "Overrides"
    Protected Overrides Sub OnInitialized(ByVal e As System.EventArgs)
        MyBase.OnInitialized(e)

        ' Name and connection boxes are hidden in multiple-edit mode, leaving only the remaining
        ' boxes to be set up for shared values across all selected nodes.
        If IsMultipleEdit Then

            ' Hide some controls when in multiple edit mode:
            Me.FlarenetEditBoxName.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxUpstreamNode.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxUpstreamNodeAt.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxDownstreamNode.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxDownstreamNodeAt.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxBranch.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxBranchAt.Visibility = Visibility.Hidden
            Me.FlarenetEditBoxIgnore.Visibility = Visibility.Hidden

            InitializeControlsWhenMultipleEdit(GetAllEditBoxes())
        Else

            ' Add extra 'check' handlers to the AssociatedConnectionObjectName FEB's to stop the 'reset associated id values' being called
            InitializeControls()

            ' PreviewMouseDown tunnels to the handler before the box processes the click, so
            ' CheckDynamicMode can cancel the press before any connection change starts.
            AddHandler Me.FlarenetEditBoxUpstreamNode.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxUpstreamNodeAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxDownstreamNode.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxDownstreamNodeAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxBranch.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxBranchAt.PreviewMouseDown, AddressOf CheckDynamicMode
            AddHandler Me.FlarenetEditBoxIgnore.PreviewMouseDown, AddressOf CheckDynamicMode
        End If

    End Sub

    Private Sub GeneratePartDefaultValue(ByVal p_Nodes As List(Of UnitOperationBase))

        ' Overwrites the "Tee"/"Theta" entry every time an editor is constructed, converting the
        ' preference value to text.
        DefaultValue.DefaultValueDictionary.Item("Tee").Item("Theta") = FlarenetApplication.Instance.GetPreferences().DefaultTee.ToString()
    End Sub

    Private Sub CheckDynamicMode(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        If FlarenetApplication.Instance.CurrentCase.IsDynamicMode Then
            ' Connections cannot be amended in dynamic mode.
            MsgBox(FnetResources.ResourcesMessage.Message_Flowsheet_Dynamic_Ignore)
            ' Marking the event handled stops the edit box from receiving the mouse press, so its
            ' value stays as it was.
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Collects error text from validation and saving; the dialog closes only if that text is
    ''' empty.
    ''' </summary>
    Private Sub okButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles UltraButtonOK.Click
        Dim strError As String = String.Empty


        If IsMultipleEdit Then
            ' Multiple edit
            For Each objectNode As BaseObject In Me.m_Nodes
                ' Every selected node is saved against the same set of edit boxes, and any error
                ' text is added to the collected message.
                strError.AppendLine(SaveWhenMultipleEdit(objectNode, GetAllEditBoxes()))
            Next

            ' Fire the 'NodeUpdated' event to make sure the graphics update
            Me.OnNodeUpdated(New List(Of UnitOperationBase)((From objectNode In Me.m_Nodes Select CType(objectNode, UnitOperationBase)).ToArray()))
        Else
            ' single node edit
            strError.AppendLine(ValidateData(Me.m_UnitOperationObject, GetAllEditBoxes()))

            ' Validation of the edit boxes runs first. Then the edit flag is cleared and the
            ' editing connections are committed before SaveValues runs.
            Me.m_UnitOperationObject.IsInEditMode = False
            m_UnitOperationObject.SaveConnectionsFromEditingToSaved()
            strError.AppendLine(SaveValues())

            ' Fire the 'NodeUpdated' event to make sure the graphics update
            Me.OnNodeUpdated(Me.m_UnitOperationObject)
        End If


        ' Handle any errors if any before closing the window
        If Not String.IsNullOrEmpty(strError) Then
            ' On error, the message is shown and the dialog stays open so the user can correct the
            ' input.
            MessageBox.Show(strError, FnetResources.Resources.Wizard_AspenFlareSystemAnalyzer, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            ' No errors to do closure
            Me.m_closeFromCancel = False
            Me.DialogResult = True

            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Grids are filled first, then the six connection boxes are set up as combo boxes, and only
    ''' then does the base class initialise the remaining controls.
    ''' </summary>
    Protected Overrides Sub InitializeControls()
        InitialGrid()
        InitialFlarenetEditBoxAsConnectionComboBox(FlarenetEditBoxUpstreamNode, FlarenetEditBoxUpstreamNodeAt, FlarenetEditBoxDownstreamNode, FlarenetEditBoxDownstreamNodeAt, FlarenetEditBoxBranch, FlarenetEditBoxBranchAt)
        MyBase.InitializeControls()
    End Sub


#End Region

#Region "Methods"

    ''' <summary>
    ''' Reads m_UnitOperationObject as a Tee. The internal choke tab is found by its name; if no tab
    ''' has that name, SingleOrDefault returns Nothing and the Visibility assignment throws.
    ''' </summary>
    Private Sub InitialGrid()
        ' Initial End Summary Outlet Grid 
        Me.UltraGridEndSummary.DataSource = GetSummaryDataTable().DefaultView
        Me.CustomizeGrid(Me.UltraGridEndSummary)

        ' Initial Internal Choke Summary
        Dim teeNode As Tee = m_UnitOperationObject
        ' The choke tab is shown with red text only when the tee has choke results. Otherwise it
        ' is collapsed so it takes no space.
        If teeNode.InternalChokeResObjs.Count > 0 Then

            ' Show the Internal Choke Tab when there's Internal Choke results
            Dim m_InternalChokeTab = tabControl.Items.OfType(Of TabItem)().SingleOrDefault(Function(n) n.Name = "InternalChokeTab")
            m_InternalChokeTab.Visibility = Visibility.Visible
            m_InternalChokeTab.Foreground = Brushes.Red

            Me.UltraGridChokeSummary.DataSource = GetInternalChokeSummaryTable(teeNode.InternalChokeResObjs).DefaultView
            Me.CustomizeGrid(Me.UltraGridChokeSummary)
        Else
            Dim m_InternalChokeTab = tabControl.Items.OfType(Of TabItem)().SingleOrDefault(Function(n) n.Name = "InternalChokeTab")
            m_InternalChokeTab.Visibility = Visibility.Collapsed
        End If
    End Sub

    ' Handle when the value changes, then reset the associated object name 'At' value.
    '   this handles the case when the user selects the same node in the combobox..
    '   ..but still wants to reset the associated 'at' value
    Private Sub FlarenetEditBoxUpstreamNode_ComboBoxSelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _
            FlarenetEditBoxUpstreamNode.ValueChanged, _
            FlarenetEditBoxUpstreamNodeAt.ValueChanged, _
            FlarenetEditBoxDownstreamNode.ValueChanged, _
            FlarenetEditBoxDownstreamNodeAt.ValueChanged, _
            FlarenetEditBoxBranch.ValueChanged, _
            FlarenetEditBoxBranchAt.ValueChanged

        ' The sender and all six boxes go to the shared base routine, which uses them to work out
        ' which box changed and which 'At' value to reset.
        FlarenetEditBoxConnectionComboBoxSelectionChanged(sender, FlarenetEditBoxUpstreamNode, FlarenetEditBoxUpstreamNodeAt, FlarenetEditBoxDownstreamNode, FlarenetEditBoxDownstreamNodeAt, FlarenetEditBoxBranch, FlarenetEditBoxBranchAt)
    End Sub

    Private Sub UltraGridEndSummary_InitializeCellValuePresenter(ByVal sender As Object, ByVal e As InitializeCellValuePresenterEventArgs) Handles UltraGridEndSummary.InitializeCellValuePresenter
        ' DBNull cells are skipped, so HighLightedViolation only sees cells that hold a value.
        If TypeOf (e.CellValuePresenter.Value) Is DBNull Then
            Exit Sub
        End If

        HighLightedViolation(e)

    End Sub

    ''' <summary>
    ''' Builds a transposed table with one row per property and one column per choke result. For
    ''' example, two results give the columns "Internal Choking Property", "Value_1" and "Value_2",
    ''' while one result gives a single "Value" column. An empty list returns Nothing, which
    ''' InitialGrid avoids by checking Count first.
    ''' </summary>
    Private Function GetInternalChokeSummaryTable(ByVal chokes As List(Of ChokeResultData)) As DataTable
        If chokes.Count = 0 Then
            Return Nothing
        End If

        ' The edit flag is switched off while the values are formatted and restored just before
        ' returning.
        Dim tempIsEditMode = Me.m_UnitOperationObject.IsInEditMode
        Me.m_UnitOperationObject.IsInEditMode = False

        Dim summaryData As New DataTable

        ' The visible 'table' is simulated using columns
        Dim listColumHeader As New List(Of String)
        listColumHeader.Add("Internal Choking Property")

        For i = 0 To chokes.Count - 1
            listColumHeader.Add(If(chokes.Count > 1, "Value_" + (i + 1).ToString, "Value"))
        Next

        ' Create the Internal Choke Result 'table'
        For Each header In listColumHeader
            summaryData.Columns.Add(header, GetType(String))
        Next

        ' Choke Location
        Dim m_NewRow = summaryData.NewRow()
        ' The first row holds the readable location worked out by GetChokeLocation for each
        ' result.
        m_NewRow(0) = FnetRes.ResourcesProperty.Property_ChokeLocation

        For i = 0 To chokes.Count - 1
            m_NewRow(i + 1) = GetChokeLocation(chokes(i))
        Next
        summaryData.Rows.Add(m_NewRow)

        ' Choke Pressure value
        m_NewRow = summaryData.NewRow()
        ' The unit label comes from XmlUtility, so the header reads as the property name followed
        ' by the current pressure unit in brackets.
        m_NewRow(0) = FnetRes.ResourcesProperty.Property_ChokePressure + "(" + XmlUtility.GetUnitString("Pressure") + ")"
        For i = 0 To chokes.Count - 1
            ' Each value is formatted by the result object for its property and then passed
            ' through FlarenetEditBox.ProcessValue before it is stored as a string.
            m_NewRow(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokePressure", chokes(i).ChokePressure))
        Next
        summaryData.Rows.Add(m_NewRow)

        ' Choke Temperature value
        m_NewRow = summaryData.NewRow()
        m_NewRow(0) = FnetRes.ResourcesProperty.Property_ChokeTemperature + "(" + XmlUtility.GetUnitString("Temperature") + ")"
        For i = 0 To chokes.Count - 1
            m_NewRow(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokeTemperature", chokes(i).ChokeTemperature))
        Next
        summaryData.Rows.Add(m_NewRow)

        ' Choke Velocity value
        m_NewRow = summaryData.NewRow()
        m_NewRow(0) = FnetRes.ResourcesProperty.Property_ChokeVelocity + "(" + XmlUtility.GetUnitString("Velocity") + ")"
        For i = 0 To chokes.Count - 1
            m_NewRow(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokeVelocity", chokes(i).ChokeVelocity))
        Next
        summaryData.Rows.Add(m_NewRow)

        ' Choke  rhoV2 value
        m_NewRow = summaryData.NewRow()
        m_NewRow(0) = FnetRes.ResourcesProperty.Property_ChokeRhoV2 + "(" + XmlUtility.GetUnitString("RVS") + ")"
        For i = 0 To chokes.Count - 1
            m_NewRow(i + 1) = FlarenetEditBox.ProcessValue(chokes(i).FormatValue("ChokeRhoV2", chokes(i).ChokeRhoV2))
        Next
        summaryData.Rows.Add(m_NewRow)

        Me.m_UnitOperationObject.IsInEditMode = tempIsEditMode
        Return summaryData

    End Function

    ''' <summary>
    ''' Names the choke by comparing the result's inlet and outlet names with the tee and its three
    ''' connections. For example, outlet equal to the tee's name and inlet equal to the branch
    ''' connection's name gives Branch2Body.
    ''' </summary>
    Public Function GetChokeLocation(ByVal chokeres As ChokeResultData) As String
        Dim teeNode As Tee = m_UnitOperationObject

        ' Covers flow into the tee body, where the tee is the outlet and the inlet is matched
        ' against upstream, downstream and branch in that order.
        If chokeres.OutletOpName.Equals(teeNode.Name) Then
            If chokeres.InletOpName.Equals(teeNode.GetConnectionObjectByPosition(ConnectionPosition.Upstream).Name) Then
                Return FnetRes.ResourcesProperty.Property_Upstream2Body

            ElseIf chokeres.InletOpName.Equals(teeNode.GetConnectionObjectByPosition(ConnectionPosition.Downstream).Name) Then
                Return FnetRes.ResourcesProperty.Property_Downstream2Body

            ElseIf chokeres.InletOpName.Equals(teeNode.GetConnectionObjectByPosition(ConnectionPosition.Branch).Name) Then
                Return FnetRes.ResourcesProperty.Property_Branch2Body

            End If
        End If

        ' Covers flow out of the body, where the tee is the inlet and the outlet is matched
        ' against the connections in the same order.
        If chokeres.InletOpName.Equals(teeNode.Name) Then
            If chokeres.OutletOpName.Equals(teeNode.GetConnectionObjectByPosition(ConnectionPosition.Upstream).Name) Then
                Return FnetRes.ResourcesProperty.Property_Body2Upstream

            ElseIf chokeres.OutletOpName.Equals(teeNode.GetConnectionObjectByPosition(ConnectionPosition.Downstream).Name) Then
                Return FnetRes.ResourcesProperty.Property_Body2Downstream

            ElseIf chokeres.OutletOpName.Equals(teeNode.GetConnectionObjectByPosition(ConnectionPosition.Branch).Name) Then
                Return FnetRes.ResourcesProperty.Property_Body2Branch

            End If
        End If

        ' Used when neither name pattern matches any connection.
        Return FnetRes.ResourcesProperty.Property_InternalChoke
    End Function
#End Region

End Class
