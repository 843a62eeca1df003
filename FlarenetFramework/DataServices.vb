' STAND-IN: the Access reference databases of pipe schedules and fittings. The tables are read from the
' plain data file PipeData.xml, shipped in the program's folder.
Imports System.Globalization
Imports System.IO

Namespace DataServices

    ''' <summary>PipeData.xml in the program's folder, read once.</summary>
    Friend Module PipeDataFile

        Private m_Document As XDocument

        Friend ReadOnly Property Root As XElement
            Get
                If m_Document Is Nothing Then
                    m_Document = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PipeData.xml"))
                End If
                Return m_Document.Root
            End Get
        End Property

        Friend Function Number(element As XElement, name As String) As Double
            Return Double.Parse(element.Attribute(name).Value, CultureInfo.InvariantCulture)
        End Function

    End Module

    ''' <summary>The pipe-schedule table.</summary>
    Public Class PipeDataService

        ''' <summary>
        ''' One table per material, named after it (carbon steel first, then stainless steel):
        ''' Nominal, Schedule, InternalDiameter and WallThickness (mm), and PipeClass, the class
        ''' name where the material's pipe class uses that schedule, else "".
        ''' </summary>
        Public Shared Function GetScheduleDataset() As DataSet
            Dim result As New DataSet("PipeSchedules")
            For Each material In Root.Elements("Material")
                Dim table = result.Tables.Add(material.@Name)
                table.Columns.Add("Nominal", GetType(String))
                table.Columns.Add("Schedule", GetType(String))
                table.Columns.Add("InternalDiameter", GetType(Double))
                table.Columns.Add("WallThickness", GetType(Double))
                table.Columns.Add("PipeClass", GetType(String))
                For Each size In material.Elements("Size")
                    table.Rows.Add(size.@Nominal, size.@Schedule, Number(size, "ID"), Number(size, "Wall"), If(size.@ClassSchedule = "Yes", material.@Class, String.Empty))
                Next
            Next
            Return result
        End Function

        ''' <summary>One table per material, as GetScheduleDataset, with each nominal size once in column 0.</summary>
        Public Shared Function GetNominalInfoFromNominalDataset() As DataSet
            Dim result As New DataSet("PipeNominals")
            For Each table As DataTable In GetScheduleDataset().Tables
                result.Tables.Add(table.DefaultView.ToTable(table.TableName, True, "Nominal"))
            Next
            Return result
        End Function

    End Class

    ''' <summary>The fittings table.</summary>
    Public Class FittingsDataService

        ''' <summary>Columns id, Description, Offset and Multiply (K = Offset + Multiply * ft).</summary>
        Public Shared Function GetFittingTable() As DataTable
            Dim table As New DataTable("Fittings")
            table.Columns.Add("id", GetType(Integer))
            table.Columns.Add("Description", GetType(String))
            table.Columns.Add("Offset", GetType(Double))
            table.Columns.Add("Multiply", GetType(Double))
            For Each fitting In Root.Elements("Fitting")
                table.Rows.Add(CInt(fitting.@id), fitting.@Description, Number(fitting, "Offset"), Number(fitting, "Multiply"))
            Next
            Return table
        End Function

    End Class

End Namespace
