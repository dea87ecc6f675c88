Imports System.Data.Common
Imports IxviVik

''' <summary>
''' Copies tables between two connections for the copy wizard: reads the source table's structure,
''' creates the target table and its indexes when missing, then copies the rows in one transaction.
''' </summary>
Friend NotInheritable Class DataTransfer

    Private Sub New()
    End Sub

    ''' <summary>The user tables (no views) of the connection's database, from the provider's Tables collection.</summary>
    Public Shared Function GetTableNames(connection As ConnectionInfo) As IEnumerable(Of String)
        Using db = DatabaseHelper.CreateConnection(connection)
            db.Open()
            ' Providers call a plain table "BASE TABLE", "TABLE" or "table"; views and system tables have other types.
            Return db.GetSchema("Tables").Rows.Cast(Of DataRow)().Where(Function(row) {"BASE TABLE", "TABLE"}.Contains(row("TABLE_TYPE").ToString().ToUpperInvariant())).Select(Function(row) row("TABLE_NAME").ToString()).OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Copies every row of sourceTable into targetTable, creating the target with the source's
    ''' columns, primary key and indexes when it cannot be selected from. AccessMode.ReadWrite
    ''' (the wizard's replace) empties the target first; AccessMode.ReadOnly appends. Progress gets
    ''' the rows done so far, as a number and as the status text.
    ''' </summary>
    Public Shared Function CopyTable(source As ConnectionInfo, target As ConnectionInfo, sourceTable As String, targetTable As String, mode As AccessMode, progress As Action(Of Integer, String)) As BulkLoadResult
        Dim result As New BulkLoadResult()
        Dim definition = ReadDefinition(source, sourceTable)
        Dim q As Func(Of String, String) = Function(name) DatabaseHelper.QuoteIdentifier(target.Dialect, name)
        Dim targetName = q(targetTable)
        Using sourceDb = DatabaseHelper.CreateConnection(source), targetDb = DatabaseHelper.CreateConnection(target)
            sourceDb.Open()
            targetDb.Open()
            ' A target that cannot be selected from is taken as missing.
            Try
                NewCommand(targetDb, Nothing, "SELECT * FROM " & targetName & " WHERE 1=0").ExecuteReader().Dispose()
            Catch ex As DbException
                result.TableCreated = True
            End Try
            ' DDL runs before the transaction, as MySQL commits any open transaction on it.
            If result.TableCreated Then
                Dim columns = definition.Columns.Select(Function(column) q(column.Name) & " " & MapType(target.Dialect, column) & If(column.AllowNull, "", " NOT NULL")).ToList()
                Dim key = definition.Columns.Where(Function(column) column.IsPrimaryKey).Select(Function(column) q(column.Name)).ToList()
                If key.Count > 0 Then columns.Add("PRIMARY KEY (" & String.Join(", ", key) & ")")
                NewCommand(targetDb, Nothing, "CREATE TABLE " & targetName & " (" & String.Join(", ", columns) & ")").ExecuteNonQuery()
                For Each index In definition.Indexes.Where(Function(i) Not i.IsPrimaryKey)
                    NewCommand(targetDb, Nothing, "CREATE " & If(index.IsUnique, "UNIQUE ", "") & "INDEX " & q(index.Name) & " ON " & targetName & " (" & String.Join(", ", index.Columns.Select(q)) & ")").ExecuteNonQuery()
                    result.IndexesCreated += 1
                Next
            End If

            Dim insertSql = "INSERT INTO " & targetName & " (" & String.Join(", ", definition.Columns.Select(Function(column) q(column.Name))) & ") VALUES (" & String.Join(", ", definition.Columns.Select(Function(column, i) "@p" & i)) & ")"
            Using transaction = targetDb.BeginTransaction(), reader = NewCommand(sourceDb, Nothing, "SELECT * FROM " & DatabaseHelper.QuoteIdentifier(source.Dialect, sourceTable)).ExecuteReader()
                If mode = AccessMode.ReadWrite Then NewCommand(targetDb, transaction, "DELETE FROM " & targetName).ExecuteNonQuery()
                Dim values(reader.FieldCount - 1) As Object
                While reader.Read()
                    reader.GetValues(values)
                    NewCommand(targetDb, transaction, insertSql, values).ExecuteNonQuery()
                    result.RowsCopied += 1
                    If result.RowsCopied Mod 100 = 0 Then progress(result.RowsCopied, result.RowsCopied.ToString(Globalization.CultureInfo.CurrentCulture))
                End While
                transaction.Commit()
            End Using
        End Using
        progress(result.RowsCopied, result.RowsCopied.ToString(Globalization.CultureInfo.CurrentCulture))
        Return result
    End Function

    ''' <summary>
    ''' A table's columns (type, nullability, key) from an empty SELECT's schema table, and its
    ''' indexes from the dialect's index catalog (MySQL, PostgreSQL and SQLite; none for others).
    ''' </summary>
    Friend Shared Function ReadDefinition(connection As ConnectionInfo, tableName As String) As TableDefinition
        Dim definition As New TableDefinition With {.TableName = tableName}
        Dim quoted = DatabaseHelper.QuoteIdentifier(connection.Dialect, tableName)
        Dim number = Function(value As Object) If(TypeOf value Is DBNull, 0, CInt(value))
        Using db = DatabaseHelper.CreateConnection(connection)
            db.Open()
            Using reader = NewCommand(db, Nothing, "SELECT * FROM " & quoted & " WHERE 1=0").ExecuteReader(CommandBehavior.KeyInfo Or CommandBehavior.SchemaOnly)
                Dim schema = reader.GetSchemaTable()
                For ordinal = 0 To reader.FieldCount - 1
                    Dim row = schema.Rows(ordinal)
                    definition.Columns.Add(New ColumnDefinition With {.Name = reader.GetName(ordinal), .DataType = reader.GetFieldType(ordinal), .ProviderTypeName = reader.GetDataTypeName(ordinal),
                        .Size = number(row("ColumnSize")), .Precision = number(row("NumericPrecision")), .Scale = number(row("NumericScale")),
                        .AllowNull = Not Equals(row("AllowDBNull"), False), .IsPrimaryKey = Equals(row("IsKey"), True), .Ordinal = ordinal})
                Next
            End Using

            ' Each catalog row gives index name, unique, primary key and one column, in column order.
            Dim rows As New List(Of Object())
            Select Case connection.Dialect
                Case DatabaseDialect.MySql
                    rows = Query(db, "SHOW INDEX FROM " & quoted).Select(Function(r) New Object() {r("Key_name"), CInt(r("Non_unique")) = 0, r("Key_name").ToString() = "PRIMARY", r("Column_name")}).ToList()
                Case DatabaseDialect.PostgreSql
                    rows = Query(db, "SELECT i.relname, x.indisunique, x.indisprimary, a.attname FROM pg_index x JOIN pg_class i ON i.oid = x.indexrelid JOIN pg_attribute a ON a.attrelid = x.indrelid AND a.attnum = ANY(x.indkey) WHERE x.indrelid = CAST(@p0 AS regclass) ORDER BY i.relname, array_position(x.indkey, a.attnum)", quoted).Select(Function(r) r.ItemArray).ToList()
                Case DatabaseDialect.SQLite
                    For Each index In Query(db, "PRAGMA index_list(" & quoted & ")")
                        rows.AddRange(Query(db, "SELECT name FROM pragma_index_info(@p0) ORDER BY seqno", index("name")).Select(Function(r) New Object() {index("name"), CInt(index("unique")) = 1, index("origin").ToString() = "pk", r("name")}))
                    Next
            End Select
            For Each row In rows
                Dim index = definition.Indexes.Find(Function(i) i.Name = row(0).ToString())
                If index Is Nothing Then
                    index = New IndexDefinition With {.Name = row(0).ToString(), .IsUnique = CBool(row(1)), .IsPrimaryKey = CBool(row(2))}
                    definition.Indexes.Add(index)
                End If
                index.Columns.Add(row(3).ToString())
            Next
        End Using
        Return definition
    End Function

    ''' <summary>
    ''' The target's type for a column: the project's dialect mapping of the provider's type name
    ''' when it knows the name, else a type chosen by the column's .NET type.
    ''' </summary>
    Private Shared Function MapType(dialect As DatabaseDialect, column As ColumnDefinition) As String
        Dim mapped = ConvertTypeToDialect(dialect, column.ProviderTypeName)
        If Not String.Equals(mapped, column.ProviderTypeName.Trim(), StringComparison.OrdinalIgnoreCase) Then Return mapped
        Dim postgres = dialect = DatabaseDialect.PostgreSql
        Select Case Type.GetTypeCode(column.DataType)
            Case TypeCode.Boolean : Return "boolean"
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16 : Return "smallint"
            Case TypeCode.UInt16, TypeCode.Int32 : Return "integer"
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Return "bigint"
            Case TypeCode.Single : Return "real"
            Case TypeCode.Double : Return If(postgres, "double precision", "double")
            Case TypeCode.Decimal : Return If(column.Precision > 0, $"decimal({column.Precision},{column.Scale})", "decimal(38,10)")
            Case TypeCode.DateTime : Return If(postgres, "timestamp", "datetime")
            Case TypeCode.String, TypeCode.Char : If column.Size > 0 AndAlso column.Size <= 4000 Then Return $"varchar({column.Size})"
        End Select
        If column.DataType Is GetType(Byte()) Then Return If(postgres, "bytea", "longblob")
        If column.DataType Is GetType(Guid) Then Return If(postgres, "uuid", "char(36)")
        Return "text"
    End Function

    ''' <summary>A command on the open connection, in the transaction if any, with the values as parameters @p0, @p1...</summary>
    Private Shared Function NewCommand(connection As DbConnection, transaction As DbTransaction, sql As String, ParamArray values As Object()) As DbCommand
        Dim command = connection.CreateCommand()
        command.CommandText = sql
        command.Transaction = transaction
        For index = 0 To values.Length - 1
            Dim parameter = command.CreateParameter()
            parameter.ParameterName = "@p" & index
            parameter.Value = values(index)
            command.Parameters.Add(parameter)
        Next
        Return command
    End Function

    ''' <summary>The rows of a query on the open connection.</summary>
    Private Shared Function Query(connection As DbConnection, sql As String, ParamArray values As Object()) As List(Of DataRow)
        Dim table As New DataTable()
        Using reader = NewCommand(connection, Nothing, sql, values).ExecuteReader()
            table.Load(reader)
        End Using
        Return table.Rows.Cast(Of DataRow)().ToList()
    End Function

End Class
