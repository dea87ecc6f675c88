Imports IxviVik

''' <summary>
''' Maps a DatabaseDialect value to a new schema reader and returns it as an IKeyValueStore, so
''' callers use one interface whatever the database. Every call builds a fresh instance, and nothing
''' is cached or shared between calls.
''' </summary>
Module SchemaReaderFactory

    ''' <summary>
    ''' Each supported dialect gets its own reader. Any other value throws NotSupportedException,
    ''' which names the dialect.
    ''' </summary>
    Public Function CreateSchemaReader(dialect As DatabaseDialect) As IKeyValueStore
        Select Case dialect
            Case DatabaseDialect.SqlServer
                Return New SqlServerSchemaReader()
            ' Access databases are read through the OleDb reader.
            Case DatabaseDialect.MicrosoftAccess
                Return New OleDbSchemaReader()
            Case DatabaseDialect.MySql
                Return New MySqlSchemaProvider()
            Case DatabaseDialect.PostgreSql
                Return New PostgreSqlSchemaProvider()
            Case DatabaseDialect.SQLite
                Return New SqliteSchemaProvider()
            Case DatabaseDialect.Odbc
                Return New OdbcSchemaReader()
            ' This also catches integers cast to DatabaseDialect that match no named member.
            Case Else
                Throw New NotSupportedException("Dialect not supported " & dialect.ToString)
        End Select
    End Function

End Module
