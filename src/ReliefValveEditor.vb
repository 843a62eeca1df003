' Drives the relief valve editor form. On initialization it fills a component composition grid
' from the valve's source data, sets up the outlet connection boxes, and builds four
' nominal-diameter lists under keys 0 to 3. Grid edits are checked in EditModeEnding and passed to
' UpdateComposition in RecordUpdated. m_totalFractions is then rebuilt from the grid, so txtTotal
' always shows the current sum. The composition basis decides whether the fractions or the
' molecular weight can be edited, through EnableControls and EnableMolWt, which rely on
' hasComponents set in InitialComposition. Two summary grids show overall and upstream/downstream
' values by property name, or the same rows with blank values once cleared.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DataServices
Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.DataPresenter.Events
Imports Infragistics.Windows.Editors

Partial Public Class ReliefValveEditor
    Inherits FormEditorBase
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Pipe class sizes with non-null values, ordered by nominal with NominalComparer; assigned at
    ''' the end of LoadDiametersInfo.
    ''' </summary>
    Private _PipeSizeInfos As IEnumerable(Of PipeSizeInfo)
    ''' <summary>
    ''' Every non-null case pipe size; as a LINQ Where query it is re-evaluated each time it is
    ''' enumerated.
    ''' </summary>
    Private _AllPipeSizes As IEnumerable(Of PipeSizeInfo)
    ''' <summary>
    ''' Cell presenter style for the fraction column while fractions are user-specified, that is,
    ''' when the basis is not MolWt.
    ''' </summary>
    Private styleSpe As Style
    ''' <summary>
    ''' Cell presenter style for the fraction column while the basis is MolWt.
    ''' </summary>
    Private styleCal As Style

    Friend WithEvents FlarenetEditBoxOutlet As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxOutletAt As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxBasis As FlarenetEditBox
    Friend WithEvents FlarenetEditBoxMolWt As FlarenetEditBox
    Friend WithEvents UltraGridComposition As XamDataGrid
    Friend WithEvents txtTotal As XamTextEditor
    Friend WithEvents UltraButtonNormalise As Button
    Friend WithEvents UltraGridOverallSummary As XamDataGrid
    Friend WithEvents UltraGridEndSummary As XamDataGrid

#Region "Base Class Overrides"
    Protected Overrides Sub InitializeControls()
        ' Both formats must be read before InitialComposition, which formats every fraction and
        ' the total with formatFraction.
        formatFraction = XmlUtility.GetFormat("Composition", "Fraction")
        formatMolWt = XmlUtility.GetFormat("Composition", "MolWt")
        InitialComposition()
        ' Only the outlet and outlet-at boxes are bound as connection combo boxes; the other four
        ' slots are passed Nothing.
        InitialFlarenetEditBoxAsConnectionComboBox(Me.FlarenetEditBoxOutlet, Me.FlarenetEditBoxOutletAt, _
                                                   Nothing, Nothing, Nothing, Nothing)
        MyBase.InitializeControls()
        Me.LoadDiametersInfo()
    End Sub
#End Region

    Private Sub LoadDiametersInfo()

        ' Table 0 supplies carbon steel nominals and table 1 supplies SS304 nominals; column 0 of
        ' each row holds the nominal string.
        Dim nominalData As DataSet = PipeDataService.GetNominalInfoFromNominalDataset()

        _AllPipeSizes = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.Where(Function(p) p IsNot Nothing)
        Dim classSizeInfos = From p In FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList Where p.Value IsNot Nothing _
            Select p.Value
        Dim sortedSizeInfos = classSizeInfos.OrderBy(Function(p) p.Nominal, New NominalComparer())

        ' The list is sorted with NominalComparer and then "-" is inserted at index 0, so "-"
        ' always comes ahead of every sorted nominal.
        Dim carbonSteelList As List(Of String) = (From p As DataRow In nominalData.Tables(0).Rows Select p(0)).Cast(Of String).OrderBy(Function(p) p, New NominalComparer()).ToList
        carbonSteelList.Insert(0, "-")
        ' Keys 0 to 3 are the values that GetDiameterSourcesID returns, so the two methods must
        ' agree on this numbering.
        _NorminalDiameterDict.Add(0, carbonSteelList)

        Dim SS304List As List(Of String) = (From p As DataRow In nominalData.Tables(1).Rows Select p(0)).Cast(Of String).OrderBy(Function(p) p, New NominalComparer()).ToList
        SS304List.Insert(0, "-")
        _NorminalDiameterDict.Add(1, SS304List)

        ' Keys 2 and 3 hold deferred LINQ queries rather than lists, so they follow later changes
        ' to the pipe class list and have no "-" entry.
        _NorminalDiameterDict.Add(2, From p In sortedSizeInfos Where p.Material = en_Material.CarbonSteel Select p.Nominal)
        _NorminalDiameterDict.Add(3, From p In sortedSizeInfos Where p.Material = en_Material.SS304 Select p.Nominal)
        _PipeSizeInfos = sortedSizeInfos
    End Sub

    ''' <summary>
    ''' Maps a diameter source to its key: pipe class gives 2 for CarbonSteel and 3 for SS304,
    ''' otherwise 0 and 1. For example (False, SS304) gives 1. Any other material assigns nothing,
    ''' so the result is the Integer default 0.
    ''' </summary>
    Private Function GetDiameterSourcesID(usePipeClass As Boolean, material As en_Material) As Integer
        If usePipeClass Then
            If material = en_Material.CarbonSteel Then
                GetDiameterSourcesID = 2
            ElseIf material = en_Material.SS304 Then
                GetDiameterSourcesID = 3
            End If
        Else
            If material = en_Material.CarbonSteel Then
                GetDiameterSourcesID = 0
            ElseIf material = en_Material.SS304 Then
                GetDiameterSourcesID = 1
            End If
        End If
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name must match the bound property exactly for listeners to refresh it.
    ''' </summary>
    Private Sub NotifyPropertychanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

#Region "Composition"

    Private Sub InitialComposition()
        Dim compositionTable As New DataTable
        Dim pureComps As List(Of FlarenetFramework.Component) = FlarenetApplication.Instance.GetComponents
        Dim source As SourceData = DirectCast(m_UnitOperationObject, ReliefValve).SrcData
        ' hasComponents feeds EnableMolWt; with zero components the molecular weight box stays
        ' read-only whatever the basis.
        hasComponents = pureComps.Count > 0
        EnableMolWt(True)

        ' When SrcData is Nothing the grid stays unbound and m_totalFractions is left as it was.
        If source IsNot Nothing Then
            compositionTable.Columns.Add("Components", GetType(String))
            compositionTable.Columns.Add("Fraction", GetType(Double))
            m_totalFractions.Clear()
            ' Fraction(i) is read by the same index as the component list, so the composition must
            ' have at least one entry per component, in the same order.
            For i = 0 To pureComps.Count - 1
                Dim row As DataRow = compositionTable.NewRow

                row(0) = pureComps(i).Name
                ' The formatted string is converted into the Double column, so the grid holds the
                ' value rounded by formatFraction. m_totalFractions keeps the unrounded fraction,
                ' so the first total shown is the sum of unrounded values.
                row(1) = source.Composition.Fraction(i).ToString(formatFraction, CultureInfo.CurrentCulture.NumberFormat)
                compositionTable.Rows.Add(row)
                ' Keyed by component name, so component names are expected to be distinct.
                m_totalFractions.Add(pureComps(i).Name, source.Composition.Fraction(i))
            Next
            UltraGridComposition.DataSource = compositionTable.DefaultView
            txtTotal.Value = GetTotalFraction.ToString(formatFraction, CultureInfo.CurrentCulture.NumberFormat)

        End If
    End Sub
    ''' <summary>
    ''' Plain sum of the tracked fractions. For example 0.25 and 0.5 give 0.75; an empty collection
    ''' gives 0.0.
    ''' </summary>
    Private Function GetTotalFraction() As Double
        Dim result = 0.0
        For Each kv In m_totalFractions
            result += kv.Value
        Next
        Return result
    End Function
    ''' <summary>
    ''' Rebuilds the totals from every grid row rather than adjusting one entry, so the total
    ''' matches the grid after any edit or paste.
    ''' </summary>
    Private Sub UpdateTotalFraction()
        Dim inputGridTable As DataTable = (CType(UltraGridComposition.DataSource, DataView)).Table
        m_totalFractions.Clear()
        For i = 0 To inputGridTable.Rows.Count - 1
            Dim key As String = inputGridTable.Rows(i).Item(0).ToString
            Dim value As Double = 0.0
            ' A DBNull cell gives an empty string here, so a blank fraction counts as 0.
            If Not String.IsNullOrEmpty(inputGridTable.Rows(i).Item(1).ToString) Then
                value = Convert.ToDouble(inputGridTable.Rows(i).Item(1))
            End If

            m_totalFractions.Add(key, value)
        Next

        txtTotal.Value = GetTotalFraction.ToString(formatFraction, CultureInfo.CurrentCulture.NumberFormat)
    End Sub
    Private Sub UltraGridComposition_RecordUpdated(sender As Object, e As RecordUpdatedEventArgs) Handles UltraGridComposition.RecordUpdated
        ' UpdateComposition runs first; the total is recomputed from the grid afterwards.
        UpdateComposition()
        Call UpdateTotalFraction()
    End Sub
    Private Sub UltraGrid1_FieldLayoutInitialized(sender As Object, e As FieldLayoutInitializedEventArgs) Handles UltraGridComposition.FieldLayoutInitialized
        If UltraGridComposition.FieldLayouts.Count > 0 Then
            ' The component-name column is never editable; only the fraction column's editability
            ' depends on the basis.
            UltraGridComposition.FieldLayouts(0).Fields(0).Settings.AllowEdit = False
        End If

        ' On a MolWt basis the fractions are treated as calculated and read-only, and the
        ' molecular weight becomes the editable value.
        If DirectCast(m_UnitOperationObject, ReliefValve).SrcData.Composition.Basis.Value = en_Basis.MolWt Then
            Me.EnableControls(False)
        Else
            Me.EnableControls(True)
        End If

        UltraGridComposition.FieldLayouts(0).FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed
        UltraGridComposition.FieldLayouts(0).Fields(0).DisallowModificationViaClipboard = True
        UltraGridComposition.FieldLayouts(0).Fields(1).Settings.EditorStyle = CType(UltraGridComposition.TryFindResource("compositionStyle"), Style)

        CustomizeGrid(UltraGridComposition)

        ' This runs after EnableControls and CustomizeGrid, so the style chosen here from
        ' FlarenetEditBoxBasis replaces the one EnableControls set from the SrcData basis.
        If FlarenetEditBoxBasis.Value = en_Basis.MolWt Then
            UltraGridComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = styleCal
        Else
            UltraGridComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = styleSpe
        End If

    End Sub
    ''' <summary>
    ''' True means the fractions are specified and editable while the molecular weight is
    ''' calculated; False is the reverse, and also disables the normalise button.
    ''' </summary>
    Private Sub EnableControls(ByVal status As Boolean)

        ' Clipboard operations are allowed on every call; whether a paste can change fractions is
        ' still governed by the fraction column's AllowEdit.
        UltraGridComposition.FieldLayoutSettings.AllowClipboardOperations = Infragistics.Windows.DataPresenter.AllowClipboardOperations.All
        UltraGridComposition.FieldLayouts(0).Fields(1).Settings.AllowEdit = status

        If status Then
            UltraGridComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = styleSpe
            FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.ReadOnlyCalculatedValue

        Else
            UltraGridComposition.FieldLayouts(0).Fields(1).Settings.CellValuePresenterStyle = styleCal
            FlarenetEditBoxMolWt.ValueStatus = EditBoxValueStatus.SpecifiedValue
        End If
        ' EnableMolWt(True) makes the molecular weight read-only; False makes it editable only
        ' when components exist.
        EnableMolWt(status)
        UltraButtonNormalise.IsEnabled = status
    End Sub
    Private Sub EnableMolWt(status As Boolean)
        ' With no components the box is read-only for either status.
        If Not hasComponents Then
            FlarenetEditBoxMolWt.IsReadOnly = True
        Else
            FlarenetEditBoxMolWt.IsReadOnly = status
        End If
    End Sub
    Private Sub UltraGridComposition_EditModeEnding(ByVal sender As Object, ByVal e As EditModeEndingEventArgs) Handles UltraGridComposition.EditModeEnding
        ' Under a culture whose decimal separator is a comma, "0.25" becomes "0,25", so it parses
        ' as a quarter in the checks below.
        If CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator.Equals(",") AndAlso e.Editor.Text.Contains(".") Then
            e.Editor.Text = e.Editor.Text.Replace(".", ",")
        End If

        ' Non-numeric and negative entries are rejected; zero and any positive value are accepted.
        If Not IsNumeric(e.Editor.Value) Then
            e.AcceptChanges = False
        ElseIf Double.Parse(CStr(e.Editor.Value), Globalization.NumberStyles.Any, CultureInfo.CurrentCulture) < 0 Then
            e.AcceptChanges = False
        Else
            e.AcceptChanges = True
            ' Only an accepted edit marks the composition property valid.
            Call MarkPropertyAsValid("Composition", True)
        End If
    End Sub
    Private Sub UltraGridComposition_InitializeRecord(ByVal sender As Object, ByVal e As InitializeRecordEventArgs) Handles UltraGridComposition.InitializeRecord
        Dim record As DataRecord = DirectCast(e.Record, DataRecord)

        If record IsNot Nothing Then
            ' Both cells get blue text, and the fraction cell is edited with a XamTextEditor.
            record.Cells(0).EditorStyle = Me.SetupTextColorStyle(Brushes.Blue)
            record.Cells(1).EditorType = GetType(XamTextEditor)
            record.Cells(1).EditorStyle = Me.SetupTextColorStyle(Brushes.Blue)
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Fills the overall grid with one Property/Value row per overall name, and the end grid with
    ''' upstream and downstream values side by side.
    ''' </summary>
    Private Sub InitialSummaryGrid()
        Dim currentObj As SourceData = DirectCast(m_UnitOperationObject, ReliefValve).SrcData
        Dim lst As New List(Of String)
        lst.Add("Property")
        lst.Add("Value")
        Dim DTOverallSummary As New DataTable

        For Each columnName As String In lst
            DTOverallSummary.Columns.Add(columnName, GetType(String))
        Next

        Dim DTEndSummary As New DataTable
        lst.Clear()
        lst.Add("Property")
        lst.Add("Upstream")
        lst.Add("Downstream")
        For Each columnName As String In lst
            DTEndSummary.Columns.Add(columnName, GetType(String))
        Next

        If currentObj IsNot Nothing Then
            Dim relatedProperty As Reflection.PropertyInfo
            Dim sourceType As Type = GetType(SourceData)


            Dim i As Integer
            For Each idx As String In Me.OverallPropertyDisplayNameList
                Dim Row As DataRow = DTOverallSummary.NewRow
                Row(0) = FlarenetEditBox.GetPropertyWithUnits(idx, currentObj)
                Row(1) = FlarenetEditBox.ProcessValue(currentObj.GetPropertyValue(idx, 0))

                DTOverallSummary.Rows.Add(Row)

            Next
            ' One end-summary row is added per downstream name, with its value in the Downstream
            ' column (index 2); the Upstream column stays empty until the next loop.
            For Each idx As String In Me.EndDownPropertyDisplayNameList
                Dim Row As DataRow = DTEndSummary.NewRow
                Row(0) = FlarenetEditBox.GetPropertyWithUnits(idx, currentObj)
                relatedProperty = sourceType.GetProperty(idx, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                Row(2) = FlarenetEditBox.ProcessValue(currentObj.GetPropertyValue(idx, 0))
                DTEndSummary.Rows.Add(Row)
            Next

            ' Upstream values are written by position into the rows created above, so row i pairs
            ' the i-th upstream and downstream names, and its Property label comes from the
            ' downstream name. The upstream list must not be longer than the downstream list, or
            ' Rows(i) is out of range.
            i = 0
            For Each idx As String In Me.EndUpPropertyDisplayNameList
                DTEndSummary.NewRow()
                relatedProperty = sourceType.GetProperty(idx, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                DTEndSummary.Rows(i)(1) = FlarenetEditBox.ProcessValue(currentObj.GetPropertyValue(idx, 0))
                i = i + 1

            Next

            Me.UltraGridOverallSummary.DataSource = DTOverallSummary.DefaultView
            CustomizeGrid(UltraGridOverallSummary)
            Me.UltraGridEndSummary.DataSource = DTEndSummary.DefaultView
            CustomizeGrid(UltraGridEndSummary)

        End If

    End Sub
    ''' <summary>
    ''' Builds the same grid shapes as InitialSummaryGrid, keeping the property labels but blanking
    ''' every value. summaryCleared is set first, so repeat calls do nothing until the flag is
    ''' reset.
    ''' </summary>
    Private Sub ClearSummaryGrid()
        If Not summaryCleared Then
            summaryCleared = True
            Dim currentObj As SourceData = DirectCast(m_UnitOperationObject, ReliefValve).SrcData
            Dim lst As New List(Of String)
            lst.Add("Property")
            lst.Add("Value")
            Dim DTOverallSummary As New DataTable

            For Each columnName As String In lst
                DTOverallSummary.Columns.Add(columnName, GetType(String))
            Next

            Dim DTEndSummary As New DataTable
            lst.Clear()
            lst.Add("Property")
            lst.Add("Upstream")
            lst.Add("Downstream")
            For Each columnName As String In lst
                DTEndSummary.Columns.Add(columnName, GetType(String))
            Next

            If currentObj IsNot Nothing Then
                Dim relatedProperty As Reflection.PropertyInfo
                Dim sourceType As Type = GetType(SourceData)


                Dim i As Integer
                For Each idx As String In Me.OverallPropertyDisplayNameList
                    Dim Row As DataRow = DTOverallSummary.NewRow
                    Row(0) = FlarenetEditBox.GetPropertyWithUnits(idx, currentObj)
                    Row(1) = ""

                    DTOverallSummary.Rows.Add(Row)

                Next
                For Each idx As String In Me.EndDownPropertyDisplayNameList
                    Dim Row As DataRow = DTEndSummary.NewRow
                    Row(0) = FlarenetEditBox.GetPropertyWithUnits(idx, currentObj)
                    Row(2) = ""
                    DTEndSummary.Rows.Add(Row)
                Next

                i = 0
                ' Same positional pairing as in InitialSummaryGrid: the i-th upstream entry blanks
                ' the Upstream cell of row i.
                For Each idx As String In Me.EndUpPropertyDisplayNameList
                    DTEndSummary.NewRow()
                    DTEndSummary.Rows(i)(1) = ""
                    i = i + 1

                Next

                Me.UltraGridOverallSummary.DataSource = DTOverallSummary.DefaultView
                CustomizeGrid(UltraGridOverallSummary)
                Me.UltraGridEndSummary.DataSource = DTEndSummary.DefaultView
                CustomizeGrid(UltraGridEndSummary)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns a new list on each call. Each name is passed as a property key to GetPropertyValue
    ''' and GetPropertyWithUnits, and the list order becomes the row order of the overall summary.
    ''' </summary>
    Private Function OverallPropertyDisplayNameList() As List(Of String)
        Return New List(Of String) From {"MassFlow", "RatedFlow", "MolarFlow", "MolWt", _
                    "StaticPresDropForSummary", "TotalPresDropForSummary", "StaticPresDrop", "NonRecoverablePresDrop"}

    End Function
    ''' <summary>
    ''' Four upstream property names, matched by position with the downstream rows of the end
    ''' summary.
    ''' </summary>
    Private Function EndUpPropertyDisplayNameList() As List(Of String)

        Return New List(Of String) From {"InletPressure", "InletPresTotalCalc", "Tempincalc", "InletVelocity"}

    End Function

End Class
