Imports IxviVik

''' <summary>
''' Reads the tables, views and columns of an ODBC source through the connection's GetSchema
''' collections.
''' </summary>
Friend NotInheritable Class OdbcSchemaReader

    Inherits SchemaReaderBase

    ''' <summary>
    ''' Opening the connection tests the connection string; the result shows which driver and
    ''' database were reached.
    ''' </summary>
    Public Overrides Function DescribeConnection(connectionString As String) As String
        Using connection As New Odbc.OdbcConnection(connectionString)
            connection.Open()
            Return connection.Driver & " / " & connection.Database
        End Using
    End Function

    Public Overrides Sub CheckQuery(connectionString As String, sql As String)
        Using connection As New Odbc.OdbcConnection(connectionString)
            Using command As New Odbc.OdbcCommand(sql, connection)
                connection.Open()
                ' SchemaOnly checks the query and reads its result shape without fetching rows.
                command.ExecuteReader(CommandBehavior.SchemaOnly).Close()
            End Using
        End Using
    End Sub

    Public Overrides Function ReadSchema(connectionString As String) As DatabaseSchema
        Dim Schema As New DatabaseSchema()

        Using connection As New Odbc.OdbcConnection(connectionString)
            connection.Open()

            Dim tables = connection.GetSchema("Tables")

            ' The Tables collection holds tables only; views come from the Views collection.
            For Each R As DataRow In tables.Rows.Cast(Of DataRow)().Concat(connection.GetSchema("Views").Rows.Cast(Of DataRow)())
                Dim TableType As String = ReadString(R, "TABLE_TYPE")
                ' This is a substring test, so any type containing TABLE or VIEW is kept; rows
                ' with an empty type are skipped.
                If TableType.IndexOf("TABLE", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse TableType.IndexOf("VIEW", StringComparison.OrdinalIgnoreCase) >= 0 Then

                    Dim Name As String = ReadString(R, "TABLE_NAME")
                    If Name.Length = 0 Then
                        Continue For
                    End If
                    Dim SchemaName As String = ReadString(R, "TABLE_SCHEM")
                    ' Drivers that report TABLE_OWNER instead of TABLE_SCHEM still get a schema
                    ' name.
                    If SchemaName.Length = 0 Then
                        SchemaName = ReadString(R, "TABLE_OWNER")
                    End If

                    Schema.Tables.Add(New TableInfo With {
                        .SchemaName = SchemaName,
                        .Name = Name,
                        .IsView = (TableType.IndexOf("VIEW", StringComparison.OrdinalIgnoreCase) >= 0)
                    })
                End If
            Next

            Dim columns = connection.GetSchema("Columns")

            For Each R As DataRow In columns.Rows
                Dim tableName As String = ReadString(R, "TABLE_NAME")
                Dim SchemaName As String = ReadString(R, "TABLE_SCHEM")
                If SchemaName.Length = 0 Then
                    SchemaName = ReadString(R, "TABLE_OWNER")
                End If
                Dim table = Schema.FindTable(SchemaName, tableName)
                If table Is Nothing Then
                    ' If the schema does not match, the first table with the same name in any
                    ' schema is used.
                    table = Schema.Tables.Find(Function(tx) String.Equals(tx.Name, tableName, StringComparison.OrdinalIgnoreCase))
                End If
                If table IsNot Nothing Then
                    Dim typeName As String = ReadString(R, "TYPE_NAME")
                    If typeName.Length = 0 Then
                        typeName = ReadString(R, "DATA_TYPE")
                    End If

                    ' The length comes from COLUMN_SIZE, in characters, then CHAR_OCTET_LENGTH, then
                    ' ParseTopCount on the type text.
                    Dim length As Integer? = ReadNullableInt(R, "COLUMN_SIZE")
                    If length Is Nothing Then
                        length = ReadNullableInt(R, "CHAR_OCTET_LENGTH")
                    End If
                    If length Is Nothing Then
                        length = ParseTopCount(typeName)
                    End If
                    ' NULLABLE is 0 for a column that takes no nulls; a missing or null NULLABLE
                    ' counts as nullable, and a missing ORDINAL_POSITION gives 0.
                    table.Columns.Add(New ColumnInfo With {
                        .Name = ReadString(R, "COLUMN_NAME"),
                        .DataType = typeName,
                        .DisplayDataType = DialectFunctionMapper.ConvertTypeToDialect(DatabaseDialect.Odbc, typeName),
                        .CharacterMaximumLength = length,
                        .IsNullable = Not String.Equals(ReadString(R, "NULLABLE"), "0", StringComparison.Ordinal),
                        .Ordinal = ReadInt(R, "ORDINAL_POSITION")
                    })
                End If
            Next

            ' The Indexes collection needs a table name, so it is read a table at a time. If it
            ' fails, that table's keys stay unmarked and the tables are still returned. Every
            ' indexed column is marked as indexed, and a column of a unique index as a key.
            For Each table In Schema.Tables
                Try

                    Dim indexes = connection.GetSchema("Indexes", New String() {Nothing, If(table.SchemaName.Length = 0, Nothing, table.SchemaName), table.Name})
                    For Each R As DataRow In indexes.Rows
                        Dim columnName As String = ReadString(R, "COLUMN_NAME")
                        Dim column = table.Columns.Find(Function(tx) String.Equals(tx.Name, columnName, StringComparison.OrdinalIgnoreCase))
                        If column IsNot Nothing Then
                            column.IsPrimaryKey = column.IsPrimaryKey OrElse ReadInt(R, "NON_UNIQUE") = 0
                            column.IsIndexed = True
                        End If
                    Next
                Catch
                End Try
            Next

        End Using
        Return Schema
    End Function


    Private Shared Function ReadString(row As DataRow, columnName As String) As String
        If row.Table.Columns.Contains(columnName) AndAlso Not row.IsNull(columnName) Then
            Return Convert.ToString(row(columnName))
        End If
        Return String.Empty
    End Function

    Private Shared Function ReadInt(row As DataRow, columnName As String) As Integer
        If row.Table.Columns.Contains(columnName) AndAlso Not row.IsNull(columnName) Then
            Dim value As Integer
            If Integer.TryParse(Convert.ToString(row(columnName)), value) Then
                Return value
            End If
        End If
        ' Nothing here means 0, which also covers text that cannot be parsed.
        Return Nothing
    End Function

End Class
