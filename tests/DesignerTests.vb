Imports System.Reflection

Public Class DesignerTests

    ''' <summary>
    ''' Private instance members, which every reflection lookup below uses to reach fields and
    ''' handlers that are not public.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    ' A form connected to a schema of two tables with a foreign key from orders.cust_id to cust.id.
    Private Shared Function NewDesigner() As QueryDesignerForm
        Dim cust As New TableInfo With {.Name = "cust"}
        cust.Columns.AddRange({New ColumnInfo With {.Name = "id", .IsPrimaryKey = True}, New ColumnInfo With {.Name = "name"}})
        Dim orders As New TableInfo With {.Name = "orders"}
        orders.Columns.AddRange({New ColumnInfo With {.Name = "id", .IsPrimaryKey = True}, New ColumnInfo With {.Name = "cust_id"}, New ColumnInfo With {.Name = "total"}})
        Dim schema As New DatabaseSchema()
        schema.Tables.AddRange({cust, orders})
        schema.Relations.Add(New ForeignKeyRelation With {.ParentTable = "cust", .ParentColumn = "id", .ChildTable = "orders", .ChildColumn = "cust_id"})
        Dim form As New QueryDesignerForm()
        ' The two-table schema and an in-memory SQLite connection are written straight into the
        ' form's private fields.
        GetType(QueryDesignerForm).GetField("_schema", Flags).SetValue(form, schema)
        GetType(QueryDesignerForm).GetField("_connection", Flags).SetValue(form, New ConnectionInfo With {.Dialect = DatabaseDialect.SQLite, .ConnectionString = "Data Source=:memory:"})
        Return form
    End Function

    Private Shared Function QueryOf(form As QueryDesignerForm) As QueryDefinition
        Return CType(GetType(QueryDesignerForm).GetField("_query", Flags).GetValue(form), QueryDefinition)
    End Function

    <Fact>
    Public Sub AutoJoinJoinsTablesByTheirForeignKey()
        Using form = NewDesigner()
            Dim schema = CType(GetType(QueryDesignerForm).GetField("_schema", Flags).GetValue(form), DatabaseSchema)
            form.diagram.AddTable(New QueryTable With {.SchemaTable = schema.Tables(0)})
            form.diagram.AddTable(New QueryTable With {.SchemaTable = schema.Tables(1)})
            ' The auto join click handler is invoked directly, with no sender and empty arguments.
            GetType(QueryDesignerForm).GetMethod("OnAutoJoinClick", Flags).Invoke(form, New Object() {Nothing, EventArgs.Empty})
            Dim join = Assert.Single(QueryOf(form).Joins)
            ' The foreign key's parent, cust.id, ends up on the left, and the child,
            ' orders.cust_id, ends up on the right.
            Assert.Equal("cust.id=orders.cust_id", $"{join.LeftTable.TableName}.{join.LeftColumn}={join.RightTable.TableName}.{join.RightColumn}")
        End Using
    End Sub

    ' A suggested relation joins its source table's column to its target table's column.
    <Fact>
    Public Sub SuggestedRelationJoinsItsSourceTableToItsTarget()
        Using form = NewDesigner()
            Dim schema = CType(GetType(QueryDesignerForm).GetField("_schema", Flags).GetValue(form), DatabaseSchema)
            form.diagram.AddTable(New QueryTable With {.SchemaTable = schema.Tables(0)})
            form.diagram.AddTable(New QueryTable With {.SchemaTable = schema.Tables(1)})
            ' The relation text has empty schemas and names orders as the source; the returned
            ' count of 1 means one join was added.
            Assert.Equal(1, GetType(QueryDesignerForm).GetMethod("AddSuggestedJoins", Flags).Invoke(form, New Object() {";orders;cust_id;;cust;id;LeftJoin"}))
            Dim join = Assert.Single(QueryOf(form).Joins)
            ' Unlike the auto join, orders is on the left here because it is the relation's
            ' source, and the LeftJoin field sets the join type.
            Assert.Equal("orders.cust_id=cust.id LeftJoin", $"{join.LeftTable.TableName}.{join.LeftColumn}={join.RightTable.TableName}.{join.RightColumn} {join.JoinType}")
        End Using
    End Sub

    ' A table checked in the Add tables dialog stays checked while the search hides it.
    <Fact>
    Public Sub AddTablesDialogKeepsACheckTheSearchHides()
        Using form = NewDesigner()
            Dim schema = CType(GetType(QueryDesignerForm).GetField("_schema", Flags).GetValue(form), DatabaseSchema)
            Using dialog As New TableSelectionForm(schema, QueryOf(form).Tables)
                dialog.list.SetItemChecked(0, True)
                ' The search "ord" hides cust from the list, yet CheckedTables still returns it.
                dialog.txtSearch.Text = "ord"
                Assert.Equal({"cust"}, dialog.CheckedTables.Select(Function(t) t.Name))
                dialog.txtSearch.Text = ""
                ' Clearing the search shows cust again, with its check still set.
                Assert.True(dialog.list.GetItemChecked(0))
            End Using
        End Using
    End Sub

    ' After a drop from the tree: a dropped column leaves its table, a dropped table goes even when
    ' the schema was read again since it was placed, and the target list follows.
    <Fact>
    Public Sub DroppedColumnOrTableLeavesTheDesign()
        Using form = NewDesigner()
            Dim schema = CType(GetType(QueryDesignerForm).GetField("_schema", Flags).GetValue(form), DatabaseSchema)
            Dim cust As New QueryTable With {.SchemaTable = schema.Tables(0)}, orders As New QueryTable With {.SchemaTable = schema.Tables(1)}
            form.diagram.AddTable(cust)
            form.diagram.AddTable(orders)
            Dim query = QueryOf(form)
            query.Joins.Add(New QueryJoin With {.LeftTable = orders, .LeftColumn = "cust_id", .RightTable = cust, .RightColumn = "id"})
            ' One join and two columns use orders.cust_id or orders.total, and one expression
            ' column belongs to no table.
            query.Columns.AddRange({New QueryColumn With {.Table = orders, .SourceColumn = "cust_id"}, New QueryColumn With {.Table = orders, .SourceColumn = "total"}, New QueryColumn With {.Expression = "COUNT(*)"}})
            Dim remove = GetType(QueryDesignerForm).GetMethod("RemoveTableReferences", Flags)
            ' Removing only orders' second column, cust_id, drops the join and the output column
            ' that use it. Both tables, the total column and the expression column remain.
            remove.Invoke(form, New Object() {schema.Tables(1), schema.Tables(1).Columns(1)})
            Assert.Equal({cust, orders}, query.Tables)
            Assert.Empty(query.Joins)
            Assert.Equal({"total", ""}, query.Columns.Select(Function(c) c.SourceColumn))
            ' A new TableInfo that only shares the name orders stands for a schema that was read
            ' again, and orders still leaves the query.
            remove.Invoke(form, New Object() {New TableInfo With {.Name = "orders"}, Nothing})
            Assert.Equal({cust}, query.Tables)
            ' The target list shrinks to a single item along with the tables.
            Assert.Equal(1, form.cboTarget.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ImportedSelectRebuildsTheDesign()
        Using form = NewDesigner()
            Dim page = QueryParser.Parse("SELECT c.name, SUM(o.total) AS t FROM Cust c INNER JOIN ORDERS o ON o.cust_id = c.id WHERE o.total > 5 GROUP BY c.name ORDER BY c.name DESC")
            ' BindQuery runs before LoadIntoDesigner on the same parsed statement, both through
            ' reflection.
            For Each step_ In {"BindQuery", "LoadIntoDesigner"}
                GetType(QueryDesignerForm).GetMethod(step_, Flags).Invoke(form, New Object() {page})
            Next
            Dim query = QueryOf(form)
            ' The tables appear under their aliases c and o, even though the SQL writes Cust and
            ' ORDERS, which differ in case from the schema's names.
            Assert.Equal({"c", "o"}, query.Tables.Select(Function(t) t.DisplayName))
            Dim join = Assert.Single(query.Joins)
            Assert.Equal("o.cust_id=c.id", $"{join.LeftTable.DisplayName}.{join.LeftColumn}={join.RightTable.DisplayName}.{join.RightColumn}")
            Dim name = query.Columns.Single(Function(c) c.SourceColumn = "name")
            ' The single name column carries both the GROUP BY and the descending ORDER BY.
            Assert.True(name.GroupBy)
            Assert.Equal(SortDirection.Descending, name.Sort)
            ' The WHERE clause becomes a column filter holding the text after the column, and
            ' SUM's alias t lands on a column.
            Assert.Contains(query.Columns, Function(c) c.Filter = "> 5")
            Assert.Contains(query.Columns, Function(c) c.AliasName = "t")
            ' A column that two copies of one table have is ambiguous without its qualifier.
            Dim ambiguous = QueryParser.Parse("SELECT o.id, total FROM orders o INNER JOIN orders p ON p.id = o.cust_id")
            ' Reflection wraps whatever BindQuery throws in a TargetInvocationException, so the
            ' real exception is read from InnerException.
            Dim bind = Assert.Throws(Of Reflection.TargetInvocationException)(Sub() GetType(QueryDesignerForm).GetMethod("BindQuery", Flags).Invoke(form, New Object() {ambiguous}))
            Assert.IsType(Of InvalidOperationException)(bind.InnerException)
        End Using
    End Sub

End Class
