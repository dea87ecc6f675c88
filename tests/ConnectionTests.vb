Imports System.IO

Public Class ConnectionTests

    ' The Test button of the connection dialog: the dialect's schema reader opens the connection
    ' and names it, and a wrong password or a missing database fails.
    <Theory>
    <InlineData(CInt(DatabaseDialect.MySql), "Server=127.0.0.1;Port=3306;Database=qd_test;Uid=qd;Pwd=qd;SslMode=None", "Server=127.0.0.1;Port=3306;Database=qd_test;Uid=qd;Pwd=wrong;SslMode=None")>
    <InlineData(CInt(DatabaseDialect.PostgreSql), "Host=127.0.0.1;Port=5432;Database=qd_test;Username=qd;Password=qd", "Host=127.0.0.1;Port=5432;Database=qd_missing;Username=qd;Password=qd")>
    <InlineData(CInt(DatabaseDialect.Odbc), "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=qd_test;Uid=qd;Pwd=qd", "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3306;Database=qd_test;Uid=qd;Pwd=wrong")>
    <InlineData(CInt(DatabaseDialect.SQLite), "Data Source={0}", "Data Source=/qd_missing/folder/x.db")>
    Public Sub TestConnectionNamesTheDatabaseOrFails(dialect As Integer, good As String, bad As String)
        Dim file = Path.Combine(Path.GetTempPath(), "qd_conn_" & Guid.NewGuid().ToString("N") & ".db")
        Dim reader = SchemaReaderFactory.CreateSchemaReader(CType(dialect, DatabaseDialect))
        Assert.False(String.IsNullOrWhiteSpace(reader.GetValue(good.Replace("{0}", file))))
        Assert.ThrowsAny(Of Exception)(Function() reader.GetValue(bad))
        IO.File.Delete(file)
    End Sub

End Class
