Imports System.IO

Public Class DataTransferTests

    Private Shared ReadOnly MySql As New ConnectionInfo With {.Dialect = DatabaseDialect.MySql, .ConnectionString = "Server=127.0.0.1;Port=3306;Database=qd_test;Uid=qd;Pwd=qd;SslMode=None"}
    Private Shared ReadOnly Postgres As New ConnectionInfo With {.Dialect = DatabaseDialect.PostgreSql, .ConnectionString = "Host=127.0.0.1;Port=5432;Database=qd_test;Username=qd;Password=qd"}

    ''' <summary>Runs the test on a new SQLite file holding table t (and index ix when keyed) with the given rows, then drops t wherever it went.</summary>
    Private Shared Sub WithSource(keyed As Boolean, rows As String, test As Action(Of ConnectionInfo, String, String))
        ' Eight hex digits from a new GUID make the file, table and index names unique per run, so
        ' a table left behind on the shared servers cannot clash with this one.
        Dim suffix = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim dbFile = Path.Combine(Path.GetTempPath(), "dt_" & suffix & ".db")
        Dim sqlite As New ConnectionInfo With {.Dialect = DatabaseDialect.SQLite, .ConnectionString = "Data Source=" & dbFile}
        Dim q = Function(c As ConnectionInfo, s As String) DatabaseHelper.QuoteIdentifier(c.Dialect, s)
        Dim table = "dt_" & suffix
        ' Identifiers go through the program's quoting, as the transfer's SQL does.
        DatabaseHelper.ExecuteCommand(sqlite, If(keyed, $"CREATE TABLE {q(sqlite, table)} ({q(sqlite, "id")} INTEGER PRIMARY KEY, {q(sqlite, "name")} VARCHAR(50), {q(sqlite, "note")} VARCHAR(20))",
                                                 $"CREATE TABLE {q(sqlite, table)} ({q(sqlite, "name")} VARCHAR(50))"))
        If keyed Then DatabaseHelper.ExecuteCommand(sqlite, $"CREATE INDEX {q(sqlite, "ix" & suffix)} ON {q(sqlite, table)} ({q(sqlite, "name")})")
        ' The rows text is pasted in as the literal VALUES list, so callers write SQL tuples such
        ' as (1, 'O''Brien', NULL).
        DatabaseHelper.ExecuteCommand(sqlite, $"INSERT INTO {q(sqlite, table)} VALUES {rows}")
        Try
            test(sqlite, table, "ix" & suffix)
        Finally
            ' The drops run on both servers whether or not the test passed. IF EXISTS keeps a drop
            ' from failing on a server where the test never created the table.
            For Each server In {MySql, Postgres}
                DatabaseHelper.ExecuteCommand(server, $"DROP TABLE IF EXISTS {q(server, table)}")
            Next
            File.Delete(dbFile)
        End Try
    End Sub

    Private Shared Function Rows(connection As ConnectionInfo, table As String) As String()
        Dim data = DataAccessHelper.ExecuteDataTable(connection, "SELECT * FROM " & DatabaseHelper.QuoteIdentifier(connection.Dialect, table) & " ORDER BY 1")
        ' Each row becomes its fields joined by |, with DBNull written as NULL, and ORDER BY 1
        ' gives the arrays a fixed order. For example, the row (1, O'Brien, null) becomes
        ' 1|O'Brien|NULL.
        Return data.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(TypeOf v Is DBNull, "NULL", v.ToString())))).ToArray()
    End Function

    <Fact>
    Public Sub CopiesKeyIndexNullAndQuoteFromSQLiteThroughMariaDbToPostgreSql()
        WithSource(True, "(1, 'O''Brien', NULL), (2, 'b', 'x')",
            Sub(sqlite, table, indexName)
                DatabaseHelper.ExecuteCommand(sqlite, "CREATE VIEW dt_view AS SELECT 1 AS one")
                ' The view just created is not counted, so only the table is listed.
                Assert.Equal(1, DataTransfer.GetTableNames(sqlite).Count())
                Dim reported As New List(Of String)
                ' The second hop reads from the MySql connection what the first hop wrote there,
                ' so the key, the index, the null and the quote must all survive two copies.
                For Each hop In {({sqlite, MySql}), ({MySql, Postgres})}
                    Dim result = DataTransfer.CopyTable(hop(0), hop(1), table, table, AccessMode.ReadOnly, Sub(done, status) reported.Add(done & " " & status))
                    Assert.Equal({2, 1}, {result.RowsCopied, result.IndexesCreated})
                    Assert.True(result.TableCreated)
                Next
                ' The progress callback ran once per hop, each time with 2 and 2.
                Assert.Equal({"2 2", "2 2"}, reported)
                Assert.Equal({"1|O'Brien|NULL", "2|b|x"}, Rows(Postgres, table))
                Dim definition = DataTransfer.ReadDefinition(Postgres, table)
                Assert.Equal({True, False, False}, definition.Columns.Select(Function(c) c.IsPrimaryKey))
                Dim index = definition.Indexes.Single(Function(i) Not i.IsPrimaryKey)
                Assert.Equal({definition.Columns(1).Name}, index.Columns)
                ' After both hops the index covers the second column, name, and its name still
                ' contains the source index's name.
                Assert.Contains(indexName, index.Name)
            End Sub)
    End Sub

    <Fact>
    Public Sub AppendAddsAndReplaceEmptiesTheTargetFirst()
        WithSource(False, "('a'), ('b')",
            Sub(sqlite, table, indexName)
                Dim copy = Function(mode As AccessMode) DataTransfer.CopyTable(sqlite, MySql, table, table, mode, Sub(done, status)
                                                                                                              End Sub)
                Assert.True(copy(AccessMode.ReadOnly).TableCreated)
                Dim again = copy(AccessMode.ReadOnly)
                ' A second read-only copy finds the table already present, so nothing is created
                ' and the rows are appended, which leaves each value twice.
                Assert.False(again.TableCreated)
                Assert.Equal({"a", "a", "b", "b"}, Rows(MySql, table))
                ' ReadWrite empties the table before copying, so only the two source rows remain.
                Assert.Equal(2, copy(AccessMode.ReadWrite).RowsCopied)
                Assert.Equal({"a", "b"}, Rows(MySql, table))
            End Sub)
    End Sub

End Class
