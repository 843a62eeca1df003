' Dialog for choosing which unit-operation results the data logger records, and for deleting
' entries it already records. Choices run in a fixed chain: picking a type fills the object list,
' picking an object fills the variable list from the XML definition file loaded in the
' constructor, and picking a variable turns on the stream, phase and component lists that apply to
' it. Each selection handler rebuilds the list after it, so the chain always runs in that order.
' The OK and Delete routed commands depend on CanExecute handlers that read the current
' selections. After changing the logger's lists, each command publishes an event through the main
' window's event aggregator. For edit mode, the caller sets FlagEdit and selectedVariable before
' showing the dialog, and OnContentRendered replays the chain to restore the selections.
Imports System.Xml
Imports FlarenetFramework
Imports FnetResources
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Controls
Imports AspenTech.Visualisation.CommonShell
Imports FlarenetInfrastructure
Imports System.Windows.Input

Public Class VariablesNavigator
    Inherits DialogBase
    ''' <summary>
    ''' Raw property names (the untrimmed InnerText of each flagged Property node) for the selected
    ''' object's type. Kept index-aligned with listVarFriendlyName and rebuilt together with it on
    ''' each object selection.
    ''' </summary>
    Private listVar As List(Of String)
    ''' <summary>
    ''' Entries shown in listVariable: Text holds the localized name and Value holds the node's
    ''' XMLPropertyIndex attribute. Position i here matches position i in listVar.
    ''' </summary>
    Private listVarFriendlyName As IList(Of TextValuePair)
    ''' <summary>
    ''' Loaded once in the constructor. Every lookup walks the children of Root to find the class
    ''' node whose Name attribute matches the selected type.
    ''' </summary>
    Private xmlDoc As XmlDocument
    Private listStreamString As List(Of String)
    ''' <summary>
    ''' Phase qualifiers; the Value chosen here becomes the saved variable's PhaseIndex.
    ''' </summary>
    Private listVarSpeSource As IList(Of TextValuePair)
    ''' <summary>
    ''' Variable being edited. OnContentRendered reads it when FlagEdit is True, so it must be
    ''' assigned before the window renders.
    ''' </summary>
    Public selectedVariable As Variable
    ''' <summary>
    ''' Recreated on every SaveVariable call; it holds only the new, non-duplicate variables from
    ''' that call.
    ''' </summary>
    Public selectedVariableList As List(Of Variable)
    ''' <summary>
    ''' SaveVariable builds and stores variables only while this is True; otherwise it returns False
    ''' and changes nothing.
    ''' </summary>
    Public Property FlagAdd As Boolean = False
    Public Property FlagEdit As Boolean = False
    Public Property DataLogger As DataLoggerObject
    Private m_MainWindow As CommonShellWindow = Nothing

    Public Property MainWindow As CommonShellWindow
        Get
            Return m_MainWindow
        End Get
        Set(ByVal value As CommonShellWindow)
            m_MainWindow = value
        End Set
    End Property

    ''' <summary>
    ''' Shared by all instances so XAML can refer to them; each instance binds its own handlers in
    ''' the constructor.
    ''' </summary>
    Public Shared ReadOnly OKCommand As New RoutedUICommand
    Public Shared ReadOnly DeleteCommand As New RoutedUICommand

    ''' <summary>
    ''' Initializes a new instance of the <see cref="VariablesNavigator"/> class.
    ''' </summary>
    ''' <param name="dataLogger">The data logger.</param>
    ''' <param name="myWinodw">The my winodw.</param>
    Public Sub New(ByVal dataLogger As DataLoggerObject, ByVal myWinodw As CommonShellWindow)
        InitializeComponent()

        MainWindow = myWinodw
        Me.DataLogger = dataLogger

        ' Only these four types are offered. listType_SelectionChanged compares runtime types
        ' exactly, so a subclass of any of them would not be matched.
        Dim offeredTypes As List(Of Type) = New List(Of Type)
        offeredTypes.Add(GetType(FlarenetFramework.Pipe))
        offeredTypes.Add(GetType(FlarenetFramework.FlareTip))
        offeredTypes.Add(GetType(FlarenetFramework.ControlValve))
        offeredTypes.Add(GetType(FlarenetFramework.ReliefValve))

        Me.listType.ItemsSource = offeredTypes
        Me.listType.DisplayMemberPath = "Name"

        Me.CommandBindings.Add(New CommandBinding(OKCommand, AddressOf ExecutedOKCommand, AddressOf CanExecuteOKCommand))
        Me.CommandBindings.Add(New CommandBinding(DeleteCommand, AddressOf ExecutedDeleteCommand, AddressOf CanExecuteDeleteCommand))

        Me.listVar = New List(Of String)
        Me.listStreamString = New List(Of String)
        ' These exact strings are compared in OnContentRendered and SaveVariable, where "UpStream"
        ' maps to PropertyIndex 1 and any other selection maps to 2.
        Me.listStreamString.Add("UpStream")
        Me.listStreamString.Add("DownStream")

        Me.listStream.ItemsSource = Me.listStreamString

        Me.listVarSpeSource = New List(Of TextValuePair)
        ' The numeric Values 0 to 4 are stored as PhaseIndex when a phase is selected.
        Me.listVarSpeSource.Add(New TextValuePair("Feed", 0))
        Me.listVarSpeSource.Add(New TextValuePair("Vapour", 1))
        Me.listVarSpeSource.Add(New TextValuePair("HC Liquid", 2))
        Me.listVarSpeSource.Add(New TextValuePair("Water", 3))
        Me.listVarSpeSource.Add(New TextValuePair("Mixed Liquid", 4))

        Me.listVarSpe.ItemsSource = Me.listVarSpeSource
        Me.listVarSpe.DisplayMemberPath = "Text"
        Me.listVarSpe.SelectedValuePath = "Value"

        Dim listComp As List(Of Component) = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.GetComponents()
        Dim listMoreSpeSource As IList(Of TextValuePair) = New List(Of TextValuePair)
        Dim i As Integer = 0
        ' Each Value is the component's position in the case's component list, so the third
        ' component gets 2; SaveVariable stores it as ComponentIndex. TrimEnd strips trailing
        ' spaces from the displayed name.
        For Each comp As Component In listComp
            listMoreSpeSource.Add(New TextValuePair(comp.Name.TrimEnd(), i))
            i += 1
        Next
        Me.listMoreSpe.ItemsSource = listMoreSpeSource
        Me.listMoreSpe.DisplayMemberPath = "Text"
        Me.listMoreSpe.SelectedValuePath = "Value"

        xmlDoc = New XmlDocument
        ' GetFullPath resolves a relative path against the current directory. A missing or
        ' malformed file throws here, inside the constructor.
        xmlDoc.Load(IO.Path.GetFullPath(ResourceHelper.DynamicVariablesDefinitionFile))

        Me.xamDataGrid1.DataSource = dataLogger.VariablesList
    End Sub

    ''' <summary>
    ''' Raises the <see cref="E:System.Windows.FrameworkElement.ContentRendered" />event.
    ''' </summary>
    ''' <param name="e">Arguments associated with the event.</param>
    Protected Overrides Sub OnContentRendered(ByVal e As EventArgs)
        MyBase.OnContentRendered(e)

        ' Selections are restored in chain order, because each SelectedItem assignment raises the
        ' next SelectionChanged handler synchronously: setting the type fills listObjects,
        ' selecting the object fills listVariable, and selecting the variable resets the qualifier
        ' lists. Phase and component qualifiers are not restored.
        If Me.FlagEdit = True Then
            Me.listType.SelectedItem = Me.selectedVariable.ObjectType
            For Each item As Variable In Me.listObjects.Items
                ' Matching is by name and type, because listObjects holds freshly built Variable
                ' instances rather than selectedVariable itself.
                If item.ObjectName = Me.selectedVariable.ObjectName AndAlso item.ObjectType = Me.selectedVariable.ObjectType Then
                    Me.listObjects.SelectedItem = item
                End If
            Next

            ' PropertyIndex 0 means no stream qualifier, so the stored friendly name is the
            ' display text unchanged.
            If Me.selectedVariable.PropertyIndex = 0 Then
                Me.listVariable.SelectedItem = Me.FindVariablePair(Me.selectedVariable.PropertyFriendlyName)
            ElseIf Me.selectedVariable.PropertyIndex = 1 Then
                ' The suffix is cut at the first "(": "Flow(UpStream)" gives IndexOf 4 and leaves
                ' "Flow". A name with no "(" would make Substring throw.
                Dim index As Integer = Me.selectedVariable.PropertyFriendlyName.IndexOf("(")
                Dim propertyFriendlyName As String = Me.selectedVariable.PropertyFriendlyName.Substring(0, index)

                Me.listVariable.SelectedItem = Me.FindVariablePair(propertyFriendlyName)
                ' Set after the variable, because selecting the variable runs
                ' listVariable_SelectionChanged, which unselects listStream and resets its
                ' enablement from the XML.
                Me.listStream.SelectedItem = "UpStream"
                Me.listStream.IsEnabled = True
            ElseIf Me.selectedVariable.PropertyIndex = 2 Then
                Dim index As Integer = Me.selectedVariable.PropertyFriendlyName.IndexOf("(")
                Dim propertyFriendlyName As String = Me.selectedVariable.PropertyFriendlyName.Substring(0, index)

                Me.listVariable.SelectedItem = Me.FindVariablePair(propertyFriendlyName)
                Me.listStream.SelectedItem = "DownStream"
                Me.listStream.IsEnabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Linear search by display text. Nothing is returned when no entry matches, which leaves
    ''' listVariable with no selection.
    ''' </summary>
    Private Function FindVariablePair(ByVal text As String) As TextValuePair
        For Each pair As TextValuePair In Me.listVariable.Items
            If pair.Text = text Then
                Return pair
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Handles the ExecutedOK event of the command.
    ''' </summary>
    ''' <param name="sender"><see cref="T:System.Object"/> that is the source of the event.</param>
    ''' <param name="e"><see cref="T:System.Windows.Input.ExecutedRoutedEventArgs"/> that contains the event data.</param>
    Private Sub ExecutedOKCommand(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' Saving happens before publishing so subscribers see the updated lists; the Boolean
        ' result is ignored.
        Me.SaveVariable()

        Me.MainWindow.EventAggregator.GetEvent(Of UpdateDataLoggerUIEvent)().Publish(New EventArgs)
    End Sub

    ''' <summary>
    ''' Handles the CanExecuteOK event of the command.
    ''' </summary>
    ''' <param name="sender"><see cref="T:System.Object"/> that is the source of the event.</param>
    ''' <param name="e"><see cref="T:System.Windows.Input.CanExecuteRoutedEventArgs"/> that contains the event data.</param>
    Private Sub CanExecuteOKCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Requires exactly one type, at least one object and exactly one variable. Each enabled
        ' qualifier list must then have exactly one selection.
        If (Me.listType.SelectedItems.Count = 1 AndAlso Me.listObjects.SelectedItems.Count > 0 AndAlso Me.listVariable.SelectedItems.Count = 1) Then
            ' Only the six enablement combinations listed here are handled. Any other combination,
            ' such as stream and component enabled without phase, leaves CanExecute at its default
            ' False.
            If (Me.listStream.IsEnabled = False And Me.listVarSpe.IsEnabled = False And Me.listMoreSpe.IsEnabled = False) Then
                e.CanExecute = True
            ElseIf (Me.listStream.IsEnabled = True And Me.listVarSpe.IsEnabled = False And Me.listMoreSpe.IsEnabled = False) Then
                If (Me.listStream.SelectedItems.Count = 1) Then
                    e.CanExecute = True
                End If
            ElseIf (Me.listStream.IsEnabled = False And Me.listVarSpe.IsEnabled = True And Me.listMoreSpe.IsEnabled = False) Then
                If (Me.listVarSpe.SelectedItems.Count = 1) Then
                    e.CanExecute = True
                End If
            ElseIf (Me.listStream.IsEnabled = False And Me.listVarSpe.IsEnabled = False And Me.listMoreSpe.IsEnabled = True) Then
                If (Me.listMoreSpe.SelectedItems.Count = 1) Then
                    e.CanExecute = True
                End If
            ElseIf (Me.listStream.IsEnabled = True And Me.listVarSpe.IsEnabled = True And Me.listMoreSpe.IsEnabled = False) Then
                If (Me.listStream.SelectedItems.Count = 1 And Me.listVarSpe.SelectedItems.Count = 1) Then
                    e.CanExecute = True
                End If
            ElseIf (Me.listStream.IsEnabled = True And Me.listVarSpe.IsEnabled = True And Me.listMoreSpe.IsEnabled = True) Then
                If (Me.listStream.SelectedItems.Count = 1 And Me.listVarSpe.SelectedItems.Count = 1 And Me.listMoreSpe.SelectedItems.Count = 1) Then
                    e.CanExecute = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the ExecutedDelete event of the command.
    ''' </summary>
    ''' <param name="sender"><see cref="T:System.Object"/> that is the source of the event.</param>
    ''' <param name="e"><see cref="T:System.Windows.Input.ExecutedRoutedEventArgs"/> that contains the event data.</param>
    Private Sub ExecutedDeleteCommand(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' With exactly one selected record, that record is removed. With no selected records, the
        ' active data item is removed instead; this covers clicks that only select a cell. Other
        ' counts remove nothing, but the event is still published.
        If (Me.xamDataGrid1.SelectedItems.Records.Count = 1) Then
            For Each record As DataRecord In Me.xamDataGrid1.SelectedItems.Records
                Dim deletedVariable As Variable = CType(record.DataItem, Variable)
                Me.DataLogger.VariablesList.Remove(deletedVariable)

                Dim history As VariableHistory = New VariableHistory
                history.VariableReference = deletedVariable
                ' Removal works by equality against a newly built VariableHistory that references
                ' the deleted variable.
                Me.DataLogger.VariableHistoryList.Remove(history)
            Next
        ElseIf (Me.xamDataGrid1.SelectedItems.Records.Count = 0) Then
            If Me.xamDataGrid1.ActiveDataItem IsNot Nothing Then
                Dim deletedVariable As Variable = CType(Me.xamDataGrid1.ActiveDataItem, Variable)
                Me.DataLogger.VariablesList.Remove(deletedVariable)

                Dim history As VariableHistory = New VariableHistory
                history.VariableReference = deletedVariable
                Me.DataLogger.VariableHistoryList.Remove(history)
            End If
        End If

        Me.MainWindow.EventAggregator.GetEvent(Of DeleteDataLoggerVariablesEvent)().Publish(New EventArgs)
    End Sub

    ''' <summary>
    ''' Handles the CanExecuteDelete event of the command.
    ''' </summary>
    ''' <param name="sender"><see cref="T:System.Object"/> that is the source of the event.</param>
    ''' <param name="e"><see cref="T:System.Windows.Input.CanExecuteRoutedEventArgs"/> that contains the event data.</param>
    Private Sub CanExecuteDeleteCommand(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Follows the same branches as ExecutedDeleteCommand, so the command is enabled exactly
        ' when that handler would remove something.
        If (Me.xamDataGrid1.SelectedItems.Records.Count = 1) Then
            e.CanExecute = True
        ElseIf (Me.xamDataGrid1.SelectedItems.Records.Count = 0) Then
            If Me.xamDataGrid1.ActiveDataItem IsNot Nothing Then
                e.CanExecute = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the SelectionChanged event of the listType control.
    ''' </summary>
    ''' <param name="sender">Source of the event.</param>
    ''' <param name="e">The <see cref="System.Windows.Controls.SelectionChangedEventArgs"/> instance containing the event data.</param>
    Private Sub listType_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        'Initialise
        Me.listObjects.UnselectAll()
        ' Clearing the later choices stops stale stream or phase selections from a previous type
        ' from being combined with the new one.
        Me.listStream.UnselectAll()
        Me.listVarSpe.UnselectAll()

        Me.listStream.IsEnabled = False
        Me.listVarSpe.IsEnabled = False

        ' The variable list is emptied until an object is chosen, because its contents depend on
        ' the object's type.
        Me.listVariable.ItemsSource = Nothing

        'UnIts
        Dim listUnit As List(Of Variable) = New List(Of Variable)

        ' Each unit operation whose exact runtime type equals the selected type becomes a Variable
        ' that carries only ObjectName and ObjectType. These serve purely as list items.
        For Each obj As UnitOperationBase In FlarenetFramework.FlarenetApplication.Instance.GetUnitOps()
            If (obj.GetType().Equals(Me.listType.SelectedItem)) Then
                Dim unitVariable As Variable = New Variable

                unitVariable.ObjectName = obj.Name
                unitVariable.ObjectType = CType(Me.listType.SelectedItem, Type)

                listUnit.Add(unitVariable)
            End If
        Next

        Me.listObjects.ItemsSource = listUnit
        Me.listObjects.DisplayMemberPath = "ObjectName"

    End Sub

    ''' <summary>
    ''' Gets the type of the unit.
    ''' </summary>
    ''' <param name="objectType">Type of the object.</param>
    ''' <param name="propertyName">Name of the property.</param>
    ''' <returns></returns>
    Private Function GetUnitType(ByVal objectType As String, ByVal propertyName As String) As String
        ' Uses the same lookup as listObjects_SelectionChanged, but matches by raw property text
        ' rather than by XMLPropertyIndex. It returns String.Empty when no flagged property
        ' matches.
        Dim unitType As String = String.Empty
        Dim nodeName As String = Nothing

        ' ReliefValve and ControlValve share the SourceData node. Any other type leaves nodeName
        ' Nothing, so no class node matches.
        If objectType = "Pipe" Then
            nodeName = "ResultOfPipe"
        ElseIf objectType = "FlareTip" Then
            nodeName = "ResultOfFlareTip"
        ElseIf (objectType = "ReliefValve") Or (objectType = "ControlValve") Then
            nodeName = "SourceData"
        End If

        ' Only the first class node with a matching Name is searched. Within it, the first
        ' Property whose text matches and whose Flag is "True" supplies UnitType.
        Dim listclass As XmlNodeList = Me.xmlDoc.SelectSingleNode("Root").ChildNodes
        For Each nodeClass As XmlElement In listclass
            If (nodeClass.GetAttribute("Name") = nodeName) Then
                Dim nodeProperty As XmlNodeList = nodeClass.SelectNodes("Property")
                For Each [property] As XmlElement In nodeProperty
                    If ([property].InnerText = propertyName AndAlso [property].GetAttribute("Flag") = "True") Then
                        unitType = [property].GetAttribute("UnitType").ToString()
                        Exit For
                    End If
                Next
                Exit For
            End If
        Next

        Return unitType
    End Function

    ''' <summary>
    ''' Handles the SelectionChanged event of the listObjects control.
    ''' </summary>
    ''' <param name="sender">Source of the event.</param>
    ''' <param name="e">The <see cref="System.Windows.Controls.SelectionChangedEventArgs"/> instance containing the event data.</param>
    Private Sub listObjects_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' The null check is needed because UnselectAll in listType_SelectionChanged raises this
        ' handler with no selection.
        If Me.listObjects.SelectedItem IsNot Nothing Then
            'Variables
            Me.listVar = New List(Of String)
            Me.listVarFriendlyName = New List(Of TextValuePair)

            Dim selectedType As Type = CType(Me.listObjects.SelectedItem, Variable).ObjectType
            Dim nodeName As String = Nothing

            If selectedType.Name = "Pipe" Then
                nodeName = "ResultOfPipe"
            ElseIf selectedType.Name = "FlareTip" Then
                nodeName = "ResultOfFlareTip"
            ElseIf (selectedType.Name = "ReliefValve") Or (selectedType.Name = "ControlValve") Then
                nodeName = "SourceData"
            End If

            Dim listclass As XmlNodeList = Me.xmlDoc.SelectSingleNode("Root").ChildNodes
            For Each nodeClass As XmlElement In listclass
                If nodeClass.GetAttribute("Name") = nodeName Then
                    Dim nodeProperty As XmlNodeList = nodeClass.SelectNodes("Property")
                    For Each [property] As XmlElement In nodeProperty
                        ' Only properties flagged "True" are offered; unflagged ones are skipped
                        ' in both lists.
                        If [property].GetAttribute("Flag") = "True" Then

                            Me.listVar.Add([property].InnerText)

                            Dim varName As String = [property].InnerText.Trim()

                            ' The resource key is "Property_" plus the trimmed name plus a suffix
                            ' chosen from PropertyClass, compared case-insensitively. "PresTotal"
                            ' becomes "Property_PresTotalCalc", and a property "X" with class
                            ' "ResObj.Phase." becomes "Property_XPhase". An unmatched class adds
                            ' no suffix.
                            If String.Compare(varName, "PresTotal", True) = 0 Then
                                varName &= "Calc"
                            Else
                                If String.Compare([property].GetAttribute("PropertyClass").ToString(), "ResObj.Phase.", True) = 0 Then
                                    varName &= "Phase"
                                ElseIf String.Compare([property].GetAttribute("PropertyClass").ToString(), "ResObj.Phase.Composition.", True) = 0 Then
                                    varName &= "PhaseComposition"
                                ElseIf String.Compare([property].GetAttribute("PropertyClass").ToString(), "SrcData.Composition.", True) = 0 Then
                                    varName &= "Composition"
                                ElseIf String.Compare([property].GetAttribute("PropertyClass").ToString(), "DynamicBoundary.", True) = 0 Then
                                    varName &= "DynamicBoundary"
                                ElseIf String.Compare([property].GetAttribute("PropertyClass").ToString(), "DynamicBoundary.CurrentComposition.", True) = 0 Then
                                    varName &= "DynCom"
                                End If
                            End If

                            ' The XMLPropertyIndex string stored as Value is what later handlers
                            ' use to find this same Property node again.
                            Me.listVarFriendlyName.Add(New TextValuePair(ResourceHelper.GetString("Property_" + varName), [property].GetAttribute("XMLPropertyIndex")))
                        End If
                    Next
                End If
            Next

            Me.listVariable.ItemsSource = Me.listVarFriendlyName
            Me.listVariable.DisplayMemberPath = "Text"
            Me.listVariable.SelectedValuePath = "Value"

        End If
    End Sub

    ''' <summary>
    ''' Handles the SelectionChanged event of the listVariable control.
    ''' </summary>
    ''' <param name="sender">Source of the event.</param>
    ''' <param name="e">The <see cref="System.Windows.Controls.SelectionChangedEventArgs"/> instance containing the event data.</param>
    Private Sub listVariable_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        ' SelectedItem is Nothing when the list is cleared or reset, so nothing is changed then.
        If Me.listVariable.SelectedItem IsNot Nothing Then
            Dim selectedPair As TextValuePair = CType(Me.listVariable.SelectedItem, TextValuePair)

            ' Finds the position in the parallel list; listVar at the same index gives the raw
            ' property name.
            Dim index As Integer = Me.listVarFriendlyName.IndexOf(selectedPair)
            Dim varName As String = Me.listVar.Item(index)

            Dim indexPropertyXML As String = selectedPair.Value

            Dim hasStream As Boolean = False
            Dim hasVarSpe As Boolean = False
            Dim hasMorSpe As Boolean = False

            Dim selectedType As Type = CType(Me.listObjects.SelectedItem, Variable).ObjectType
            Dim nodeName As String = Nothing

            If selectedType.Name = "Pipe" Then
                nodeName = "ResultOfPipe"
            ElseIf selectedType.Name = "FlareTip" Then
                nodeName = "ResultOfFlareTip"
            ElseIf (selectedType.Name = "ReliefValve") Or (selectedType.Name = "ControlValve") Then
                nodeName = "SourceData"
            End If

            Dim listclass As XmlNodeList = Me.xmlDoc.SelectSingleNode("Root").ChildNodes

            For Each nodeClass As XmlElement In listclass
                If nodeClass.GetAttribute("Name") = nodeName Then
                    Dim nodeProperty As XmlNodeList = nodeClass.SelectNodes("Property")
                    For Each propertie As XmlElement In nodeProperty
                        ' If several nodes share the index, the last one wins. The attribute text
                        ' reaches the Boolean locals through VB's implicit conversion, so it must
                        ' be text that the conversion accepts, such as True or False.
                        If propertie.GetAttribute("XMLPropertyIndex") = indexPropertyXML Then
                            hasStream = propertie.GetAttribute("HasStreamInfo")
                            hasVarSpe = propertie.GetAttribute("HasVarSpeInfo")
                            hasMorSpe = propertie.GetAttribute("HasMorSpeInfo")
                        End If
                    Next
                End If
            Next

            ' Selections are cleared before enablement changes, so a qualifier picked for the
            ' previous variable cannot be saved with this one.
            Me.listStream.UnselectAll()
            Me.listVarSpe.UnselectAll()
            Me.listMoreSpe.UnselectAll()

            Me.listStream.IsEnabled = hasStream
            Me.listVarSpe.IsEnabled = hasVarSpe
            Me.listMoreSpe.IsEnabled = hasMorSpe

        End If
    End Sub

    ''' <summary>
    ''' Handles the FieldLayoutInitialized event of the xamDataGrid control.
    ''' </summary>
    ''' <param name="sender">Source of the event.</param>
    ''' <param name="e">The <see cref="Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs"/> instance containing the event data.</param>
    Private Sub xamDataGrid_FieldLayoutInitialized(ByVal sender As Object, ByVal e As Infragistics.Windows.DataPresenter.Events.FieldLayoutInitializedEventArgs)
        ' Runs when the grid creates a field layout for its data, so the settings apply before the
        ' rows are shown.
        Dim grid As XamDataGrid = CType(sender, XamDataGrid)
        CustomizeGrid(grid, e.FieldLayout)
    End Sub

    ''' <summary>
    ''' Customize the grid.
    ''' </summary>
    ''' <param name="grid"></param>
    ''' <param name="fieldLayout"></param>
    Private Sub CustomizeGrid(ByVal grid As XamDataGrid, ByVal fieldLayout As Infragistics.Windows.DataPresenter.FieldLayout)

        ' We can use these settings to stylize our header, you can play
        ' with some of the settings you see there to change the display.
        fieldLayout.FieldSettings.LabelHeight = 30
        grid.FieldSettings.LabelTextAlignment = Windows.TextAlignment.Center

        'Change cell clickaction
        fieldLayout.FieldSettings.CellClickAction = CellClickAction.SelectCell

        grid.FieldLayoutSettings.AutoFitMode = AutoFitMode.ExtendLastField

        ' The grid is read-only; variables change only through the OK and Delete commands.
        grid.FieldSettings.AllowEdit = False
        ' Pins the first column to the left edge, and FixedFieldUIType None hides the header
        ' control that would unpin it.
        fieldLayout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge
        grid.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None

    End Sub

    ''' <summary>
    ''' Save new variable
    ''' </summary>
    ''' <returns></returns>
    Public Function SaveVariable() As Boolean
        ' Every selected object is paired with every selected variable; three selected pipes and
        ' one variable give three candidates. The same qualifiers apply to every candidate.
        Me.selectedVariableList = New List(Of Variable)
        Dim OK As Boolean

        ' When FlagAdd is False, OK keeps its default False and no list is touched.
        If (FlagAdd = True) Then

            'save selectedVariable list
            For Each selectedObject As Variable In Me.listObjects.SelectedItems
                For Each variablePair As TextValuePair In Me.listVariable.SelectedItems
                    Dim objName As String = selectedObject.ObjectName
                    Dim objType As Type = selectedObject.ObjectType
                    Dim propClass As String = Nothing
                    'get proerty name des list déroulante Variable
                    Dim indexPropertyFriendlyName = Me.listVarFriendlyName.IndexOf(variablePair)

                    ' Relies on listVarFriendlyName and listVar being aligned, as
                    ' listObjects_SelectionChanged builds them.
                    Dim propertyName As String = Me.listVar.Item(indexPropertyFriendlyName)
                    Dim indexPropertyXML As String = variablePair.Value

                    Dim nodeName As String = Nothing
                    If objType.Name = "Pipe" Then
                        nodeName = "ResultOfPipe"
                    ElseIf objType.Name = "FlareTip" Then
                        nodeName = "ResultOfFlareTip"
                    ElseIf (objType.Name = "ReliefValve") Or (objType.Name = "ControlValve") Then
                        nodeName = "SourceData"
                    End If

                    Dim listclass As XmlNodeList = Me.xmlDoc.SelectSingleNode("Root").ChildNodes
                    For Each nodeClass As XmlElement In listclass
                        If nodeClass.GetAttribute("Name") = nodeName Then
                            Dim nodeProperty As XmlNodeList = nodeClass.SelectNodes("Property")
                            For Each propertie As XmlElement In nodeProperty
                                ' The XMLPropertyIndex stored in the pair locates the node; if
                                ' several nodes match, the last one sets propClass.
                                If propertie.GetAttribute("XMLPropertyIndex") = indexPropertyXML Then
                                    propClass = propertie.GetAttribute("PropertyClass")
                                End If
                            Next
                        End If
                    Next

                    Dim propertyFriendlyName As String
                    ' Qualifiers are appended in stream, phase, component order: "Flow" with
                    ' UpStream and Vapour becomes "Flow(UpStream)(Vapour)". OnContentRendered
                    ' later cuts at the first "(" to recover "Flow".
                    If (Me.listStream.SelectedItems.Count > 0) Then
                        propertyFriendlyName = variablePair.Text + "(" + Me.listStream.SelectedItem + ")"
                    Else
                        propertyFriendlyName = variablePair.Text
                    End If

                    If (Me.listVarSpe.SelectedItems.Count > 0) Then
                        propertyFriendlyName += "(" + CType(Me.listVarSpe.SelectedItem, TextValuePair).Text + ")"
                    End If

                    If (Me.listMoreSpe.SelectedItems.Count > 0) Then
                        propertyFriendlyName += "(" + CType(Me.listMoreSpe.SelectedItem, TextValuePair).Text + ")"
                    End If

                    Dim VariableTemp As Variable = New Variable(objName, objType, propertyName, propertyFriendlyName)
                    VariableTemp.PropertyClass = propClass

                    'Set the unit type of variable.
                    Dim unitType As String = GetUnitType(objType.Name, propertyName)
                    ' Enum.Parse converts the UnitType attribute text to an en_UnitEnum member by
                    ' name. It throws if the text names no member.
                    VariableTemp.UnitType = CType([Enum].Parse(GetType(Common.en_UnitEnum), unitType), Common.en_UnitEnum)


                    ' Without a stream selection, PropertyIndex keeps the value the Variable
                    ' constructor gave it.
                    If (Me.listStream.SelectedItems.Count > 0) Then
                        If (Me.listStream.SelectedItem = "UpStream") Then
                            VariableTemp.PropertyIndex = 1
                        Else
                            VariableTemp.PropertyIndex = 2
                        End If
                    End If

                    If (Me.listVarSpe.SelectedItems.Count > 0) Then
                        VariableTemp.PhaseIndex = CType(Me.listVarSpe.SelectedValue, Integer)
                    End If

                    If (Me.listMoreSpe.SelectedItems.Count > 0) Then
                        VariableTemp.ComponentIndex = CType(Me.listMoreSpe.SelectedValue, Integer)
                    End If

                    ' Contains relies on Variable equality. Each duplicate gets its own message
                    ' and is left out; the others are still saved.
                    If DataLogger.VariablesList.Contains(VariableTemp) Then

                        MessageBox.Show(FnetResources.Resources.Variable_AlreadyExists + " : " + VariableTemp.ObjectName + " - " + VariableTemp.PropertyFriendlyName)

                    Else
                        Me.selectedVariableList.Add(VariableTemp)

                    End If
                Next
            Next
            ' Variables are added only after every candidate has been checked against the existing
            ' list.
            For Each VariableTemp As Variable In Me.selectedVariableList
                'add objects to VariablesList 
                Me.DataLogger.VariablesList.Add(VariableTemp)

                'add VariableHistory to VariableHistoryList of DataLogger
                Dim history As New VariableHistory
                ' The new history gets one -32767 entry per existing time point, so its length
                ' matches TimeArray; with three time points it starts with three entries.
                If (Me.DataLogger.TimeArray.Count > 0) Then
                    For i As Integer = 0 To Me.DataLogger.TimeArray.Count - 1
                        history.Histrory.Add(-32767)
                    Next
                End If
                history.VariableReference = VariableTemp
                Me.DataLogger.VariableHistoryList.Add(history)
            Next
            OK = True


        End If

        Return OK
    End Function

End Class
