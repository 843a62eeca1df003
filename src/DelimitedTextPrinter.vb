' Exports a DataTable as quoted, delimiter-separated text. WriteFileHeader writes one quoted title
' line, one quoted version line, then label/value pairs joined by the delimiter given to the
' constructor. WriteTableColumn writes a right-aligned sheet name and three parallel heading rows:
' names, unit lines and unit types. WriteTableContent writes one line per data row. The header and
' sheet name both depend on the table name: text before the first underscore is the scenario, and
' text after it is the sheet.
Imports FnetResources
Public Class DelimitedTextPrinter
    Implements ITextPrinter

    ''' <summary>
    ''' Placed between cells but never after the last cell of a row; it is never quoted or escaped.
    ''' </summary>
    Private m_delimiter As String

    Public Sub New(ByVal delimiter As String)
        m_delimiter = delimiter
    End Sub
    ''' <summary>
    ''' the following is the file layout :
    '''     The product name that generates this file
    '''     the current application version
    '''     Printed By, Job Code, Project, Description, scenario name, Source File
    ''' </summary>
    Public Sub WriteFileHeader(ByVal writer As System.IO.StreamWriter, ByVal table As DataTable) Implements ITextPrinter.WriteFileHeader

        writer.WriteLine(AddQoute("Relief Header Designer"))
        writer.WriteLine(AddQoute(FnetResources.Resources.Print_Version & " : " & "38.0.0.380"))
        writer.WriteLine(AddQoute(FnetResources.Resources.Print_UserName) & m_delimiter & AddQoute(FlarenetFramework.FlarenetApplication.Instance.DocumentationDescriptions.UserName))
        writer.WriteLine(AddQoute(FnetResources.Resources.Print_JobCode) & m_delimiter & AddQoute(FlarenetFramework.FlarenetApplication.Instance.DocumentationDescriptions.JobCode))
        writer.WriteLine(AddQoute(FnetResources.Resources.Print_Project) & m_delimiter & AddQoute(FlarenetFramework.FlarenetApplication.Instance.DocumentationDescriptions.Project))
        ' Line breaks in the description become spaces so the value stays on a single line.
        writer.WriteLine(AddQoute(FnetResources.Resources.Print_Description) & m_delimiter & AddQoute(FlarenetFramework.FlarenetApplication.Instance.DocumentationDescriptions.Description.Replace(vbNewLine, " ")))
        ' A scenario line is written only when the table name contains an underscore. For
        ' "Case1_Summary", the scenario is "Case1".
        If (table.TableName.IndexOf("_") > -1) Then
            Dim scenarioName As String = table.TableName.Split("_")(0).Trim()
            writer.WriteLine(AddQoute(FnetResources.Resources.Print_Scenario) & m_delimiter & AddQoute(scenarioName))
        End If
        writer.WriteLine(AddQoute(FnetResources.Resources.Print_DataFile) & m_delimiter & AddQoute(FlarenetFramework.FlarenetApplication.Instance.CurrentCase.CaseFileName))


    End Sub
    ''' <summary>
    ''' the following is the file layout 
    '''     sheet name
    '''     column name
    '''     column unit
    ''' </summary>
    Public Sub WriteTableColumn(ByVal writer As System.IO.StreamWriter, ByVal table As DataTable) Implements ITextPrinter.WriteTableColumn

        Dim sheetName As String = String.Empty
        If (table.TableName.IndexOf("_") > -1) Then
            ' Takes only the second underscore-separated part, so "A_B_C" gives sheet "B". A name
            ' without an underscore is used whole.
            sheetName = table.TableName.Split("_")(1).Trim()
        Else
            sheetName = table.TableName
        End If
        ' Right-aligns the sheet name in a 203-character field. Names longer than 203 characters
        ' are written unpadded.
        writer.WriteLine(sheetName.PadLeft(203))
        writer.WriteLine()

        ' The three lists get exactly one entry per column in the same order, so index i refers to
        ' the same column in each heading row.
        Dim columnnames As New List(Of String)
        Dim unitlines As New List(Of String)
        Dim unittypes As New List(Of String)
        For Each column As DataColumn In table.Columns

            Dim columnText As String = FnetResources.ResourceHelper.GetString("Column_" + column.ColumnName)
            ' A lookup result that still begins with "Column_", or is empty, counts as having no
            ' resource text, so the raw column name is used.
            If columnText.StartsWith("Column_") Or String.IsNullOrEmpty(columnText) Then
                columnText = column.ColumnName
            End If

            ' Text containing a line break after its first character is split: the first part
            ' becomes the name and the second becomes the unit line. Text that starts with a break
            ' is kept whole.
            If columnText.IndexOf(vbNewLine) > 0 Then

                columnnames.Add(columnText.Split(vbNewLine)(0).Trim())
                unitlines.Add(columnText.Split(vbNewLine)(1).Trim())

            Else

                columnnames.Add(columnText.Trim())
                unitlines.Add(String.Empty)
            End If

            ' A column without a "UnitType" extended property yields an empty entry, which is
            ' still quoted so the cells stay aligned.
            Dim typename As String = CStr(table.Columns(column.Ordinal).ExtendedProperties("UnitType"))
            If Not String.IsNullOrEmpty(typename) Then

                unittypes.Add("(" & FlarenetFramework.XmlUtility.GetUnitString(typename) & ")")
            Else

                unittypes.Add(String.Empty)

            End If

        Next

        For i As Integer = 0 To columnnames.Count - 1

            ' The last cell gets no trailing delimiter. The unit loops below reuse the name count,
            ' which matches because the lists are equal in length.
            If i = columnnames.Count - 1 Then
                writer.Write(AddQoute(columnnames(i)))
            Else
                writer.Write(AddQoute(columnnames(i)) & m_delimiter)
            End If

        Next
        writer.WriteLine()
        For i As Integer = 0 To unitlines.Count - 1

            If i = columnnames.Count - 1 Then
                writer.Write(AddQoute(unitlines(i)))
            Else
                writer.Write(AddQoute(unitlines(i)) & m_delimiter)
            End If

        Next
        writer.WriteLine()

        For i As Integer = 0 To unittypes.Count - 1

            If i = columnnames.Count - 1 Then
                writer.Write(AddQoute(unittypes(i)))
            Else
                writer.Write(AddQoute(unittypes(i)) & m_delimiter)
            End If

        Next
        writer.WriteLine()

    End Sub

    ''' <summary>
    ''' write the data contents of the table.
    ''' </summary>
    Public Sub WriteTableContent(ByVal writer As System.IO.StreamWriter, ByVal table As DataTable) Implements ITextPrinter.WriteTableContent
        Dim row As DataRow
        For Each row In table.Rows
            For Each column As DataColumn In table.Columns
                ' Compares the column position with the last index so that no delimiter follows
                ' the final value of the row.
                If table.Columns.IndexOf(column.ColumnName) = table.Columns.Count - 1 Then

                    ' DBNull becomes an empty quoted cell (""), which keeps the column count per
                    ' row constant.
                    If TypeOf (row(column.Ordinal)) Is DBNull Then
                        writer.Write(AddQoute(String.Empty))
                    Else
                        writer.Write(AddQoute(CStr(row(column.Ordinal)).Trim()))
                    End If

                Else

                    If TypeOf (row(column.Ordinal)) Is DBNull Then
                        writer.Write(AddQoute(String.Empty) & m_delimiter)
                    Else
                        writer.Write(AddQoute(CStr(row(column.Ordinal)).Trim()) & m_delimiter)
                    End If
                End If
            Next
            writer.WriteLine()
        Next
        ' The extra blank line ends the table's block in the output.
        writer.WriteLine()
    End Sub

    ''' <summary>
    ''' Wraps text in double quotes without altering quotes already inside it.
    ''' </summary>
    Private Function AddQoute(ByVal text As String) As String

        Return """" & text & """"

    End Function
End Class
