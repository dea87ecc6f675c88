Imports System.Data.Common
Imports System.IO
Imports System.Reflection

''' <summary>
''' The SQL the designer builds: UPDATE and DELETE run against each server that runs here, the
''' SELECT form per dialect, and the filter formats.
''' </summary>
Public Class SqlGenerationTests

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    ''' <summary>SQLite opens the file &lt;name&gt;.db in the temp folder.</summary>
    Private Shared Function Connect(dialect As DatabaseDialect, name As String) As DbConnection
        ' Returns an opened connection, which the caller must dispose.
        Dim connection = DatabaseHelper.CreateConnection(Info(dialect, name))
        connection.Open()
        Return connection
    End Function

    Private Shared Function Info(dialect As DatabaseDialect, name As String) As ConnectionInfo
        ' MySql and PostgreSql use the local test database. Every other dialect gets a SQLite file
        ' named after name, so calls with the same name reach the same file.
        Dim connectionString = If(dialect = DatabaseDialect.MySql, "Server=127.0.0.1;Port=3306;Database=qd_test;Uid=qd;Pwd=qd;SslMode=None",
            If(dialect = DatabaseDialect.PostgreSql, "Host=127.0.0.1;Port=5432;Database=qd_test;Username=qd;Password=qd",
            "Data Source=" & Path.Combine(Path.GetTempPath(), name & ".db")))
        Return New ConnectionInfo With {.Dialect = dialect, .ConnectionString = connectionString}
    End Function

    ''' <summary>Runs each statement; returns the ids the last one reads, comma-separated.</summary>
    Private Shared Function Run(connection As DbConnection, ParamArray statements() As String) As String
        ' The list is cleared per statement, so only the last statement's rows remain. For
        ' example, Run(c, "UPDATE ...", "SELECT id ...") returns the select's ids, such as "2,3".
        ' A statement that returns no rows still goes through ExecuteReader and leaves the list
        ' empty.
        Dim ids As New List(Of String)
        For Each statement In statements
            ids.Clear()
            Using command = connection.CreateCommand()
                command.CommandText = statement
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        ' Only the first column is read, and it is turned into text.
                        ids.Add(Convert.ToString(reader(0)))
                    End While
                End Using
            End Using
        Next
        Return String.Join(",", ids)
    End Function

    ''' <summary>A design table over int columns; "id" is the key.</summary>
    Private Shared Function DesignTable(name As String, ParamArray columns() As String) As QueryTable
        ' Every column gets DataType int, and only a column named exactly "id" is marked as key.
        Return New QueryTable With {.SchemaTable = New TableInfo With {.Name = name,
            .Columns = columns.Select(Function(c) New ColumnInfo With {.Name = c, .DataType = "int", .IsPrimaryKey = (c = "id")}).ToList()}}
    End Function

    Private Shared Function Command(type As QueryCommandType, target As QueryTable, dialect As DatabaseDialect, ParamArray columns() As QueryColumn) As AnalysisQuery
        ' The target id is the only table in the query, so the built command acts on that table.
        Dim query As New QueryDefinition With {.CommandType = type, .TargetTableId = target.Id}
        query.Tables.Add(target)
        query.Columns.AddRange(columns)
        ' The returned AnalysisQuery holds both the command text (CommandSql) and the matching
        ' count query (CountSql) used below.
        Return QueryCommandBuilder.BuildCommand(query, dialect)
    End Function

    <Theory>
    <InlineData(CInt(DatabaseDialect.MySql))>
    <InlineData(CInt(DatabaseDialect.PostgreSql))>
    <InlineData(CInt(DatabaseDialect.SQLite))>
    Public Sub UpdateAndDeleteChangeExactlyTheFilteredRows(dialectValue As Integer)
        Dim dialect = CType(dialectValue, DatabaseDialect)
        ' A ten-hex suffix keeps the table name unique on the shared servers. It also names the
        ' SQLite file that is deleted at the end.
        Dim name = "qd_sg_" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Using connection = Connect(dialect, name), form As New QueryDesignerForm()
            ' Quoting goes through hidden strings, so the names are left bare to let the SQL run.
            IdentifierQuoter.QuoteOnlyWhenContainsSpaces = True
            IdentifierQuoter.IncludeSchemaNames = False
            ' Six rows where n equals id and m is 0, so a filter on n picks ids directly.
            Run(connection, $"CREATE TABLE {name} (id int PRIMARY KEY, n int, m int)",
                $"INSERT INTO {name} (id, n, m) VALUES (1, 1, 0), (2, 2, 0), (3, 3, 0), (4, 4, 0), (5, 5, 0), (6, 6, 0)")
            Try
                ' The UPDATE is designed in the form: the tables go on the canvas, their columns
                ' into the grid, then UPDATE is chosen and the grid's cells are filled in.
                GetType(QueryDesignerForm).GetField("_connection", Flags).SetValue(form, Info(dialect, name))
                Dim table = DesignTable(name, "id", "n", "m")
                Dim other = DesignTable("other", "id")
                form.diagram.AddTable(table)
                form.diagram.AddTable(other)
                ' Adds grid rows in this order: the table's n, the table's m, then other.id.
                For Each pick In {(table, 1), (table, 2), (other, 0)}
                    GetType(QueryDesignerForm).GetMethod("AddColumnToQuery", Flags).Invoke(form, New Object() {pick.Item1, pick.Item1.SchemaTable.Columns(pick.Item2)})
                Next
                ' Index 1 of the command box is taken as UPDATE, which the visible Value column
                ' confirms. Index 2 later hides that column again.
                form.cboCommand.SelectedIndex = 1
                Assert.True(form.ColUpdateValue.Visible)
                ' Only the target's Value cells take input, also after the target changes or goes.
                Dim readOnlyCells = Function() String.Join(",", form.grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(form.ColUpdateValue.Index).ReadOnly))
                ' The first table starts as target, so its two rows take input and other's row is
                ' read-only.
                Assert.Equal("False,False,True", readOnlyCells())
                ' Target index 1 is other, so editability flips between the rows.
                form.cboTarget.SelectedIndex = 1
                Assert.Equal("True,True,False", readOnlyCells())
                ' Removing other drops its grid row, and the remaining two rows become editable
                ' again.
                form.diagram.RemoveTable(other)
                Assert.Equal("False,False", readOnlyCells())
                ' Row 0 is n and gets the filter; row 1 is m and gets the new value. The editor
                ' text is then read back as the generated UPDATE.
                form.grid.Rows(0).Cells(form.ColFilter.Index).Value = "BETWEEN 2 AND 3"
                form.grid.Rows(1).Cells(form.ColUpdateValue.Index).Value = "100"
                Dim update = form.editor.EditorText
                Assert.Contains("m = 100", update)
                ' After the update runs, only ids 2 and 3 (n between 2 and 3) may have m = 100.
                Assert.Equal("2,3", Run(connection, update, $"SELECT id FROM {name} WHERE m = 100 ORDER BY id"))
                form.cboCommand.SelectedIndex = 2
                Assert.False(form.ColUpdateValue.Visible)

                ' This DELETE is built straight from a definition, not through the form.
                Dim delete = Command(QueryCommandType.DeleteCommand, table, dialect,
                    New QueryColumn With {.Table = table, .SourceColumn = "n", .Filter = "IN (1, 6)"})
                Assert.StartsWith("DELETE", delete.CommandSql)
                ' CountSql counts the rows the delete would remove: n IN (1, 6) matches 2 rows.
                Assert.Equal("2", Run(connection, delete.CountSql))
                ' After ids 1 and 6 are deleted, ids 2 to 5 remain.
                Assert.Equal("2,3,4,5", Run(connection, delete.CommandSql, $"SELECT id FROM {name} ORDER BY id"))
            Finally
                Run(connection, $"DROP TABLE {name}")
            End Try
        End Using
        ' Runs after Using has closed the connection. For server dialects no such file exists, and
        ' File.Delete does not throw for a missing file.
        File.Delete(Path.Combine(Path.GetTempPath(), name & ".db"))
    End Sub

    <Theory>
    <InlineData(CInt(DatabaseDialect.MySql))>
    <InlineData(CInt(DatabaseDialect.PostgreSql))>
    Public Sub JoinedDeleteRemovesOnlyTargetRowsTheJoinFilterNamesAndItsCountMatches(dialectValue As Integer)
        Dim dialect = CType(dialectValue, DatabaseDialect)
        ' Only MySql and PostgreSql run this test, and the quoting settings leave the generated
        ' names bare so they match the plain CREATE statements.
        IdentifierQuoter.QuoteOnlyWhenContainsSpaces = True
        IdentifierQuoter.IncludeSchemaNames = False
        Dim suffix = Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim parentName = "qd_sgp_" & suffix, childName = "qd_sgc_" & suffix
        ' Child rows 1 and 2 belong to parent 1 and rows 3 and 4 to parent 2, with k set so that
        ' only child 1 shares its parent's k. The text is kept to refill the table later.
        Dim fillChild = $"INSERT INTO {childName} (id, pid, k) VALUES (1, 1, 1), (2, 1, 2), (3, 2, 2), (4, 2, 1)"
        Using connection = Connect(dialect, parentName)
            Run(connection, $"CREATE TABLE {parentName} (id int PRIMARY KEY, k int, flag int)",
                $"CREATE TABLE {childName} (id int PRIMARY KEY, pid int, k int)",
                $"INSERT INTO {parentName} (id, k, flag) VALUES (1, 1, 1), (2, 2, 0)", fillChild)
            Try
                Dim parent = DesignTable(parentName, "id", "k", "flag"), child = DesignTable(childName, "id", "pid", "k")
                Dim query As New QueryDefinition With {.CommandType = QueryCommandType.DeleteCommand, .TargetTableId = child.Id}
                query.Tables.AddRange({parent, child})
                ' The join's extra condition is an OR of two parts, which must not split the ON clause.
                query.Joins.Add(New QueryJoin With {.LeftTable = child, .LeftColumn = "pid", .RightTable = parent, .RightColumn = "id",
                    .AdditionalCondition = $"({childName}.id = 1) OR ({childName}.id = 3)"})
                ' flag = 1 selects parent 1, whose children are 1 and 2, and the extra condition
                ' keeps children 1 and 3. Only child 1 meets both, so the count is 1 and ids 2, 3
                ' and 4 remain.
                query.Columns.Add(New QueryColumn With {.Table = parent, .SourceColumn = "flag", .Filter = "1"})
                Dim delete = QueryCommandBuilder.BuildCommand(query, dialect)
                Assert.Equal("1", Run(connection, delete.CountSql))
                Assert.Equal("2,3,4", Run(connection, delete.CommandSql, $"SELECT id FROM {childName} ORDER BY id"))
                ' The parent table must be left untouched by the joined delete.
                Assert.Equal("1,2", Run(connection, $"SELECT id FROM {parentName} ORDER BY id"))

                ' A two-column join keeps both columns, and an Or filter does not bypass the join.
                Run(connection, $"DELETE FROM {childName}", fillChild)
                ' The OR condition is removed, so the second part of this test depends only on the
                ' two column joins and the filters.
                query.Joins(0).AdditionalCondition = Nothing
                ' The second join also requires child.k = parent.k. Under flag 1 only child 1
                ' matches (k 1 = 1). Child 4 matches the Or filter but joins no parent (pid 2, k 1
                ' against parent k 2), so it must survive.
                query.Joins.Add(New QueryJoin With {.LeftTable = child, .LeftColumn = "k", .RightTable = parent, .RightColumn = "k"})
                query.Columns.Add(New QueryColumn With {.Table = child, .SourceColumn = "id", .OrFilter = "4"})
                delete = QueryCommandBuilder.BuildCommand(query, dialect)
                Assert.Equal("1", Run(connection, delete.CountSql))
                Assert.Equal("2,3,4", Run(connection, delete.CommandSql, $"SELECT id FROM {childName} ORDER BY id"))
            Finally
                Run(connection, $"DROP TABLE {childName}", $"DROP TABLE {parentName}")
            End Try
        End Using
    End Sub

    <Theory>
    <InlineData(CInt(DatabaseDialect.SqlServer), True)>
    <InlineData(CInt(DatabaseDialect.MicrosoftAccess), True)>
    <InlineData(CInt(DatabaseDialect.MySql), False)>
    <InlineData(CInt(DatabaseDialect.PostgreSql), False)>
    <InlineData(CInt(DatabaseDialect.SQLite), False)>
    Public Sub SelectHasTheDialectsRowLimitQuotingDistinctAndJoin(dialectValue As Integer, usesTop As Boolean)
        Dim dialect = CType(dialectValue, DatabaseDialect)
        IdentifierQuoter.QuoteOnlyWhenContainsSpaces = False
        Dim orders = DesignTable("orders", "id", "cid"), customers = DesignTable("customers", "id")
        customers.AliasName = "c"
        ' DISTINCT and a row limit of 3 are both set, so the test can check where each dialect
        ' places the limit.
        Dim query As New QueryDefinition With {.Distinct = True, .TopCount = 3}
        query.Tables.AddRange({orders, customers})
        query.Joins.Add(New QueryJoin With {.LeftTable = orders, .LeftColumn = "cid", .RightTable = customers, .RightColumn = "id", .JoinType = QueryJoinType.LeftJoin,
            .AdditionalCondition = "(c.id = 1) OR (c.id = 2)"})
        ' The second join is inserted in front, so the join carrying the extra condition is second
        ' in the list.
        query.Joins.Insert(0, New QueryJoin With {.LeftTable = orders, .LeftColumn = "id", .RightTable = customers, .RightColumn = "id", .JoinType = QueryJoinType.LeftJoin})
        query.Columns.Add(New QueryColumn With {.Table = orders, .SourceColumn = "id"})
        Dim sql = SelectSqlGenerators.ForDialect(dialect).Generate(query)
        Dim q = Function(s As String) DatabaseHelper.QuoteIdentifier(dialect, s)
        ' SqlServer and Access put TOP right after DISTINCT. The other dialects start with SELECT
        ' DISTINCT and end with LIMIT on its own last line.
        Assert.Equal(usesTop, sql.StartsWith("SELECT DISTINCT TOP 3"))
        Assert.Equal(Not usesTop, sql.StartsWith("SELECT DISTINCT") AndAlso sql.EndsWith(Environment.NewLine & "LIMIT 3"))
        Assert.Contains($"{q("orders")}.{q("id")}", sql)
        Assert.Contains("LEFT JOIN", sql)
        ' The aliased table is written as name AS alias, and its ON clause starts with the cid
        ' join pair.
        Assert.Contains($"{q("customers")} AS {q("c")} ON {q("orders")}.{q("cid")}", sql)
        ' The whole OR condition stays inside one set of parentheses within the ON, followed by
        ' AND and the other join's column pair, which is joined by the operator text from the
        ' string table.
        Assert.Contains("AND ((c.id = 1) OR (c.id = 2)) AND " & q("orders") & "." & q("id") & StringTable.ReadString(2187) & q("c") & "." & q("id"), sql)
    End Sub

    <Fact>
    Public Sub FilterFormatsBecomeConditionsOnTheColumn()
        ' Each key is a filter as typed and each value the expected condition on column x.
        ' Operator forms get the column prefixed, and "1 OR 2" becomes two equality tests in
        ' parentheses.
        Dim expected As New Dictionary(Of String, String) From {
            {"BETWEEN 1 AND 5", "x BETWEEN 1 AND 5"},
            {"IN (1, 6)", "x IN (1, 6)"},
            {">= 10", "x >= 10"},
            {"1 OR 2", "(x = 1 OR x = 2)"}}
        For Each pair In expected
            Assert.Equal(pair.Value, SqlConditionFormatter.BuildCondition("x", pair.Key, "int", DatabaseDialect.PostgreSql))
        Next
        Assert.Equal("x LIKE 'ab%'", SqlConditionFormatter.BuildCondition("x", "LIKE 'ab%'", "varchar", DatabaseDialect.PostgreSql))
        ' A comma inside a quoted value of an IN list does not split the value.
        Assert.Equal("x IN ('a, b', 'c')", SqlConditionFormatter.BuildCondition("x", "IN ('a, b', c)", "varchar", DatabaseDialect.PostgreSql))
        ' A value that merely starts with an operator word is a value, not the operator.
        Assert.Equal("x = 'India'", SqlConditionFormatter.BuildCondition("x", "India", "varchar", DatabaseDialect.PostgreSql))
    End Sub

End Class
