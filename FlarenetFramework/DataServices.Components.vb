' STAND-IN: the Access component database. The tables are read from the data file PipeData.xml, which also
' holds the pipe-schedule and fittings tables.
Namespace DataServices

    ''' <summary>The component database: components, properties and each component's property values.</summary>
    Public Class ComponentDataService

        ''' <summary>Columns ID, Name, Type.</summary>
        Public Shared Function GetComponentTable() As DataTable
            Dim table As New DataTable("Components")
            table.Columns.Add("ID", GetType(Integer))
            table.Columns.Add("Name", GetType(String))
            table.Columns.Add("Type", GetType(String))
            For Each comp In Root.Elements("Component")
                table.Rows.Add(CInt(comp.@ID), comp.@Name, comp.@Type)
            Next
            Return table
        End Function

        ''' <summary>Columns ID, Name, UnitType (an en_UnitEnum name).</summary>
        Public Shared Function GetPropertyTable() As DataTable
            Dim table As New DataTable("Properties")
            table.Columns.Add("ID", GetType(Integer))
            table.Columns.Add("Name", GetType(String))
            table.Columns.Add("UnitType", GetType(String))
            For Each prop In Root.Elements("ComponentProperty")
                table.Rows.Add(CInt(prop.@ID), prop.@Name, prop.@UnitType)
            Next
            Return table
        End Function

        ''' <summary>Columns ComponentID, PropertyID, Value (internal units); a value the file does not give has no row.</summary>
        Public Shared Function GetPropertyValueTable() As DataTable
            Dim table As New DataTable("PropertyValues")
            table.Columns.Add("ComponentID", GetType(Integer))
            table.Columns.Add("PropertyID", GetType(Integer))
            table.Columns.Add("Value", GetType(Double))
            For Each comp In Root.Elements("Component")
                For Each prop In Root.Elements("ComponentProperty")
                    If comp.Attribute(prop.@Name) IsNot Nothing Then table.Rows.Add(CInt(comp.@ID), CInt(prop.@ID), Number(comp, prop.@Name))
                Next
            Next
            Return table
        End Function

    End Class

End Namespace
