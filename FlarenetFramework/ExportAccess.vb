' STAND-IN: Access (.mdb) databases. The "database" is a DataSet saved as XML with its schema
' in the .mdb file: one table per group, the columns and rows of the group's table grid.
Imports System.IO
Imports System.Xml

Namespace FlarenetFramework

    ''' <summary>Writes one table per group to the stand-in database file.</summary>
    Public Class ExportAccess
        Inherits Export

        Protected Overrides Sub Write(data As XDocument, fileName As String)
            Dim database = If(Not Clear AndAlso File.Exists(fileName), AccessFile.Load(fileName), New DataSet(RootName))
            For Each group In data.Root.Elements()
                Dim name = XmlConvert.DecodeName(group.Name.LocalName)
                If database.Tables.Contains(name) Then database.Tables.Remove(name)
                Dim rows = TableGrid.ToRows(group, Number(KindOfGroup(group.Name.LocalName), PerItemRole, 1))
                Dim table = database.Tables.Add(name)
                For Each column In rows(0)
                    table.Columns.Add(column, GetType(String))
                Next
                For Each row In rows.Skip(1)
                    table.Rows.Add(row.Cast(Of Object)().ToArray())
                Next
            Next
            database.WriteXml(fileName, XmlWriteMode.WriteSchema)
        End Sub

    End Class

    ''' <summary>Reads each table of the stand-in database file as a group.</summary>
    Public Class ImportAccess
        Inherits Import

        Protected Overrides Function ReadData() As XDocument
            Dim root As New XElement(RootName)
            For Each table As DataTable In AccessFile.Load(FileName).Tables
                Dim group = XmlConvert.EncodeLocalName(table.TableName)
                Dim kindEl = KindOfGroup(group)
                Dim rows As New List(Of String()) From {table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray()}
                rows.AddRange(table.Rows.Cast(Of DataRow)().Select(Function(r) r.ItemArray.Select(Function(v) If(TypeOf v Is DBNull, String.Empty, CStr(v))).ToArray()))
                root.Add(TableGrid.FromRows(group, If(kindEl Is Nothing, "Item", ItemTag(kindEl)), rows))
            Next
            Return New XDocument(root)
        End Function

        ''' <summary>The field (column) names of a table of the database at path.</summary>
        Public Function GetItemList(path As String, groupTag As String) As List(Of String)
            Dim database = AccessFile.Load(path)
            If Not database.Tables.Contains(groupTag) Then Return New List(Of String)
            Return database.Tables(groupTag).Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToList()
        End Function

    End Class

    Friend Module AccessFile

        Public Function Load(fileName As String) As DataSet
            Dim database As New DataSet()
            database.ReadXml(fileName, XmlReadMode.ReadSchema)
            Return database
        End Function

    End Module

End Namespace
