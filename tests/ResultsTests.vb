Imports System.IO

Public Class ResultsTests

    ''' <summary>
    ''' Picks a connection string per dialect. MySql and PostgreSql go to the test database on a
    ''' local server. Any other dialect gets a SQLite file in the temp folder, named with a fresh
    ''' GUID, so each call makes a separate database file.
    ''' </summary>
    Private Shared Function Connect(dialect As DatabaseDialect) As ConnectionInfo
        Dim cs As String
        Select Case dialect
            Case DatabaseDialect.MySql : cs = "Server=127.0.0.1;Port=3306;Database=qd_test;Uid=qd;Pwd=qd;SslMode=None"
            Case DatabaseDialect.PostgreSql : cs = "Host=127.0.0.1;Port=5432;Database=qd_test;Username=qd;Password=qd"
            Case Else : cs = "Data Source=" & Path.Combine(Path.GetTempPath(), "res_" & Guid.NewGuid().ToString("N") & ".db")
        End Select
        Return New ConnectionInfo With {.Dialect = dialect, .ConnectionString = cs}
    End Function

    ''' <summary>Creates a keyed table with rows (1, a) and (2, b), runs the test on it and drops it.</summary>
    Private Shared Async Function WithTable(dialectName As String, test As Func(Of ConnectionInfo, String, String, Task)) As Task
        ' The dialect arrives as text from InlineData and is parsed by enum member name. A name
        ' that is not a DatabaseDialect member throws here, before any table exists.
        Dim dialect = CType([Enum].Parse(GetType(DatabaseDialect), dialectName), DatabaseDialect)
        Dim conn = Connect(dialect)
        Dim q = Function(s As String) DatabaseHelper.QuoteIdentifier(dialect, s)
        ' Eight hex characters of a new GUID keep table names apart between runs that share one
        ' server database, for example "res_1a2b3c4d".
        Dim name = "res_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Identifiers go through the program's quoting, as the updater's SQL does.
        DatabaseHelper.ExecuteCommand(conn, $"CREATE TABLE {q(name)} ({q("id")} INTEGER PRIMARY KEY, {q("name")} VARCHAR(50))")
        ' The Try opens after CREATE, so the DROP in Finally runs when the insert or the test
        ' fails. It does not run when the create itself fails.
        Try
            DatabaseHelper.ExecuteCommand(conn, $"INSERT INTO {q(name)} VALUES (1, 'a'), (2, 'b')")
            ' The test gets the connection, the bare table name and a select ordered by the first
            ' column, so rows come back as id 1 and then id 2 in every dialect.
            Await test(conn, name, $"SELECT {q("id")} AS id, {q("name")} AS name FROM {q(name)} ORDER BY 1")
        Finally
            DatabaseHelper.ExecuteCommand(conn, $"DROP TABLE {q(name)}")
            ' Only SQLite leaves a file behind. Connect built its string as "Data Source=" plus a
            ' path, so cutting that prefix off gives the path back.
            If dialect = DatabaseDialect.SQLite Then File.Delete(conn.ConnectionString.Substring("Data Source=".Length))
        End Try
    End Function

    ''' <summary>
    ''' Wraps each schema table in a new QueryTable, in argument order, so the tables stand as a
    ''' design built on the canvas. No joins or columns are added.
    ''' </summary>
    Private Shared Function DesignedQuery(ParamArray tables As TableInfo()) As QueryDefinition
        Dim query As New QueryDefinition()
        query.Tables.AddRange(tables.Select(Function(t) New QueryTable With {.SchemaTable = t}))
        Return query
    End Function

    ''' <summary>
    ''' Builds a table with columns id and name. hasKey decides whether id is marked as primary key;
    ''' the keyless read-only case below passes False.
    ''' </summary>
    Private Shared Function KeyedTable(name As String, hasKey As Boolean) As TableInfo
        Dim table As New TableInfo With {.Name = name}
        table.Columns.Add(New ColumnInfo With {.Name = "id", .IsPrimaryKey = hasKey})
        table.Columns.Add(New ColumnInfo With {.Name = "name"})
        Return table
    End Function

    <Theory>
    <InlineData("MySql")>
    <InlineData("PostgreSql")>
    <InlineData("SQLite")>
    Public Async Function SelectRunsAndCancelStopsIt(dialect As String) As Task
        Await WithTable(dialect, Async Function(conn, name, sql)
                                     ' An uncancelled run must return both seeded rows in key
                                     ' order.
                                     Dim dt = Await New CancellableQuery().GetDataTableAsync(conn, sql)
                                     Assert.Equal({"1:a", "2:b"}, dt.Rows.Cast(Of DataRow)().Select(Function(r) $"{r("id")}:{r("name")}"))
                                     Dim cancelled As New CancellableQuery()
                                     ' Cancel is called before the query starts. The pending
                                     ' request must make GetDataTableAsync throw
                                     ' OperationCanceledException rather than return rows.
                                     cancelled.Cancel()
                                     Await Assert.ThrowsAsync(Of OperationCanceledException)(Function() cancelled.GetDataTableAsync(conn, sql))
                                 End Function)
    End Function

    <Theory>
    <InlineData("MySql")>
    <InlineData("PostgreSql")>
    <InlineData("SQLite")>
    Public Async Function EditsOfOneKeyedTableAreSaved(dialect As String) As Task
        Await WithTable(dialect, Async Function(conn, name, sql)
                                     Dim dt = Await New CancellableQuery().GetDataTableAsync(conn, sql)
                                     ' The design names the same table with id as key. If CanEdit
                                     ' is false, ReadOnlyReason serves as the assertion message.
                                     Dim binding = PreviewBuilder.Build(conn, DesignedQuery(KeyedTable(name, True)), dt, sql)
                                     Assert.True(binding.CanEdit, binding.ReadOnlyReason)
                                     ' One modify, one delete and one insert make three row
                                     ' changes, so UpdateTable is expected to report 3.
                                     dt.Rows(0)("name") = "x"
                                     dt.Rows(1).Delete()
                                     dt.Rows.Add(3, "c")
                                     Assert.Equal(3, DataTableUpdater.UpdateTable(binding, dt))
                                     ' A fresh query reads the rows back, so the check reflects
                                     ' what the database stored: row 1 renamed, row 2 gone, row 3
                                     ' added.
                                     Dim back = Await New CancellableQuery().GetDataTableAsync(conn, sql)
                                     Assert.Equal({"1:x", "3:c"}, back.Rows.Cast(Of DataRow)().Select(Function(r) $"{r("id")}:{r("name")}"))
                                 End Function)
    End Function

    <Fact>
    Public Sub JoinedTypedOrKeylessResultsAreReadOnlyWithReason()
        Dim dt As New DataTable()
        dt.Columns.Add("id") : dt.Columns.Add("name")
        Dim joined = DesignedQuery(KeyedTable("a", True), KeyedTable("b", True))
        joined.Joins.Add(New QueryJoin With {.LeftTable = joined.Tables(0), .LeftColumn = "id", .RightTable = joined.Tables(1), .RightColumn = "id"})
        ' An empty ConnectionInfo and empty SQL are enough here, because the two-table join alone
        ' makes the result read-only.
        Dim binding = PreviewBuilder.Build(New ConnectionInfo(), joined, dt, "")
        Assert.False(binding.CanEdit)
        Assert.Contains("more than one table", binding.ReadOnlyReason)
        ' With no design (Nothing) the source is reported as not known, even though the SQL text
        ' names a table.
        Assert.Contains("not known", PreviewBuilder.Build(New ConnectionInfo(), Nothing, dt, "select id, name from a").ReadOnlyReason)
        Assert.Contains("key", PreviewBuilder.Build(New ConnectionInfo(), DesignedQuery(KeyedTable("a", False)), dt, "").ReadOnlyReason)
    End Sub

    <Fact>
    Public Sub CsvQuotesAndHtmlEncodes()
        Dim dt As New DataTable()
        dt.Columns.Add("a") : dt.Columns.Add("b<")
        ' The values hold a comma, double quotes and angle brackets, so both the CSV quoting and
        ' the HTML encoding are exercised.
        dt.Rows.Add("x,y", "say ""hi"" <b>")
        Dim crlf = Microsoft.VisualBasic.ControlChars.CrLf
        ' Only fields holding the delimiter or a quote are wrapped in quotes, and inner quotes are
        ' doubled. The header "b<" stays bare, and every row, the last included, ends with CRLF.
        Assert.Equal("a,b<" & crlf & """x,y"",""say """"hi"""" <b>""" & crlf, ResultExport.ToDelimited(dt, ","c))
        ' In HTML, header and cell text are both encoded ("<" to "&lt;", quote to "&quot;"). The
        ' commas stay as they are, and no line breaks are written.
        Assert.Equal("<table><tr><th>a</th><th>b&lt;</th></tr><tr><td>x,y</td><td>say &quot;hi&quot; &lt;b&gt;</td></tr></table>", ResultExport.ToHtml(dt))
    End Sub

End Class
