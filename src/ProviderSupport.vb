Imports System.Data.SQLite
Imports MySql.Data.MySqlClient
Imports Npgsql
Imports IxviVik

''' <summary>
''' Reads MySQL metadata in three passes (tables, then columns, then foreign keys) over a single
''' open connection.
''' </summary>
Friend NotInheritable Class MySqlSchemaProvider
    Inherits SchemaReaderBase

    ''' <summary>
    ''' Opening the connection first means a bad connection string or an unreachable server
    ''' throws here instead of returning text.
    ''' </summary>
    Public Overrides Function DescribeConnection(connectionString As String) As String
        Using connection As New MySqlConnection(connectionString)
            connection.Open()
            Return connection.DataSource & StringTable.ReadString(3561) & connection.Database
        End Using
    End Function

    Public Overrides Sub CheckQuery(connectionString As String, sql As String)
        Using connection As New MySqlConnection(connectionString)
            ' Whitespace is trimmed before the trailing semicolons, so "SELECT 1; " becomes
            ' "SELECT 1" before the prefix is added.
            Using command As New MySqlCommand(StringTable.ReadString(7648) & sql.Trim().TrimEnd(";"c), connection)
                connection.Open()

                ' No rows are read. The command runs only so that a server error surfaces as
                ' an exception to the caller.
                Using reader As MySqlDataReader = command.ExecuteReader()

                End Using
            End Using
        End Using
    End Sub

    Public Overrides Function ReadSchema(connectionString As String) As DatabaseSchema
        Dim schema As New DatabaseSchema()
        Using connection As New MySqlConnection(connectionString)
            connection.Open()

            Using command As New MySqlCommand(StringTable.ReadString(7665), connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        schema.Tables.Add(New TableInfo() With {
                                       .SchemaName = reader.GetString(0),
                                     .Name = reader.GetString(1),
                                     .IsView = reader.GetString(2) = StringTable.ReadString(7299)
                                 })
                    End While
                End Using
            End Using

            Using command As New MySqlCommand(StringTable.ReadString(7911), connection)
                Using reader = command.ExecuteReader()

                    While reader.Read()
                        ' Columns attach to tables loaded by the previous query. Rows whose
                        ' schema and table are not found are dropped, so the table query must
                        ' run first.
                        Dim tableMeta As TableInfo = schema.FindTable(reader.GetString(0), reader.GetString(1))
                        If tableMeta IsNot Nothing Then
                            ' Column 6 holds the key text. Any non-blank value marks the
                            ' column as indexed, and only one specific value marks it as
                            ' primary key. IsGenerated is true if column 7 contains the marker
                            ' or column 8 is non-empty.
                            tableMeta.Columns.Add(New ColumnInfo() With {
                        .Name = reader.GetString(2),
                                             .DataType = reader.GetString(3),
                                             .DisplayDataType = DialectFunctionMapper.ConvertTypeToDialect(DatabaseDialect.MySql, reader.GetString(3)),
                        .CharacterMaximumLength = ReadNullableInt(reader, 9),
                        .IsNullable = reader.GetString(4) = StringTable.ReadString(8401),
                        .Ordinal = reader.GetInt32(5),
                        .IsPrimaryKey = reader.GetString(6) = StringTable.ReadString(8408),
                        .IsIndexed = Not String.IsNullOrWhiteSpace(reader.GetString(6)),
                                             .IsIdentity = Not reader.IsDBNull(7) AndAlso reader.GetString(7).IndexOf(StringTable.ReadString(8415), StringComparison.OrdinalIgnoreCase) >= 0,
                                             .IsGenerated = (Not reader.IsDBNull(7) AndAlso reader.GetString(7).IndexOf(StringTable.ReadString(8444), StringComparison.OrdinalIgnoreCase) >= 0) OrElse (Not reader.IsDBNull(8) AndAlso reader.GetString(8).Length > 0)
                                             })
                        End If
                    End While

                End Using
            End Using

            ' Foreign keys are not checked against the loaded tables, so they may name tables
            ' missing from schema.Tables.
            Using command As New MySqlCommand(StringTable.ReadString(8463), connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        schema.Relations.Add(New ForeignKeyRelation() With {
                                       .Name = reader.GetString(0),
                                       .ParentSchema = reader.GetString(1),
                                       .ParentTable = reader.GetString(2),
                                       .ParentColumn = reader.GetString(3),
                                       .ChildSchema = reader.GetString(4),
                                       .ChildTable = reader.GetString(5),
                                       .ChildColumn = reader.GetString(6)
                                 })
                    End While
                End Using
            End Using

        End Using
        Return schema
    End Function
End Class

''' <summary>
''' PostgreSQL reader. It adds a separate index pass after the columns are loaded.
''' </summary>
Friend NotInheritable Class PostgreSqlSchemaProvider
    Inherits SchemaReaderBase

    Public Overrides Function DescribeConnection(connectionString As String) As String
        Using connection As New NpgsqlConnection(connectionString)
            connection.Open()
            Return connection.Host & StringTable.ReadString(3561) & connection.Database
        End Using
    End Function

    Public Overrides Sub CheckQuery(connectionString As String, sql As String)
        Using connection As New NpgsqlConnection(connectionString)
            Using command As New NpgsqlCommand(StringTable.ReadString(7648) & sql.Trim().TrimEnd(";"c), connection)
                connection.Open()

                Using reader As NpgsqlDataReader = command.ExecuteReader()

                End Using
            End Using
        End Using
    End Sub

    Public Overrides Function ReadSchema(connectionString As String) As DatabaseSchema

        Dim schema As New DatabaseSchema()
        Using connection As New NpgsqlConnection(connectionString)
            connection.Open()

            Using command As New NpgsqlCommand(StringTable.ReadString(8937), connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        schema.Tables.Add(New TableInfo() With {
                                       .SchemaName = reader.GetString(0),
                                     .Name = reader.GetString(1),
                                     .IsView = reader.GetString(2) = StringTable.ReadString(7299)
                                 })
                    End While
                End Using
            End Using

            Using command As New NpgsqlCommand(StringTable.ReadString(9273), connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim tableMeta As TableInfo = schema.FindTable(reader.GetString(0), reader.GetString(1))
                        If tableMeta IsNot Nothing Then
                            ' PostgreSQL can return the same column name more than once for a
                            ' table. Only the first row per name (compared case-insensitively)
                            ' is kept, and later duplicates are skipped.
                            If tableMeta.Columns.Find(Function(c) String.Equals(c.Name, reader.GetString(2), StringComparison.OrdinalIgnoreCase)) Is Nothing Then
                                tableMeta.Columns.Add(New ColumnInfo() With {
                                             .Name = reader.GetString(2),
                                             .DataType = reader.GetString(3),
                                             .DisplayDataType = DialectFunctionMapper.ConvertTypeToDialect(DatabaseDialect.PostgreSql, reader.GetString(3)),
                                          .CharacterMaximumLength = ReadNullableInt(reader, 9),
                                .IsNullable = reader.GetString(4) = StringTable.ReadString(8401),
                                .Ordinal = reader.GetInt32(5),
                                .IsPrimaryKey = reader.GetInt32(6) = 1,
                                .IsIndexed = reader.GetInt32(6) = 1,
                                .IsIdentity = (Not reader.IsDBNull(7) AndAlso reader.GetString(7) = StringTable.ReadString(8401)),
                                .IsGenerated = (Not reader.IsDBNull(8) AndAlso reader.GetString(8) <> StringTable.ReadString(10563))
                                             })
                            End If
                        End If
                    End While
                End Using
            End Using

            ' This must run after the column query. It only sets IsIndexed on columns that
            ' already exist, so index rows for tables or columns that were not loaded are
            ' ignored. Before this pass, IsIndexed equals the primary-key flag.
            Using command As New NpgsqlCommand(StringTable.ReadString(10574), connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim tableMeta As TableInfo = schema.FindTable(reader.GetString(0), reader.GetString(1))
                        If tableMeta IsNot Nothing Then
                            Dim columnMeta As ColumnInfo = tableMeta.Columns.Find(Function(c) String.Equals(c.Name, reader.GetString(2), StringComparison.OrdinalIgnoreCase))
                            If columnMeta IsNot Nothing Then
                                columnMeta.IsIndexed = True
                            End If
                        End If
                    End While
                End Using
            End Using

            ' Relations are added as returned and are not checked against the loaded tables.
            Using command As New NpgsqlCommand(StringTable.ReadString(11216), connection)
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        schema.Relations.Add(New ForeignKeyRelation() With {
                                       .Name = reader.GetString(0),
                                       .ParentSchema = reader.GetString(1),
                                       .ParentTable = reader.GetString(2),
                                       .ParentColumn = reader.GetString(3),
                                       .ChildSchema = reader.GetString(4),
                                       .ChildTable = reader.GetString(5),
                                       .ChildColumn = reader.GetString(6)
                                 })
                    End While
                End Using
            End Using

        End Using

        Return schema
    End Function
End Class

''' <summary>
''' SQLite reader. Each table's names are quoted through SQLiteName before being placed into
''' per-table commands.
''' </summary>
Friend NotInheritable Class SqliteSchemaProvider
    Inherits SchemaReaderBase

    Public Overrides Function DescribeConnection(connectionString As String) As String
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            ' SQLite reports only the data source, with no separate database name.
            Return connection.DataSource
        End Using
    End Function

    Public Overrides Sub CheckQuery(connectionString As String, sql As String)
        Using connection As New SQLiteConnection(connectionString)

            Using command As New SQLiteCommand(StringTable.ReadString(12138) & sql.Trim().TrimEnd(";"c), connection)
                connection.Open()

                Using reader As SQLiteDataReader = command.ExecuteReader()

                End Using
            End Using
        End Using
    End Sub

    Public Overrides Function ReadSchema(connectionString As String) As DatabaseSchema

        Dim schema As New DatabaseSchema()
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()

            Using command As New SQLiteCommand(StringTable.ReadString(12177), connection)
                Using reader As SQLiteDataReader = command.ExecuteReader()

                    While reader.Read()
                        schema.Tables.Add(New TableInfo() With {
                                     .Name = reader.GetString(0),
                                     .IsView = reader.GetString(1) = StringTable.ReadString(12397)
                                 })
                    End While
                End Using
            End Using

            ' SQLite's table list carries no schema name, so columns, indexes and relations
            ' are loaded per table inside this loop.
            For Each tableMeta As TableInfo In schema.Tables
                Using command As New SQLiteCommand(StringTable.ReadString(12406) & SQLiteName(tableMeta.Name) & StringTable.ReadString(2127), connection)
                    Using reader As SQLiteDataReader = command.ExecuteReader()

                        While reader.Read()
                            Dim declaredType As String = ReadString(reader, 2)
                            ' Column 0 is zero-based and Ordinal is stored one-based, so the
                            ' first column (0) gets Ordinal 1. A value above 0 in column 5
                            ' marks the column as part of the primary key. IsGenerated is read
                            ' only when the result has more than six columns and is False
                            ' otherwise.
                            tableMeta.Columns.Add(New ColumnInfo() With {
                                             .Ordinal = reader.GetInt32(0) + 1,
                                             .Name = reader.GetString(1),
                                             .DataType = declaredType,
                                             .DisplayDataType = DialectFunctionMapper.ConvertTypeToDialect(DatabaseDialect.SQLite, declaredType),
                                             .CharacterMaximumLength = ParseTopCount(declaredType),
                                .IsNullable = reader.GetInt32(3) = 0,
                                .IsPrimaryKey = reader.GetInt32(5) > 0,
                                .IsIndexed = reader.GetInt32(5) > 0,
                                             .IsIdentity = reader.GetInt32(5) > 0 AndAlso String.Equals(declaredType.Trim(), StringTable.ReadString(12445), StringComparison.OrdinalIgnoreCase),
                                             .IsGenerated = If(reader.FieldCount > 6 AndAlso Not reader.IsDBNull(6), (Convert.ToInt32(reader.GetValue(6)) > 0), False)
                        })
                        End While
                    End Using
                End Using

                ' Views keep the columns just loaded but skip the index and foreign-key
                ' queries.
                If tableMeta.IsView Then
                    Continue For
                End If

                Dim indexNames As New List(Of String)()
                Using command As New SQLiteCommand(StringTable.ReadString(12460) & SQLiteName(tableMeta.Name) & StringTable.ReadString(2127), connection)
                    Using reader = command.ExecuteReader()

                        While reader.Read()
                            If Not reader.IsDBNull(1) Then
                                indexNames.Add(reader.GetString(1))
                            End If
                        End While
                    End Using
                End Using

                ' The index names are collected first and queried afterwards. This closes the
                ' index-list reader before more commands run on the same connection.
                For Each indexName As String In indexNames
                    Using command As New SQLiteCommand(StringTable.ReadString(12497) & SQLiteName(indexName) & StringTable.ReadString(2127), connection)
                        Using reader = command.ExecuteReader()

                            While reader.Read()
                                If Not reader.IsDBNull(2) Then
                                    ' Index rows with a null column name are skipped. The
                                    ' remaining rows are matched to this table's columns
                                    ' case-insensitively, and names not found are ignored.
                                    Dim columnMeta As ColumnInfo = tableMeta.Columns.Find(Function(c) String.Equals(c.Name, reader.GetString(2), StringComparison.OrdinalIgnoreCase))
                                    If columnMeta IsNot Nothing Then
                                        columnMeta.IsIndexed = True
                                    End If
                                End If
                            End While
                        End Using
                    End Using
                Next

                Using command As New SQLiteCommand(StringTable.ReadString(12534) & SQLiteName(tableMeta.Name) & StringTable.ReadString(2127), connection)
                    Using reader As SQLiteDataReader = command.ExecuteReader()
                        While reader.Read()
                            ' The relation name is built only from the table name and the id
                            ' in column 0. Every row that shares an id gets the same Name, for
                            ' example one row per column of a multi-column key. ParentSchema
                            ' and ChildSchema are left unset.
                            schema.Relations.Add(New ForeignKeyRelation() With {
                                           .Name = StringTable.ReadString(12583) + tableMeta.Name + StringTable.ReadString(12590) + reader.GetInt32(0).ToString(),
                                           .ParentTable = reader.GetString(2),
                                           .ParentColumn = reader.GetString(4),
                                           .ChildTable = tableMeta.Name,
                                           .ChildColumn = reader.GetString(3)
                                     })
                        End While
                    End Using
                End Using
            Next
        End Using

        Return schema
    End Function

    ''' <summary>
    ''' Wraps the name in the delimiter read from the string table, after substituting every
    ''' occurrence of that delimiter inside the name. Every table and index name placed into the
    ''' per-table commands goes through here.
    ''' </summary>
    Private Shared Function SQLiteName(s As String) As String
        Return StringTable.ReadString(12593) & s.Replace(StringTable.ReadString(12593), StringTable.ReadString(12596)) & StringTable.ReadString(12593)
    End Function
End Class
