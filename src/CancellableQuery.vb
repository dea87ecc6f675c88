Imports System.Data.Common
Imports System.Threading
Imports System.Threading.Tasks
Imports IxviVik
Imports MySql.Data.MySqlClient
Imports Npgsql

''' <summary>
''' Async database operations with cancellation support.
''' </summary>
Friend NotInheritable Class CancellableQuery
        Private ReadOnly _syncRoot As New Object()
        Private _currentCommand As DbCommand
        ''' <summary>
        ''' This flag is only ever set to True, never cleared, so after one Cancel every later
        ''' operation on this instance throws OperationCanceledException.
        ''' </summary>
        Private _cancelRequested As Boolean

        ''' <summary>
        ''' True once cancellation has been requested.
        ''' </summary>
        Public ReadOnly Property IsCancelRequested As Boolean
            Get
                SyncLock _syncRoot
                    Return _cancelRequested
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Cancels the currently executing operation (if any).
        ''' Safe to call from UI thread.
        ''' </summary>
        Public Sub Cancel()
            ' The command is read under the lock but cancelled outside it, so a slow provider
            ' cancel does not block commands from being registered or cleared.
            Dim command As DbCommand = Nothing
            SyncLock _syncRoot
                _cancelRequested = True
                command = _currentCommand
            End SyncLock
            If command IsNot Nothing Then
                ' A failed cancel is shown in a message box instead of being thrown to the caller.
                Try : command.Cancel() : Catch ex As Exception : MsgBox(ex.Message, MsgBoxStyle.Critical) : End Try
            End If
        End Sub

        ''' <summary>
        ''' Executes a SELECT query and returns a DataTable.
        ''' </summary>
        Public Function GetDataTableAsync(connection As ConnectionInfo, sql As String) As Task(Of DataTable)
            Dim work As Func(Of DataTable) = Function() As DataTable
                                                 Return Me.GetDataTable(connection, sql)
                                             End Function
            ' The work runs on the thread pool, and any exception it throws is carried by the
            ' returned task.
            Return Task.Run(work)
        End Function

        ''' <summary>
        ''' Executes a non-query SQL statement asynchronously.
        ''' </summary>
        Public Function ExecuteNonQueryAsync(connection As ConnectionInfo, sql As String) As Task(Of Integer)
            Dim work As Func(Of Integer) = Function() As Integer
                                               Return Me.ExecuteNonQueryCore(connection, sql)
                                           End Function
            Return Task.Run(work)
        End Function

        ''' <summary>
        ''' Executes a SQL statement that returns a scalar.
        ''' </summary>
        Public Function ExecuteScalarInt64Async(connection As ConnectionInfo, sql As String) As Task(Of Long)
            Dim work As Func(Of Long) = Function() As Long
                                            Return Me.ExecuteScalarInt64(connection, sql)
                                        End Function
            Return Task.Run(work)
        End Function

        ''' <summary>
        ''' Executes the query and returns the result as a DataTable.
        ''' </summary>
        Private Function GetDataTable(connection As ConnectionInfo, sql As String) As DataTable
            If connection Is Nothing Then Throw New ArgumentNullException(StringTable.ReadString(43500))
            If String.IsNullOrWhiteSpace(sql) Then Throw New ArgumentException(StringTable.ReadString(43509), StringTable.ReadString(343))

            Using conn As DbConnection = DatabaseHelper.CreateConnection(connection)
                conn.Open()
                ' This check comes after Open because a Cancel made while connecting had no
                ' command to cancel.
                ThrowIfCancelRequested()
                Using cmd As DbCommand = conn.CreateCommand()
                    cmd.CommandText = sql
                    ' If cancellation was already requested, registering the command cancels it at
                    ' once, which covers a Cancel that lands between the check above and this
                    ' line.
                    SetCurrentCommand(cmd)
                    Try
                        Using da As DbDataAdapter = DataAccessHelper.CreateDataAdapter(connection.Dialect, cmd)
                            Dim dt As New DataTable(StringTable.ReadString(43552))
                            ' The table starts with no columns, so they are built from the
                            ' result's schema.
                            da.MissingSchemaAction = MissingSchemaAction.Add
                            da.Fill(dt)
                            ' If Fill returns normally after a cancel, this turns the result into
                            ' OperationCanceledException instead of returning possibly partial
                            ' rows.
                            ThrowIfCancelRequested()
                            Return dt
                        End Using
                    Finally
                        ' This only clears the slot if it still holds this command.
                        ClearCurrentCommand(cmd)
                    End Try
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Executes a non-query (INSERT/UPDATE/DELETE/DDL).
        ''' </summary>
        Private Function ExecuteNonQueryCore(connection As ConnectionInfo, sql As String) As Integer
            If connection Is Nothing Then Throw New ArgumentNullException(StringTable.ReadString(43500))
            If String.IsNullOrWhiteSpace(sql) Then Throw New ArgumentException(StringTable.ReadString(43571), StringTable.ReadString(343))

            Using conn As DbConnection = DatabaseHelper.CreateConnection(connection)
                conn.Open()
                ThrowIfCancelRequested()
                Using tx As DbTransaction = conn.BeginTransaction()
                    Using cmd As DbCommand = conn.CreateCommand()
                        cmd.CommandText = sql
                        cmd.Transaction = tx
                        SetCurrentCommand(cmd)
                        Try
                            Dim rows = cmd.ExecuteNonQuery()
                            ' A cancel requested after the statement ran still throws here, which
                            ' lands in the Catch and rolls back the changes.
                            ThrowIfCancelRequested()
                            tx.Commit()
                            Return rows
                        Catch
                            ' Rollback errors are swallowed so that the original exception is the
                            ' one rethrown.
                            Try : tx.Rollback() : Catch : End Try
                            Throw
                        Finally
                            ClearCurrentCommand(cmd)
                        End Try
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Executes SQL and returns a scalar as Long. Returns 0 if null.
        ''' </summary>
        Private Function ExecuteScalarInt64(connection As ConnectionInfo, sql As String) As Long
            If connection Is Nothing Then Throw New ArgumentNullException(StringTable.ReadString(43500))
            If String.IsNullOrWhiteSpace(sql) Then Throw New ArgumentException(StringTable.ReadString(43571), StringTable.ReadString(343))

            Using conn As DbConnection = DatabaseHelper.CreateConnection(connection)
                conn.Open()
                ThrowIfCancelRequested()
                Using cmd As DbCommand = conn.CreateCommand()
                    cmd.CommandText = sql
                    SetCurrentCommand(cmd)
                    Try
                        Dim result = cmd.ExecuteScalar()
                        ThrowIfCancelRequested()
                        ' Nothing or DBNull gives 0. Convert.ToInt64 rounds to even, so a decimal
                        ' 2.5 gives 2 and 3.5 gives 4. A non-numeric value or one out of range
                        ' throws.
                        Return If(result Is Nothing OrElse result Is DBNull.Value, 0L, Convert.ToInt64(result))
                    Finally
                        ClearCurrentCommand(cmd)
                    End Try
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Keeps track of the currently executing DbCommand to allow for cancellation.
        ''' </summary>
        Private Sub SetCurrentCommand(command As DbCommand)
            ' The lock is shared with Cancel, so storing the command and reading the flag happen
            ' as one step.
            SyncLock Me._syncRoot
                Me._currentCommand = command
                If Me._cancelRequested Then
                    'Cancellation already requested
                    Try : command.Cancel() : Catch : End Try
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Clears the reference to the current DbCommand if it matches the provided command.
        ''' </summary>
        Private Sub ClearCurrentCommand(command As DbCommand)
            SyncLock _syncRoot
                ' The reference check keeps a command registered later by another call from being
                ' cleared.
                If Object.ReferenceEquals(_currentCommand, command) Then
                    _currentCommand = Nothing
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Throws OperationCanceledException if cancellation was requested.
        ''' </summary>
        Private Sub ThrowIfCancelRequested()
            ' The property reads the flag under the lock.
            If Me.IsCancelRequested Then
                Throw New OperationCanceledException(StringTable.ReadString(43618))
            End If
        End Sub
    End Class
