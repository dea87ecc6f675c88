Imports System.Data.Common
Imports IxviVik
Imports MySql.Data.MySqlClient
Imports Npgsql

''' <summary>
''' DB-specific operations.
''' </summary>
Friend NotInheritable Class DataAccessHelper
        ''' <summary>
        ''' The constructor is private because the class has only shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function ExecuteDataTable(connection As ConnectionInfo, sql As String) As DataTable
            ' This blocks until the query finishes. Each call uses a new CancellableQuery, so it
            ' cannot be cancelled. GetResult rethrows the original exception, not an
            ' AggregateException.
            Return New CancellableQuery().GetDataTableAsync(connection, sql).GetAwaiter().GetResult()
        End Function

        Public Shared Function ExecuteNonQuery(connection As ConnectionInfo, sql As String) As Integer
            Return New CancellableQuery().ExecuteNonQueryAsync(connection, sql).GetAwaiter().GetResult()
        End Function

        ''' <summary>
        ''' The connection is returned unopened, and the caller must dispose it. The connection
        ''' string is passed to the provider unchanged.
        ''' </summary>
        Friend Shared Function CreateConnection(connection As ConnectionInfo) As DbConnection
            Select Case connection.Dialect
                Case DatabaseDialect.SqlServer : Return New SqlClient.SqlConnection(connection.ConnectionString)
                Case DatabaseDialect.MicrosoftAccess : Return New OleDb.OleDbConnection(connection.ConnectionString)
                Case DatabaseDialect.MySql : Return New MySql.Data.MySqlClient.MySqlConnection(connection.ConnectionString)
                Case DatabaseDialect.PostgreSql : Return New Npgsql.NpgsqlConnection(connection.ConnectionString)
                Case DatabaseDialect.SQLite : Return New SQLite.SQLiteConnection(connection.ConnectionString)
                Case DatabaseDialect.Odbc : Return New Odbc.OdbcConnection(connection.ConnectionString)
                ' A dialect with no case here throws NotSupportedException.
                Case Else : Throw New NotSupportedException(StringTable.ReadString(43697))
            End Select
        End Function

        ''' <summary>
        ''' The command must come from a connection of the same dialect, or the CType cast throws
        ''' InvalidCastException.
        ''' </summary>
        Friend Shared Function CreateDataAdapter(dialect As DatabaseDialect, command As DbCommand) As DbDataAdapter
            Select Case dialect
                Case DatabaseDialect.SqlServer : Return New SqlClient.SqlDataAdapter(CType(command, SqlClient.SqlCommand))
                Case DatabaseDialect.MicrosoftAccess : Return New OleDb.OleDbDataAdapter(CType(command, OleDb.OleDbCommand))
                Case DatabaseDialect.MySql : Return New MySql.Data.MySqlClient.MySqlDataAdapter(CType(command, MySql.Data.MySqlClient.MySqlCommand))
                Case DatabaseDialect.PostgreSql : Return New Npgsql.NpgsqlDataAdapter(CType(command, Npgsql.NpgsqlCommand))
                Case DatabaseDialect.SQLite : Return New SQLite.SQLiteDataAdapter(CType(command, SQLite.SQLiteCommand))
                Case DatabaseDialect.Odbc : Return New Odbc.OdbcDataAdapter(CType(command, Odbc.OdbcCommand))
                Case Else : Throw New NotSupportedException(StringTable.ReadString(43697))
            End Select
        End Function
    End Class
