Imports System.Data.Common
Imports IxviVik

''' <summary>
''' Holds only shared members. The private constructor below keeps it from being instantiated.
''' </summary>
Friend NotInheritable Class DatabaseHelper
    Private Sub New()
    End Sub

    ''' <summary>Builds a provider connection for the logical dialect.</summary>
    Public Shared Function CreateConnection(ByVal database As ConnectionInfo) As DbConnection
        ' Returns a new, unopened connection that the caller owns and must dispose. A dialect
        ' outside these six throws NotSupportedException carrying the dialect name.
        Select Case database.Dialect
            Case DatabaseDialect.SqlServer
                Return New System.Data.SqlClient.SqlConnection(database.ConnectionString)
            Case DatabaseDialect.MySql
                Return New MySql.Data.MySqlClient.MySqlConnection(database.ConnectionString)
            Case DatabaseDialect.PostgreSql
                Return New Npgsql.NpgsqlConnection(database.ConnectionString)
            Case DatabaseDialect.SQLite
                Return New System.Data.SQLite.SQLiteConnection(database.ConnectionString)
            Case DatabaseDialect.MicrosoftAccess
                Return New System.Data.OleDb.OleDbConnection(database.ConnectionString)
            Case DatabaseDialect.Odbc
                Return New System.Data.Odbc.OdbcConnection(database.ConnectionString)
            Case Else
                Throw New NotSupportedException(database.Dialect.ToString())
        End Select
    End Function

    ''' <summary>Wraps an identifier for DDL generated on the application side.</summary>
    Public Shared Function QuoteIdentifier(ByVal dialect As DatabaseDialect, ByVal identifier As String) As String
        ' SqlServer and Access share one quoting form and MySql has its own. PostgreSql,
        ' SQLite, Odbc and any other dialect fall to the last form. The closing delimiter
        ' inside the name is replaced before wrapping, so it cannot end the quoted identifier
        ' early.
        Select Case dialect
            Case DatabaseDialect.SqlServer, DatabaseDialect.MicrosoftAccess
                Return StringTable.ReadString(42428) + identifier.Replace(StringTable.ReadString(13071), StringTable.ReadString(42431)) + StringTable.ReadString(13071)
            Case DatabaseDialect.MySql
                Return StringTable.ReadString(42436) + identifier.Replace(StringTable.ReadString(42436), StringTable.ReadString(42439)) + StringTable.ReadString(42436)
            Case Else
                Return StringTable.ReadString(42444) + identifier.Replace(StringTable.ReadString(42444), StringTable.ReadString(42447)) + StringTable.ReadString(42444)
        End Select
    End Function

    ''' <summary>Executes DDL on a connection obtained from <see cref="CreateConnection"/>.</summary>
    Public Shared Sub ExecuteCommand(ByVal database As ConnectionInfo, ByVal sql As String)
        ' Each call opens its own connection. The Using block disposes it even when
        ' ExecuteNonQuery throws, and the exception still reaches the caller.
        Using connection As DbConnection = CreateConnection(database)
            connection.Open()
            Dim command As DbCommand = connection.CreateCommand()
            Try
                command.CommandText = sql
                ' The affected-row count is not used.
                command.ExecuteNonQuery()
            Finally
                If (command IsNot Nothing) Then
                    command.Dispose()
                End If
            End Try
        End Using
    End Sub

    ''' <summary>Creates an empty database file (Access/SQLite) or a database instance when supported.</summary>
    Public Shared Sub CreateDatabase(ByVal database As ConnectionInfo, _
                                     ByVal pathOrName As String)
        ' A null, empty or whitespace name is rejected before any dialect is considered.
        If String.IsNullOrWhiteSpace(pathOrName) Then
            Throw New ArgumentException(Localizer.Translate(StringTable.ReadString(53891), StringTable.ReadString(53932)))
        End If
        ' For SQLite and Access the value is used untrimmed as a file path. The server
        ' dialects trim it and quote it as a database name, then run the statement on the
        ' connection from the supplied ConnectionInfo.
        Select Case database.Dialect
            Case DatabaseDialect.SQLite
                System.Data.SQLite.SQLiteConnection.CreateFile(pathOrName)
            Case DatabaseDialect.MicrosoftAccess
                CreateEmptyAccessDatabase(pathOrName)
            Case DatabaseDialect.SqlServer, DatabaseDialect.MySql, DatabaseDialect.PostgreSql, DatabaseDialect.Odbc
                ExecuteCommand(database, StringTable.ReadString(54021) + QuoteIdentifier(database.Dialect, pathOrName.Trim()))
            Case Else
                Throw New NotSupportedException()
        End Select
    End Sub

    ''' <summary>Creates a new Access file at the given path via COM automation.</summary>
    Private Shared Sub CreateEmptyAccessDatabase(ByVal filePath As String)
        ' Returns Nothing when the ProgID is not registered on this machine, which is reported
        ' as InvalidOperationException.
        Dim accessType As Type = Type.GetTypeFromProgID(StringTable.ReadString(54054))
        If (accessType Is Nothing) Then
            Throw New InvalidOperationException(Localizer.Translate(StringTable.ReadString(54079), StringTable.ReadString(54110)))
        End If
        Dim dbEngine As Object = Activator.CreateInstance(accessType)
        Try
            ' The path is inserted into the string without any escaping.
            Dim ddl As String = StringTable.ReadString(54248) + filePath + StringTable.ReadString(54341)
            accessType.InvokeMember(StringTable.ReadString(54392), System.Reflection.BindingFlags.InvokeMethod, Nothing, dbEngine, New Object() {ddl}, System.Globalization.CultureInfo.InvariantCulture)
        Finally
            ' Runs even if InvokeMember throws. FinalReleaseComObject drops every
            ' runtime-callable-wrapper reference to the engine at once.
            If (dbEngine IsNot Nothing) AndAlso Runtime.InteropServices.Marshal.IsComObject(dbEngine) Then
                Runtime.InteropServices.Marshal.FinalReleaseComObject(dbEngine)
            End If
        End Try
    End Sub
End Class
