' Exports a DataTable as fixed-width plain text, padding every cell to the width given to the
' constructor. WriteFileHeader right-aligns the title and version, then writes each label and its
' value separated by a tab. WriteTableColumn writes the right-aligned sheet name, then rows of
' column names, unit lines and unit types. WriteTableContent pads every value, one line per row.
' As in the delimited form, the table name is split at underscores into scenario and sheet.
Imports FnetResources
Public Class FixedLengthTextPrinter
    Implements ITextPrinter

    Public Sub New(ByVal placeholderlength As Integer)
        m_placeholderlength = placeholderlength
    End Sub

    ''' <summary>
    ''' Width of every heading and data cell. PadRight never truncates, so a longer text widens its
    ''' own cell and shifts the following cells to the right.
    ''' </summary>
    Private m_placeholderlength As Integer

    ''' <summary>
    ''' the following is the file layout :
    '''     The product name that generates this file
    '''     the current application version:
    '''     Printed By:
    '''     Job Code:
    '''     Project:
    '''     Description:
    '''     scenario name:
    '''     Source File:
    ''' </summary>
    Public Sub WriteFileHeader(ByVal writer As System.IO.StreamWriter, ByVal table As DataTable) Implements ITextPrinter.WriteFileHeader

        ' The title is right-aligned to five cell widths. With a width of 20 it fills 100
        ' characters, and the version line below fills 102.
        writer.WriteLine("Relief Header Designer".PadLeft(5 * m_placeholderlength))
        writer.WriteLine((FnetResources.Resources.Print_Version & "38.0.0.380").PadLeft(5 * m_placeholderlength + 2))
        writer.WriteLine(FnetResources.Resources.Print_UserName & vbTab & FlarenetFramework.FlarenetApplication.Instance.DocumentationDescriptions.UserName)
        writer.WriteLine(FnetResources.Resources.Print_JobCode & vbTab & FlarenetFramework.FlarenetApplication.Instance.DocumentationDescriptions.JobCode)
        writer.WriteLine(FnetResources.Resources.Print_Project & vbTab & FlarenetFramework.FlarenetApplication.Instance.DocumentationDescriptions.Project)
        writer.WriteLine(FnetResources.Resources.Print_Description & vbTab & FlarenetFramework.FlarenetApplication.Instance.DocumentationDescriptions.Description.Replace(vbNewLine, " "))
        If (table.TableName.IndexOf("_") > -1) Then
            Dim scenarioName As String = table.TableName.Split("_")(0).Trim()
            writer.WriteLine(FnetResources.Resources.Print_Scenario & vbTab & scenarioName)
        End If
        writer.WriteLine(FnetResources.Resources.Print_DataFile & vbTab & FlarenetFramework.FlarenetApplication.Instance.CurrentCase.CaseFileName)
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
            sheetName = table.TableName.Split("_")(1).Trim()
        Else
            sheetName = table.TableName
        End If
        writer.WriteLine(sheetName.PadLeft(203))
        writer.WriteLine()

        Dim unitlines As New List(Of String)
        For Each column As DataColumn In table.Columns

            Dim columnText As String = FnetResources.ResourceHelper.GetString("Column_" + column.ColumnName)
            ' A lookup result that still begins with "Column_", or is empty, falls back to the
            ' column's own name.
            If columnText.StartsWith("Column_") Then
                columnText = column.ColumnName
            End If
            If String.IsNullOrEmpty(columnText) Then
                columnText = column.ColumnName
            End If

            If columnText.IndexOf(vbNewLine) > 0 Then

                ' The name part is padded without trimming, while the unit part is trimmed first,
                ' so spaces around the name stay in the output.
                writer.Write(columnText.Split(vbNewLine)(0).PadRight(m_placeholderlength))
                unitlines.Add(columnText.Split(vbNewLine)(1).Trim().PadRight(m_placeholderlength))
            Else
                writer.Write(columnText.PadRight(m_placeholderlength))
                ' A column with no unit text still adds a blank cell, which keeps the unit row
                ' aligned under the names.
                unitlines.Add(String.Empty.PadRight(m_placeholderlength))
            End If

        Next
        writer.WriteLine()
        For Each unit As String In unitlines
            writer.Write(unit)
        Next
        writer.WriteLine()

        ' A second pass over the columns writes the unit-type row directly instead of collecting
        ' it first.
        For Each column As DataColumn In table.Columns

            Dim typename As String = CStr(table.Columns(column.Ordinal).ExtendedProperties("UnitType"))
            If Not String.IsNullOrEmpty(typename) Then

                typename = "(" & FlarenetFramework.XmlUtility.GetUnitString(typename) & ")"

            End If
            ' If() turns the Nothing returned for a missing "UnitType" into an empty string, so a
            ' blank padded cell is written.
            writer.Write(If(typename, String.Empty).PadRight(m_placeholderlength))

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
                ' DBNull becomes a cell of spaces. Other values are converted with CStr and
                ' written untrimmed.
                If TypeOf (row(column.Ordinal)) Is DBNull Then
                    writer.Write(String.Empty.PadRight(m_placeholderlength))
                Else
                    writer.Write(CStr(row(column.Ordinal)).PadRight(m_placeholderlength))
                End If
            Next
            writer.WriteLine()
        Next
        writer.WriteLine()
    End Sub
End Class
