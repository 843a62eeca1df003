Imports System.IO
Imports FlarenetFramework
Imports WpfDialogs

''' <summary>The text exports FormPrint writes through its printers, and the table copy it prints from.</summary>
<Collection("FlarenetApplication")>
Public Class TextPrinterTests

    ''' <summary>A small printable table: a titled scenario table with a unit column and a null cell.</summary>
    Private Shared Function SampleTable() As DataTable
        ' The printer writes the part after the underscore ("Pipes") as the title and the part
        ' before it as the scenario.
        Dim table As New DataTable("Scenario 1_Pipes")
        table.Columns.Add("Name", GetType(String))
        ' Only Length carries a unit type. Its unit string appears in parentheses in the column
        ' heading while Name's heading cell stays empty.
        table.Columns.Add("Length", GetType(String)).ExtendedProperties("UnitType") = "Length"
        table.Rows.Add("P-1", "12.50")
        ' The null cell checks that DBNull prints as an empty field in both layouts.
        table.Rows.Add("P-2", DBNull.Value)
        Return table
    End Function

    ''' <summary>Writes the table through the printer as FormPrint does and reads the file back.</summary>
    Private Shared Function Print(printer As ITextPrinter, table As DataTable) As String()
        ' The header's user name and description come from the documentation of the new case.
        Dim doc = FlarenetApplication.Instance.NewCase().Documentation
        doc.UserName = "Tester"
        ' The two-line description is expected back as one line, "first line second", with the
        ' line break turned into a space.
        doc.Description = "first line" & vbNewLine & "second"
        ' GetTempFileName creates an empty file. It is overwritten by the writer and deleted once
        ' its lines have been read.
        Dim path As String = IO.Path.GetTempFileName()
        Using writer As New StreamWriter(path)
            printer.WriteFileHeader(writer, table)
            printer.WriteTableColumn(writer, table)
            printer.WriteTableContent(writer, table)
        End Using
        Dim lines = File.ReadAllLines(path)
        File.Delete(path)
        Return lines
    End Function

    <Fact>
    Public Sub DelimitedPrinter_WritesHeaderTitlesUnitsAndQuotedRows()
        Dim lines = Print(New DelimitedTextPrinter(","), SampleTable())
        Dim unit = XmlUtility.GetUnitString("Length")
        ' The delimited printer quotes every field, header label and value alike.
        Assert.Contains("""" & FnetResources.Resources.Print_UserName & """,""Tester""", lines)
        Assert.Contains("""" & FnetResources.Resources.Print_Description & """,""first line second""", lines)
        Assert.Contains("""" & FnetResources.Resources.Print_Scenario & """,""Scenario 1""", lines)
        ' The title line may carry padding, so it is matched after trimming.
        Assert.Equal("Pipes", lines.First(Function(l) l.Trim() = "Pipes").Trim())
        Assert.Contains("""P-1"",""12.50""", lines)
        ' The DBNull cell becomes an empty quoted field.
        Assert.Contains("""P-2"",""""", lines)
        Assert.Contains(lines, Function(l) l.Contains("(" & unit & ")"))
    End Sub

    <Fact>
    Public Sub FixedLengthPrinter_PadsEveryCellToTheWidth()
        Dim lines = Print(New FixedLengthTextPrinter(10), SampleTable())
        ' The fixed-width header separates the label and value with a tab rather than padding
        ' them.
        Assert.Contains(FnetResources.Resources.Print_UserName & vbTab & "Tester", lines)
        ' Every cell is padded on the right to exactly 10 characters, so "P-1" takes 10 and
        ' "12.50" another 10.
        Assert.Contains("P-1".PadRight(10) & "12.50".PadRight(10), lines)
        Assert.Contains("P-2".PadRight(10) & "".PadRight(10), lines)
        ' The unit heading row has a blank padded cell for Name, which carries no unit type.
        Assert.Contains("".PadRight(10) & ("(" & XmlUtility.GetUnitString("Length") & ")").PadRight(10), lines)
    End Sub

    <Fact>
    Public Sub DeepClone_CopiesRowsAndExtendedPropertiesIndependently()
        Dim table = SampleTable()
        ' AcceptChanges makes the next Delete mark row 1 as deleted rather than drop it. The
        ' original therefore still counts 2 rows.
        table.AcceptChanges()
        table.Rows(1).Delete()
        ' The copy leaves out the deleted row (1 row) and keeps the extended properties. Edits to
        ' the copy leave the original unchanged.
        Dim copy = table.DeepClone()
        copy.Rows(0)("Name") = "changed"
        Assert.Equal("P-1", table.Rows(0)("Name"))
        Assert.Equal(2, table.Rows.Count)
        Assert.Equal(1, copy.Rows.Count)
        Assert.Equal("Length", copy.Columns("Length").ExtendedProperties("UnitType"))
    End Sub
End Class
