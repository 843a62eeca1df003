''' <summary>
''' Module containing helpers for the DataTable class
''' </summary>
Public Module DataTableExtensions

    ''' <summary>
    ''' Create a deep clone of a datatable, copying the schema and all its data
    ''' and Not just the schema.
    ''' </summary>
    ''' <returns>The clone of originalTable</returns>
    <System.Runtime.CompilerServices.Extension()>
    Public Function DeepClone(originalTable As DataTable) As DataTable
        Dim cloneTable As DataTable = originalTable.Clone()
        For Each row As DataRow In originalTable.Rows
            ' ImportRow keeps each row's state and original values.
            cloneTable.ImportRow(row)
        Next
        ' Rows imported as Deleted are removed here; all others become Unchanged.
        cloneTable.AcceptChanges()
        Return cloneTable
    End Function

End Module
