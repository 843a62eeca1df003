' STUB: stand-in for the setting enumerations of the WPF data grid.
Namespace Infragistics.Windows.DataPresenter

    Public Enum CellClickAction
        EnterEditModeIfAllowed
        SelectCell
    End Enum

    <Flags>
    Public Enum AllowClipboardOperations
        Cut = 1
        Paste = 2
        All = Cut Or Paste
    End Enum

    ''' <summary>Always: every column shares the width; ExtendLastField: the last column takes what is left.</summary>
    Public Enum AutoFitMode
        Always
        ExtendLastField
    End Enum

    Public Enum FixedFieldLocation
        FixedToNearEdge
        FixedToNearSide = FixedToNearEdge
    End Enum

    Public Enum FixedFieldUIType
        None
    End Enum

    Public Enum UpdateMode
        OnCellChangeOrLostFocus
    End Enum

    Public Enum RecordLoadMode
        PreloadRecords
    End Enum

    Public Enum DataSourceResetBehavior
        DiscardExistingRecords
    End Enum

    Public Enum RecordSelectorLocation
        [Default]
        None
    End Enum

    Public Enum FieldAutoSizeOptions
        All
    End Enum

    Public Enum FieldAutoSizeScope
        AllRecords
    End Enum

    Public Enum GroupByAreaLocation
        None
    End Enum

    Public Enum LabelLocation
        InCellLeft
        Left
    End Enum

    Public Enum AllowFieldMoving
        Yes
    End Enum

    Public Enum SummaryDisplayArea
        InGroupByRecords
    End Enum

    Public Enum SupportDataErrorInfo
        RecordsAndCells
    End Enum

    Public Enum AllowFieldFixing
        No
    End Enum

    Public Enum DeleteKeyAction
        DeleteRecord
    End Enum

    Public Enum FilterUIType
        FilterRow
    End Enum

    Public Enum CellContentAlignment
        Center
    End Enum

    Public Enum LayoutStyle
        Table
    End Enum

End Namespace
