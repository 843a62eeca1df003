''' <summary>
''' Writes a printable table to a text file: the file header, the column titles and units, and the rows.
''' </summary>
Public Interface ITextPrinter
    Sub WriteFileHeader(ByVal writer As System.IO.StreamWriter, ByVal table As DataTable)
    Sub WriteTableColumn(ByVal writer As System.IO.StreamWriter, ByVal table As DataTable)
    Sub WriteTableContent(ByVal writer As System.IO.StreamWriter, ByVal table As DataTable)
End Interface
