Imports System.Globalization
Imports System.IO

Namespace FlarenetFramework

    ''' <summary>
    ''' Reads the program's own .prn text report (fixed-width, or tab/comma delimited). Each table
    ''' is a title line, a blank line, the column titles, a line of title continuations, a line of
    ''' units "(kg/h)" and the rows up to a blank line. A "Scenario" header line starts a block.
    ''' Source rows come from the tables with a mass-flow column: name (first column), type, mass
    ''' flow, temperature, pressure and mol wt. Composition tables (titles with "Fraction") give
    ''' the fractions of the rows of the same names.
    ''' LocationIndex picks the block, ComponentDataIndex the composition table of the block.
    ''' </summary>
    Public Class ImportText
        Inherits ImportSourcesBase

        Private m_Read As Boolean

        Public Overrides ReadOnly Property HasSourceObject As Boolean
            Get
                Return m_Read
            End Get
        End Property

        Public Overrides Function ReadData() As Boolean
            ClearRows()
            If Not File.Exists(ModelFileName) Then Throw New Exceptions.ApplicationException("The file " & ModelFileName & " cannot be found.")
            OnProgress("Reading " & Path.GetFileName(ModelFileName))
            Dim blocks = ReadTables(File.ReadAllLines(ModelFileName))
            If blocks.Count = 0 Then Return False
            Dim tables = blocks(Math.Min(Math.Max(LocationIndex, 0), blocks.Count - 1))
            Dim compositions = tables.Where(Function(t) t.Title.IndexOf("Fraction", StringComparison.OrdinalIgnoreCase) >= 0).ToList()
            Dim composition = If(compositions.Count = 0, Nothing, compositions(Math.Min(Math.Max(ComponentDataIndex, 0), compositions.Count - 1)))
            For Each table In tables.Where(Function(t) t.Column("massflow") >= 0)
                For Each cells In table.Rows
                    If String.IsNullOrWhiteSpace(cells(0)) Then Continue For
                    Dim row As New ImportedSource(cells(0).Trim())
                    Dim typeColumn = table.Column("type")
                    row.Type = If(typeColumn >= 0 AndAlso cells(typeColumn).IndexOf("relief", StringComparison.OrdinalIgnoreCase) >= 0, 1, 0)
                    row.MassFlow = table.Value(cells, "massflow", Common.en_UnitEnum.MassFlow)
                    row.Temperature = table.Value(cells, "temp", Common.en_UnitEnum.Temperature)
                    row.Pressure = table.Value(cells, "pres", Common.en_UnitEnum.Pressure)
                    row.MolWt = table.Value(cells, "molwt", Common.en_UnitEnum.None)
                    If composition IsNot Nothing Then composition.FillComposition(row)
                    AddRow(row)
                Next
            Next
            m_Read = True
            Return HasSourceBufferData()
        End Function

        ''' <summary>The report's tables, one list per scenario block.</summary>
        Private Shared Function ReadTables(lines As String()) As List(Of List(Of ReportTable))
            Dim blocks As New List(Of List(Of ReportTable))
            Dim scenario As String = Nothing
            Dim i = 0
            While i < lines.Length
                Dim cells = SplitDelimited(lines(i))
                If cells.Length = 2 AndAlso String.Equals(cells(0), FnetResources.Resources.Print_Scenario, StringComparison.OrdinalIgnoreCase) AndAlso cells(1) <> scenario Then
                    scenario = cells(1)
                    blocks.Add(New List(Of ReportTable))
                ElseIf lines(i).Trim().Length > 0 AndAlso lines(i).StartsWith("  ") AndAlso i + 4 < lines.Length AndAlso lines(i + 1).Trim().Length = 0 AndAlso lines(i + 2).Trim().Length > 0 Then
                    Dim table As New ReportTable(lines(i).Trim(), lines(i + 2), lines(i + 3), lines(i + 4))
                    i += 5
                    While i < lines.Length AndAlso lines(i).Trim().Length > 0
                        table.AddRow(lines(i))
                        i += 1
                    End While
                    If blocks.Count = 0 Then blocks.Add(New List(Of ReportTable))
                    blocks.Last().Add(table)
                End If
                i += 1
            End While
            Return blocks
        End Function

        ''' <summary>The cells of a tab or comma delimited line, unquoted; a fixed-width line gives one cell.</summary>
        Friend Shared Function SplitDelimited(line As String) As String()
            Dim delimiter = If(line.Contains(vbTab), vbTab, If(line.Contains(""","""), ",", Nothing))
            If delimiter Is Nothing Then Return {line.Trim().Trim(""""c)}
            Return line.Split({delimiter}, StringSplitOptions.None).Select(Function(c) c.Trim().Trim(""""c)).ToArray()
        End Function

        ''' <summary>One table of the report: its title, column titles and units, and rows of cells.</summary>
        Private Class ReportTable

            Private ReadOnly m_Starts As List(Of Integer)
            Private ReadOnly m_Delimited As Boolean

            Public Sub New(title As String, header As String, continuation As String, units As String)
                Me.Title = title
                m_Delimited = SplitDelimited(header).Length > 1
                If m_Delimited Then
                    Headers = SplitDelimited(header)
                Else
                    ' A column starts at the line start or after two spaces.
                    m_Starts = Enumerable.Range(0, header.Length).Where(Function(p) header(p) <> " "c AndAlso (p = 0 OrElse (p >= 2 AndAlso header.Substring(p - 2, 2) = "  "))).ToList()
                    Headers = Cells(header)
                End If
                Dim more = If(m_Delimited, SplitDelimited(continuation), Cells(continuation))
                Headers = Headers.Select(Function(h, k) (h & " " & If(k < more.Length, more(k), String.Empty)).Trim()).ToArray()
                Me.Units = If(m_Delimited, SplitDelimited(units), Cells(units)).Select(Function(u) u.Trim("("c, ")"c)).ToArray()
            End Sub

            Public ReadOnly Property Title As String
            Public ReadOnly Property Headers As String()
            Public ReadOnly Property Units As String()
            Public ReadOnly Property Rows As New List(Of String())

            Private Function Cells(line As String) As String()
                Return m_Starts.Select(Function(s, k) If(s >= line.Length, String.Empty,
                    line.Substring(s, Math.Min(If(k + 1 < m_Starts.Count, m_Starts(k + 1), line.Length), line.Length) - s).Trim())).ToArray()
            End Function

            Public Sub AddRow(line As String)
                Dim values = If(m_Delimited, SplitDelimited(line), Cells(line))
                Rows.Add(Enumerable.Range(0, Headers.Length).Select(Function(k) If(k < values.Length, values(k), String.Empty)).ToArray())
            End Sub

            ''' <summary>The first column (after the name) whose title, without spaces, contains the word; -1 when none.</summary>
            Public Function Column(word As String) As Integer
                For k = 1 To Headers.Length - 1
                    If Headers(k).Replace(" ", "").IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0 Then Return k
                Next
                Return -1
            End Function

            ''' <summary>The cell of the column as an internal value, from the column's unit; -32767 when missing.</summary>
            Public Function Value(cells As String(), word As String, quantity As Common.en_UnitEnum) As Double
                Dim k = Column(word)
                Dim number As Double
                If k < 0 OrElse Not Double.TryParse(cells(k), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return EmptyValue
                Return UnitConversion.ToInternalFromUnit(number, quantity, If(k < Units.Length, Units(k), String.Empty))
            End Function

            ''' <summary>Copies the fractions of the row of the same name.</summary>
            Public Sub FillComposition(row As ImportedSource)
                Dim cells = Rows.FirstOrDefault(Function(r) String.Equals(r(0).Trim(), row.Name, StringComparison.OrdinalIgnoreCase))
                If cells Is Nothing Then Return
                row.MassBasis = Title.IndexOf("Mass", StringComparison.OrdinalIgnoreCase) >= 0
                For k = 1 To Headers.Length - 1
                    Dim fraction As Double
                    If Double.TryParse(cells(k), NumberStyles.Float, CultureInfo.InvariantCulture, fraction) Then row.Components(Headers(k)) = fraction
                Next
            End Sub

        End Class

    End Class

End Namespace
