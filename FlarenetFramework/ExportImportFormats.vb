Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports ClosedXML.Excel

Namespace FlarenetFramework

    ''' <summary>Writes the data document as an XML file.</summary>
    Public Class ExportXML
        Inherits Export

        Protected Overrides Sub Write(data As XDocument, fileName As String)
            ' Merge gets the document already in the file, or Nothing when there is none yet, and
            ' its result is saved over fileName.
            Merge(data, If(File.Exists(fileName), XDocument.Load(fileName), Nothing)).Save(fileName)
        End Sub

    End Class

    ''' <summary>Reads an XML data file.</summary>
    Public Class ImportXML
        Inherits Import

        Protected Overrides Function ReadData() As XDocument
            Return XDocument.Load(FileName)
        End Function

    End Class

    ''' <summary>Writes one worksheet per group, laid out by the kind's arrangement, first row and rows per item.</summary>
    Public Class ExportExcel
        Inherits Export

        Protected Overrides Sub Write(data As XDocument, fileName As String)
            ' Reopening the existing workbook, unless Clear is set, keeps the sheets of groups
            ' absent from data; otherwise the export starts from an empty workbook.
            Using book = If(Not Clear AndAlso File.Exists(fileName), OpenBook(fileName), New XLWorkbook())
                For Each group In data.Root.Elements()
                    Dim kindEl = KindOfGroup(group.Name.LocalName)
                    ' Group tags are XML-encoded, so Pipe_x0020_Data names the sheet Pipe Data;
                    ' import encodes the sheet name back into the tag.
                    Dim sheetName = XmlConvert.DecodeName(group.Name.LocalName)
                    ' Rebuilding the sheet leaves no cells of an earlier, larger export behind.
                    If book.Worksheets.Contains(sheetName) Then book.Worksheets.Delete(sheetName)
                    Dim sheet = book.AddWorksheet(sheetName)
                    Dim start = Number(kindEl, StartRole, 1)
                    Dim byColumn = IsColumnArrangement(kindEl)
                    ' The first row is the header; after it come the item blocks, each at least
                    ' the kind's per-item count high, 1 by default.
                    Dim rows = TableGrid.ToRows(group, Number(kindEl, PerItemRole, 1))
                    For i = 0 To rows.Count - 1
                        For j = 0 To rows(i).Length - 1
                            If String.IsNullOrEmpty(rows(i)(j)) Then Continue For
                            ' With start 3, line i = 2 and field j = 0, the row arrangement writes
                            ' cell (5, 1) and the column arrangement transposes it to (1, 5).
                            Dim cell = If(byColumn, sheet.Cell(j + 1, start + i), sheet.Cell(start + i, j + 1))
                            Dim number As Double
                            ' The header always stays text; other values that parse as
                            ' invariant-culture numbers, such as 1.5E3, are stored as the number
                            ' 1500, and everything else as text.
                            If i > 0 AndAlso Double.TryParse(rows(i)(j), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then cell.Value = number Else cell.Value = rows(i)(j)
                        Next
                    Next
                Next
                ' OpenBook has already closed its read stream, so the file can be recreated here.
                Using stream = File.Create(fileName)
                    book.SaveAs(stream)
                End Using
            End Using
        End Sub

        Friend Shared Function OpenBook(fileName As String) As XLWorkbook
            Using stream = File.OpenRead(fileName)
                Return New XLWorkbook(stream)
            End Using
        End Function

    End Class

    ''' <summary>Reads each worksheet as a group, from the kind's first row and arrangement.</summary>
    Public Class ImportExcel
        Inherits Import

        Protected Overrides Function ReadData() As XDocument
            Dim root As New XElement(RootName)
            Using book = ExportExcel.OpenBook(FileName)
                For Each sheet In book.Worksheets
                    Dim kindEl = KindOfGroup(XmlConvert.EncodeLocalName(sheet.Name))
                    Dim start = Number(kindEl, StartRole, 1)
                    Dim byColumn = IsColumnArrangement(kindEl)
                    Dim used = sheet.RangeUsed()
                    If used Is Nothing Then Continue For
                    ' Both last and width count from cell 1, not from the start of the used range,
                    ' so leading blank cells read as empty.
                    Dim last = If(byColumn, used.LastColumn().ColumnNumber(), used.LastRow().RowNumber())
                    Dim width = If(byColumn, used.LastRow().RowNumber(), used.LastColumn().ColumnNumber())
                    Dim rows As New List(Of String())
                    ' Reading starts at the kind's first row, so the header comes first; with
                    ' start 3 and data down to row 10, eight lines are read.
                    For i = start To last
                        rows.Add(Enumerable.Range(1, width).Select(Function(j) CellText(If(byColumn, sheet.Cell(j, i), sheet.Cell(i, j)))).ToArray())
                    Next
                    root.Add(TableGrid.FromRows(XmlConvert.EncodeLocalName(sheet.Name), If(kindEl Is Nothing, "Item", ItemTag(kindEl)), rows))
                Next
            End Using
            Return New XDocument(root)
        End Function

        Private Shared Function CellText(cell As IXLCell) As String
            Dim value = cell.Value
            ' Numbers come back in round-trip R format with the invariant culture; blanks become
            ' empty strings, and other cells give their formatted text.
            If value.IsNumber Then Return value.GetNumber().ToString("R", CultureInfo.InvariantCulture)
            If value.IsBlank Then Return String.Empty
            Return cell.GetString()
        End Function

    End Class

    ''' <summary>
    ''' A group of the data document as a table: a header of field tags (a contained kind's
    ''' fields as "ItemTag.Field"), then one block of rows per item: the item's own values in its
    ''' first row, its contained items one per row. A block is at least rowsPerItem rows high.
    ''' </summary>
    Friend Module TableGrid

        ''' <summary>
        ''' The first pass gathers every field tag over all items in first-seen order; the second
        ''' places each value by its tag's index in that header.
        ''' </summary>
        Public Function ToRows(group As XElement, rowsPerItem As Integer) As List(Of String())
            Dim header As New List(Of String)
            For Each item In group.Elements()
                For Each field In item.Elements()
                    ' A field with children is a contained item, giving one column per child
                    ' field, named Tag.Field.
                    Dim name = If(field.HasElements, Nothing, field.Name.LocalName)
                    If field.HasElements Then
                        For Each childField In field.Elements()
                            AddOnce(header, field.Name.LocalName & "." & childField.Name.LocalName)
                        Next
                    Else
                        AddOnce(header, name)
                    End If
                Next
            Next
            Dim rows As New List(Of String()) From {header.Select(Function(h) XmlConvert.DecodeName(h)).ToArray()}
            For Each item In group.Elements()
                Dim children = item.Elements().Where(Function(e) e.HasElements).ToList()
                ' Height is the largest count of same-named contained items, at least 1 and at
                ' least rowsPerItem: 3 Fitting children, 1 Curve and rowsPerItem 2 give 3 rows.
                Dim height = Math.Max(rowsPerItem, Math.Max(1, children.GroupBy(Function(c) c.Name).Select(Function(g) g.Count()).DefaultIfEmpty(0).Max()))
                Dim block = Enumerable.Range(0, height).Select(Function(i) New String(header.Count - 1) {}).ToList()
                For Each field In item.Elements().Where(Function(e) Not e.HasElements)
                    block(0)(header.IndexOf(field.Name.LocalName)) = field.Value
                Next
                ' Each kind of contained item fills rows from the block's top, so the second
                ' Fitting and the second Curve share row two.
                For Each childGroup In children.GroupBy(Function(c) c.Name.LocalName)
                    Dim index = 0
                    For Each child In childGroup
                        For Each field In child.Elements()
                            block(index)(header.IndexOf(childGroup.Key & "." & field.Name.LocalName)) = field.Value
                        Next
                        index += 1
                    Next
                Next
                rows.AddRange(block)
            Next
            Return rows
        End Function

        ''' <summary>The group element of a table read back: a row with a value of the item's own starts an item.</summary>
        Public Function FromRows(groupTag As String, itemTag As String, rows As List(Of String())) As XElement
            Dim group As New XElement(groupTag)
            If rows.Count = 0 Then Return group
            Dim header = rows(0).Select(Function(h) XmlConvert.EncodeLocalName(If(h, String.Empty).Trim())).ToArray()
            Dim own = Enumerable.Range(0, header.Length).Where(Function(j) header(j).Length > 0 AndAlso Not header(j).Contains(".")).ToList()
            Dim item As XElement = Nothing
            For Each row In rows.Skip(1)
                ' An own value in a row starts a new item; rows without one add contained items to
                ' the latest item, which reads back the blocks ToRows writes.
                If own.Any(Function(j) Not String.IsNullOrEmpty(row(j))) Then
                    item = New XElement(itemTag, own.Where(Function(j) Not String.IsNullOrEmpty(row(j))).Select(Function(j) New XElement(header(j), row(j))))
                    group.Add(item)
                End If
                ' Rows before the first item are dropped.
                If item Is Nothing Then Continue For
                ' Dotted columns with a value are grouped by the text before the dot; a Fitting.K
                ' of 0.5 adds a Fitting element with K 0.5.
                For Each childGroup In Enumerable.Range(0, header.Length).Where(Function(j) header(j).Contains(".") AndAlso Not String.IsNullOrEmpty(row(j))).GroupBy(Function(j) header(j).Split("."c)(0))
                    item.Add(New XElement(childGroup.Key, childGroup.Select(Function(j) New XElement(header(j).Substring(childGroup.Key.Length + 1), row(j)))))
                Next
            Next
            Return group
        End Function

        Private Sub AddOnce(list As List(Of String), name As String)
            If Not list.Contains(name) Then list.Add(name)
        End Sub

    End Module

End Namespace
