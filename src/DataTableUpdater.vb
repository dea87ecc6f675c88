Imports System.Data.Common
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Npgsql
Imports System.Data.SQLite
Imports IxviVik

Friend NotInheritable Class DataTableUpdater
    ''' <summary>
    ''' Only shared members are exposed, so instances are not allowed.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Saves changes made to a DataTable (typically from the given table binding) to the underlying table.
    ''' </summary>
    ''' <param name="table">The table for which to save changes.</param>
    ''' <returns>The number of rows saved.</returns>
    Public Shared Function UpdateTable(ByVal binding As TableBinding, ByVal table As DataTable) As Integer
        If binding Is Nothing OrElse Not binding.CanEdit Then
            Throw New InvalidOperationException("Connection is not ready for editing.")
        End If
        If table Is Nothing Then
            Throw New ArgumentNullException("table")
        End If

        ' With no pending changes, the method returns before any connection is opened.
        If table.GetChanges() Is Nothing Then
            Return 0
        End If

        Using conn As DbConnection = DatabaseHelper.CreateConnection(binding.Connection)
            conn.Open()

            Using tran As DbTransaction = conn.BeginTransaction()
                Try
                    Dim numberOfRowsSaved As Integer = 0

                    ' Rows are processed in table order, not grouped by kind. Deleted rows are
                    ' still in Rows until AcceptChanges, so they are visited here.
                    For Each row As DataRow In table.Rows
                        Select Case row.RowState
                            Case DataRowState.Added
                                numberOfRowsSaved += InsertRow(conn, tran, binding, row)
                            Case DataRowState.Modified
                                numberOfRowsSaved += UpdateRow(conn, tran, binding, row)
                            Case DataRowState.Deleted
                                numberOfRowsSaved += DeleteRow(conn, tran, binding, row)
                        End Select
                    Next

                    tran.Commit()
                    ' AcceptChanges runs only after Commit succeeds. If anything fails earlier,
                    ' the rows keep their Added/Modified/Deleted states and a retry resends them.
                    table.AcceptChanges()

                    Return numberOfRowsSaved
                Catch
                    tran.Rollback()

                    Throw
                End Try
            End Using
        End Using
    End Function

    Public Shared Function DeleteRow(ByVal binding As TableBinding, ByVal row As DataRow) As Integer
        If binding Is Nothing OrElse Not binding.CanEdit Then
            Throw New InvalidOperationException("Connection is not ready for editing.")
        End If
        If row Is Nothing Then
            Throw New ArgumentNullException("row")
        End If
        ' Only rows that still exist unchanged or modified in the database can be deleted. The
        ' row's own state is not changed here.
        If row.RowState = DataRowState.Added OrElse
                (row.RowState = DataRowState.Detached OrElse row.RowState = DataRowState.Deleted) Then
            Throw New InvalidOperationException("Only rows that exist in the database can be deleted.")
        End If

        Using conn As DbConnection = DatabaseHelper.CreateConnection(binding.Connection)
            conn.Open()

            Using tran As DbTransaction = conn.BeginTransaction()
                Try
                    Dim affectedRows As Integer = DeleteRow(conn, tran, binding, row)
                    tran.Commit()

                    Return affectedRows
                Catch
                    tran.Rollback()

                    Throw
                End Try
            End Using
        End Using
    End Function

    Private Shared Function InsertRow(ByVal conn As DbConnection,
                                      ByVal tran As DbTransaction,
                                      ByVal binding As TableBinding,
                                      ByVal row As DataRow) As Integer
        ' ReadOnly and AutoIncrement columns are left for the database to fill. Null columns are
        ' omitted so that column defaults apply.
        Dim columnsToInsert As List(Of DataColumn) = row.Table.Columns.Cast(Of DataColumn)().Where(
            Function(column) Not column.ReadOnly AndAlso
                column.AutoIncrement = False AndAlso
                row(column, DataRowVersion.Current) IsNot DBNull.Value).ToList()

        ' An insert needs at least one column, so a row whose writable values are all null is
        ' rejected.
        If columnsToInsert.Count = 0 Then
            Throw New InvalidOperationException("One or more value must be not-null for inserting.")
        End If

        Using cmd As DbCommand = conn.CreateCommand()
            cmd.Transaction = tran

            Dim columnNames As String() = columnsToInsert.Select(
                Function(column) DialectQuoteIdentifier(binding.Connection.Dialect, column.ColumnName)).ToArray()
            Dim columnParams As New List(Of String)()
            For columnIndex As Integer = 0 To columnsToInsert.Count - 1
                columnParams.Add(AddParamWithValue(cmd, binding.Connection.Dialect, "@Column" + columnIndex.ToString(),
                                                   row(columnsToInsert(columnIndex), DataRowVersion.Current)))
            Next

            cmd.CommandText = "insert into " + GetQuotedTableName(binding) + "(" +
                String.Join(", ", columnNames) + ") values (" +
                String.Join(", ", columnParams) + ")"

            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Shared Function UpdateRow(ByVal conn As DbConnection,
                                      ByVal tran As DbTransaction,
                                      ByVal binding As TableBinding,
                                      ByVal row As DataRow) As Integer
        ' Key columns are never written, because their original values locate the row in the WHERE
        ' clause.
        Dim changedColumns As List(Of DataColumn) = row.Table.Columns.Cast(Of DataColumn)().Where(
            Function(column) Not column.ReadOnly AndAlso
                column.AutoIncrement = False AndAlso
                Not binding.KeyColumnNames.Contains(column.ColumnName, StringComparer.OrdinalIgnoreCase) AndAlso
                Not ValueEquals(row(column, DataRowVersion.Original), row(column, DataRowVersion.Current))).ToList()

        ' A row marked Modified whose values all compare equal is not an error. No statement is
        ' sent and it counts as zero saved rows.
        If changedColumns.Count = 0 Then
            Return 0
        End If

        Using cmd As DbCommand = conn.CreateCommand()
            cmd.Transaction = tran

            Dim columnAssignments As New List(Of String)()
            Dim paramIndex As Integer = 0
            For Each column In changedColumns
                Dim columnParam As String = AddParamWithValue(cmd, binding.Connection.Dialect, "@Column" + paramIndex.ToString(),
                                                              row(column, DataRowVersion.Current))
                columnAssignments.Add(DialectQuoteIdentifier(binding.Connection.Dialect, column.ColumnName) + " = " + columnParam)
                paramIndex += 1
            Next

            ' Key parameters continue numbering after the SET parameters so names stay unique. For
            ' example, two changed columns take @Column0 and @Column1, and the first key value
            ' takes @Column2. This also keeps the Parameters order the same as the placeholder
            ' order in the text, which the positional "?" form for Access depends on.
            Dim conditionExpr As String = ConditionFor(cmd, binding, row, DataRowVersion.Original, paramIndex)

            cmd.CommandText = "update " + GetQuotedTableName(binding) + " set " + String.Join(", ", columnAssignments) +
                " where " + conditionExpr

            Dim affectedRows As Integer = cmd.ExecuteNonQuery()

            ' Zero rows means no row matched the original key values. More than one means the key
            ' did not identify a single row. Either way the exception makes the caller roll back
            ' the whole transaction.
            If affectedRows <> 1 Then
                Throw New DBConcurrencyException("The row was modified or deleted outside this process.")
            End If

            Return affectedRows
        End Using
    End Function

    Private Shared Function DeleteRow(ByVal conn As DbConnection,
                                      ByVal tran As DbTransaction,
                                      ByVal binding As TableBinding,
                                      ByVal row As DataRow) As Integer
        Using cmd As DbCommand = conn.CreateCommand()
            cmd.Transaction = tran

            ' Deleted rows only have an Original version, so the key values must be read from it.
            Dim conditionExpr As String = ConditionFor(cmd, binding, row, DataRowVersion.Original, 0)

            cmd.CommandText = "delete from " + GetQuotedTableName(binding) + " where " + conditionExpr

            Dim affectedRows As Integer = cmd.ExecuteNonQuery()

            If affectedRows <> 1 Then
                Throw New DBConcurrencyException("The row was modified or deleted outside this process.")
            End If

            Return affectedRows
        End Using
    End Function

    Private Shared Function ConditionFor(ByVal cmd As DbCommand,
                                         ByVal binding As TableBinding,
                                         ByVal row As DataRow,
                                         ByVal valueVersion As DataRowVersion,
                                         ByVal startParamIndex As Integer) As String
        Dim conditionParts As New List(Of String)()
        Dim paramIndex As Integer = startParamIndex

        For Each keyColumnName As String In binding.KeyColumnNames
            Dim columnValue As Object = row(keyColumnName, valueVersion)

            ' A NULL key value is matched with "is null" because "= NULL" is never true in SQL,
            ' and no parameter is consumed for it.
            If columnValue Is DBNull.Value Then
                conditionParts.Add(DialectQuoteIdentifier(binding.Connection.Dialect, keyColumnName) + " is null")
            Else
                Dim columnParam As String = AddParamWithValue(cmd, binding.Connection.Dialect,
                                                              "@Column" + paramIndex.ToString(),
                                                              columnValue)
                conditionParts.Add(DialectQuoteIdentifier(binding.Connection.Dialect, keyColumnName) + " = " + columnParam)
                paramIndex += 1
            End If
        Next

        Return String.Join(" AND ", conditionParts)
    End Function

    Private Shared Function AddParamWithValue(ByVal cmd As DbCommand,
                                              ByVal dialect As DatabaseDialect,
                                              ByVal paramName As String,
                                              ByVal value As Object) As String
        Dim columnParam As DbParameter = cmd.CreateParameter()
        ' The returned placeholder is the full parameter name. For example, "@Column2" becomes
        ' "@ParamColumn2"; a second "@" inside the name is rejected by PostgreSQL and SQLite.
        columnParam.ParameterName = "@Param" + paramName.Substring(1)
        columnParam.Value = If(value IsNot Nothing, value, DBNull.Value)
        cmd.Parameters.Add(columnParam)

        ' Access placeholders are positional "?", so each parameter must be added in the same
        ' order its placeholder appears in the command text.
        If dialect = DatabaseDialect.MicrosoftAccess Then
            Return "?"
        Else
            Return columnParam.ParameterName
        End If
    End Function

    ''' <summary>
    ''' The caller owns and disposes the returned connection. An unlisted dialect throws before any
    ''' connection is created.
    ''' </summary>
    Private Shared Function CreateDbConnection(ByVal connection As ConnectionInfo) As DbConnection
        Dim conn As DbConnection

        Select Case connection.Dialect
            Case DatabaseDialect.SqlServer
                conn = New System.Data.SqlClient.SqlConnection(connection.ConnectionString)
                Exit Select
            Case DatabaseDialect.MicrosoftAccess
                conn = New System.Data.OleDb.OleDbConnection(connection.ConnectionString)
                Exit Select
            Case DatabaseDialect.MySql
                conn = New MySql.Data.MySqlClient.MySqlConnection(connection.ConnectionString)
                Exit Select
            Case DatabaseDialect.PostgreSql
                conn = New Npgsql.NpgsqlConnection(connection.ConnectionString)
                Exit Select
            Case DatabaseDialect.SQLite
                conn = New System.Data.SQLite.SQLiteConnection(connection.ConnectionString)
                Exit Select
            Case Else
                Throw New NotSupportedException("The connection's dialect is not supported.")
        End Select

        Return conn
    End Function

    Private Shared Function GetQuotedTableName(ByVal binding As TableBinding) As String
        Dim quotedTableName As String = DialectQuoteIdentifier(binding.Connection.Dialect, binding.SourceTable.Name)

        ' Access and SQLite are addressed without a schema prefix, even when a schema name is set.
        If Not String.IsNullOrWhiteSpace(binding.SourceTable.SchemaName) AndAlso
                binding.Connection.Dialect <> DatabaseDialect.MicrosoftAccess AndAlso
                binding.Connection.Dialect <> DatabaseDialect.SQLite Then
            Return DialectQuoteIdentifier(binding.Connection.Dialect, binding.SourceTable.SchemaName) + "." + quotedTableName
        End If

        Return quotedTableName
    End Function

    Private Shared Function DialectQuoteIdentifier(ByVal dialect As DatabaseDialect, ByVal identifier As String) As String
        Return IdentifierQuoter.QuoteIdentifier(dialect, identifier)
    End Function

    ''' <summary>
    ''' Two DBNulls count as equal. Otherwise Object.Equals applies, which also compares types, so a
    ''' boxed Integer 1 differs from a Long 1.
    ''' </summary>
    Private Shared Function ValueEquals(ByVal left As Object, ByVal right As Object) As Boolean
        If (left Is DBNull.Value AndAlso right Is DBNull.Value) Then
            Return True
        End If

        If (left Is DBNull.Value OrElse right Is DBNull.Value) Then
            Return False
        End If

        Return Object.Equals(left, right)
    End Function
End Class
