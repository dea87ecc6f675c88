''' <summary>
''' Drives DiagramCanvas directly against a QueryDefinition and checks that placing, joining and
''' removing tables change both the query's collections and the canvas's child controls. Each test
''' hands the query to the canvas before adding or dropping, so the asserts can read the changes
''' from that same query object. A last test checks SuggestedRelations.Parse on a text that mixes
''' good, short and padded lines.
''' </summary>
Public Class CanvasTests

    ''' <summary>
    ''' Builds a table from a name and its column names, always placed at (40, 50), so the cards of
    ''' one test start stacked unless they are moved.
    ''' </summary>
    Private Shared Function NewTable(name As String, ParamArray columns As String()) As QueryTable
        Dim info As New TableInfo() With {.Name = name}
        info.Columns.AddRange(columns.Select(Function(c) New ColumnInfo() With {.Name = c}))
        Return New QueryTable() With {.SchemaTable = info, .Position = New Point(40, 50)}
    End Function

    <Fact>
    Public Sub LoadQueryAndAddTableShowCards()
        Dim query As New QueryDefinition()
        query.Tables.Add(NewTable("Customers", "Id"))
        Using canvas As New DiagramCanvas()
            canvas.LoadQuery(query)
            Dim orders = NewTable("Orders", "Id", "CustomerId")
            ' Moves Orders to (65, 75), which is 25 pixels right of and below Customers at (40,
            ' 50).
            orders.Position += New Size(25, 25)
            canvas.AddTable(orders)
            Assert.Equal(2, query.Tables.Count)
            Assert.Same(orders, query.Tables(1))
            Assert.Equal(2, canvas.Controls.Count)
            ' The added card overlaps the first and lies in front of it.
            Assert.Equal(New Rectangle(orders.Position, orders.CardSize), canvas.Controls(0).Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub ColumnDropJoinsTwoCardsButNotACardToItself()
        Dim query As New QueryDefinition()
        Dim customers = NewTable("Customers", "Id")
        Dim orders = NewTable("Orders", "Id", "CustomerId")
        Using canvas As New DiagramCanvas()
            canvas.SetQuery(query)
            canvas.AddTable(customers)
            canvas.AddTable(orders)
            Dim changes = 0
            AddHandler canvas.QueryChanged, Sub() changes += 1
            ' The first drop lands on the table the column was dragged from and must be refused.
            ' The second joins Orders.CustomerId to Customers.Id, with the dragged side on the
            ' left and the drop target on the right.
            canvas.DropColumn(New ColumnDragData(orders.Id, "Id"), orders, "CustomerId")
            canvas.DropColumn(New ColumnDragData(orders.Id, "CustomerId"), customers, "Id")
            Dim join = Assert.Single(query.Joins)
            Assert.Same(orders, join.LeftTable)
            Assert.Equal("CustomerId", join.LeftColumn)
            Assert.Same(customers, join.RightTable)
            Assert.Equal("Id", join.RightColumn)
            ' The counter reads 1, not 2, so the refused self-drop raises no QueryChanged.
            Assert.Equal(1, changes)
        End Using
    End Sub

    <Fact>
    Public Sub RemovingATableRemovesItsJoinsColumnsAndCard()
        Dim query As New QueryDefinition()
        Dim customers = NewTable("Customers", "Id", "Name")
        Dim orders = NewTable("Orders", "Id", "CustomerId")
        Using canvas As New DiagramCanvas()
            canvas.SetQueryDesign(query)
            canvas.AddTable(customers)
            canvas.AddTable(orders)
            ' Joins Orders.CustomerId to Customers.Id and then gives each table one output column,
            ' so removing Customers has a join, a column and a card to take away.
            canvas.DropColumn(New ColumnDragData(orders.Id, "CustomerId"), customers, "Id")
            query.Columns.Add(New QueryColumn() With {.Table = customers, .SourceColumn = "Name"})
            query.Columns.Add(New QueryColumn() With {.Table = orders, .SourceColumn = "Id"})
            canvas.RemoveTable(customers)
            Assert.Equal({orders}, query.Tables)
            Assert.Empty(query.Joins)
            Assert.Same(orders, Assert.Single(query.Columns).Table)
            Assert.Equal(1, canvas.Controls.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ParseReadsOneRelationALine()
        ' Splitting on CR and on LF leaves empty entries between CR LF pairs and at the blank
        ' line, and these are discarded. The five-field line is skipped, and the third line's
        ' fields are trimmed, so its blank schemas become empty strings.
        Dim relations = SuggestedRelations.Parse("dbo;Orders;EmployeeId;dbo;Employees;Id;LeftJoin" & Environment.NewLine & Environment.NewLine & "too;few;fields;a;b" & Microsoft.VisualBasic.ControlChars.Lf & " ;Nodes ; ParentId ; ;Nodes; Id ").ToList()
        Assert.Equal(2, relations.Count)
        Assert.Equal({"dbo", "Orders", "EmployeeId", "dbo", "Employees", "Id"}, {relations(0).SourceSchema, relations(0).SourceTable, relations(0).SourceColumn, relations(0).TargetSchema, relations(0).TargetTable, relations(0).TargetColumn})
        Assert.Equal(QueryJoinType.LeftJoin, relations(0).JoinType)
        Assert.Equal({"", "Nodes", "ParentId", "", "Nodes", "Id"}, {relations(1).SourceSchema, relations(1).SourceTable, relations(1).SourceColumn, relations(1).TargetSchema, relations(1).TargetTable, relations(1).TargetColumn})
        ' The second relation has no seventh field, so its join type stays at the inner join
        ' default.
        Assert.Equal(QueryJoinType.InnerJoin, relations(1).JoinType)
    End Sub

End Class
