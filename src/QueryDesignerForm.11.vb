Imports IxviVik

Partial Friend NotInheritable Class QueryDesignerForm
    Inherits Form

#Region "Query execution"

#Region "Run SQL"
    ''' <summary>Handles the execution of SQL queries asynchronously when the run SQL button is clicked. It checks for an active connection, validates the SQL to be executed, and manages UI updates during the query execution. The method also handles query cancellation and displays results or error messages accordingly.</summary>
    Private Async Sub btnRunSql_Click(sender As Object, e As EventArgs) Handles btnExecute.Click
        If _connection Is Nothing Then
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(52460), StringTable.ReadString(52485)), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Text, Me) : Return
        End If
        ' Pending edits are committed before the SQL is read, so the run uses the current edits.
        CommitPendingEdits()
        ' The SQL is regenerated before the editor text is read below.
        If btnFormatSql.Checked Then RefreshSql(False)
        If String.IsNullOrWhiteSpace(editor.SelectedTextIfAny) Then
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(78890), StringTable.ReadString(43509)), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Text, Me) : Return
        ElseIf editor.SelectedTextIfAny.TrimStart().StartsWith(StringTable.ReadString(75575), StringComparison.Ordinal) Then
            SharedTaskDialog.MsgOk(editor.SelectedTextIfAny.Substring(2).Trim(), SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.Translate(StringTable.ReadString(76080), StringTable.ReadString(76097)), Me) : Return
        End If
        LicenseManager.CheckLicense(False)

        Try
            ' The Finally block restores this state on every path, including the early Returns
            ' inside the Try.
            ChangeExecutionStateUI(True)
            statusLabel.Text = Localizer.Translate(StringTable.ReadString(78182), StringTable.ReadString(78201))
            If Not btnFormatSql.Checked Then
                Await PreviewTableAsync(editor.SelectedTextIfAny, Nothing)
            ElseIf _query.CommandType = QueryCommandType.SelectCommand Then
                ' Kept in a field so the running query can be cancelled while it is awaited, and
                ' so the Catch below can tell a cancel from a real error.
                _persistedLayout = New CancellableQuery()
                Dim dt = Await _persistedLayout.GetDataTableAsync(_connection, editor.SelectedTextIfAny)
                ' A Nothing table only sets the failure status; no dialog is shown.
                If dt Is Nothing Then
                    statusLabel.Text = Localizer.Translate(StringTable.ReadString(78348), StringTable.ReadString(78377))
                    Return
                End If
                statusLabel.Text = String.Format(Localizer.Translate(StringTable.ReadString(78907), StringTable.ReadString(78932)), dt.Rows.Count.ToString(StringTable.ReadString(63094)))
                Dim model = PreviewBuilder.Build(_connection, _query, dt, editor.SelectedTextIfAny)
                Using frm As New ResultsForm(dt, model)
                    frm.ShowDialog(Me)
                End Using
            Else
                ' With the formatter on, a non-select command goes through
                ' RunQueryAsync instead of PreviewTableAsync.
                Await RunQueryAsync()
            End If

        Catch ex As OperationCanceledException
            statusLabel.Text = Localizer.Translate(StringTable.ReadString(78258), StringTable.ReadString(78295))

        Catch ex As Exception
            ' A cancel can surface as a provider exception rather than OperationCanceledException,
            ' so the cancel flag is checked before reporting an error.
            If _persistedLayout IsNot Nothing AndAlso _persistedLayout.IsCancelRequested Then
                statusLabel.Text = Localizer.Translate(StringTable.ReadString(78258), StringTable.ReadString(78295))
            Else
                statusLabel.Text = Localizer.Translate(StringTable.ReadString(78348), StringTable.ReadString(78377))
                SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.Translate(StringTable.ReadString(78432), StringTable.ReadString(78471)), Me)
            End If

        Finally
            ' Cleared so a later run's Catch cannot see this query's cancel flag.
            _persistedLayout = Nothing
            ChangeExecutionStateUI(False)
        End Try
    End Sub

    ''' <summary>Cancels the running query; the run's Catch then reports the cancel.</summary>
    Private Sub btnCancelQuery_Click(sender As Object, e As EventArgs) Handles btnCancelQuery.Click
        If _persistedLayout IsNot Nothing Then _persistedLayout.Cancel()
    End Sub

    ''' <summary>While a run is going on, Execute is disabled, Cancel enabled and the wait cursor shown; the reverse afterwards.</summary>
    Private Sub ChangeExecutionStateUI(running As Boolean)
        btnExecute.Enabled = Not running
        btnCancelQuery.Enabled = running
        Cursor = If(running, Cursors.WaitCursor, Cursors.Default)
    End Sub

    ''' <summary>Runs the given sql command. A select command shows its result set in the results window, any other command is executed after confirmation and its affected rows count is reported.</summary>
    Private Async Function PreviewTableAsync(tableName As String, table As QueryDefinition) As Task
        ' This replaces any query the caller stored; the caller's Finally clears it.
        _persistedLayout = New CancellableQuery()
        If IsSqlSelectCommand(tableName) Then
            Dim dt = Await _persistedLayout.GetDataTableAsync(_connection, tableName)
            If dt Is Nothing Then
                statusLabel.Text = Localizer.Translate(StringTable.ReadString(78348), StringTable.ReadString(78377))
                Return
            End If
            statusLabel.Text = String.Format(Localizer.Translate(StringTable.ReadString(78907), StringTable.ReadString(78932)), dt.Rows.Count.ToString(StringTable.ReadString(63094)))
            ' The caller passes Nothing, so the definition is looked up from the SQL text.
            If table Is Nothing Then table = GetQueryDefinition(tableName)
            Dim model = PreviewBuilder.Build(_connection, table, dt, tableName)
            Using frm As New ResultsForm(dt, model)
                frm.ShowDialog(Me)
            End Using
        Else
            Dim affectedRows As Integer
            ' If the user declines, nothing is executed and only the status is set.
            If Not Await ConfirmCommandAsync(tableName) Then
                statusLabel.Text = Localizer.Translate(StringTable.ReadString(78664), StringTable.ReadString(78701))
                Return
            End If
            affectedRows = Await _persistedLayout.ExecuteNonQueryAsync(_connection, tableName)
            ReportAffectedRows(QueryCommandType.Unknown, affectedRows)
        End If
    End Function

    ''' <summary>True when the first keyword after any leading comments is SELECT or WITH.</summary>
    Friend Shared Function IsSqlSelectCommand(sql As String) As Boolean
        Dim commandType As QueryCommandType
        Return TryGetCommandType(sql, commandType) AndAlso commandType = QueryCommandType.SelectCommand
    End Function

    ''' <summary>The designer's query when sql is the SQL the designer generates from it (leading comments and trailing terminators aside), else Nothing, so the results treat sql as typed SQL.</summary>
    Private Function GetQueryDefinition(sql As String) As QueryDefinition
        Dim commandType As QueryCommandType
        Try
            If TryGetCommandType(sql, commandType) AndAlso commandType = _query.CommandType AndAlso TrimTrailingTerminators(sql) = TrimTrailingTerminators(GenerateSql()) Then Return _query
        Catch ex As Exception
            ' A query the designer cannot generate SQL from is not the source of this text.
        End Try
        Return Nothing
    End Function

    ''' <summary>Asks before a typed statement other than a select runs: with the row count when the text is the designer's own command, else the plain question.</summary>
    Private Async Function ConfirmCommandAsync(sql As String) As Task(Of Boolean)
        Dim commandType As QueryCommandType
        TryGetCommandType(sql, commandType)
        Dim query = GetQueryDefinition(sql)
        Return Await CheckCountAsync(If(query Is Nothing, Nothing, QueryCommandBuilder.BuildCommand(query, _connection.Dialect)), commandType)
    End Function

    ''' <summary>Checks whether the query may be executed, using the query's count sql when it has one.</summary>
    Private Async Function CheckCountAsync(options As AnalysisQuery, commandType As QueryCommandType) As Task(Of Boolean)
        ' Without count SQL there is no database round trip, only the plain confirmation for the
        ' command type.
        If options Is Nothing OrElse String.IsNullOrWhiteSpace(options.CountSql) Then
            Return ConfirmExecution(commandType)
        End If
        Return Await ConfirmRowCountAsync(options.CountSql, commandType)
    End Function

    ''' <summary>Asks whether the command may run; True on Yes.</summary>
    Private Function ConfirmExecution(commandType As QueryCommandType) As Boolean
        Return SharedTaskDialog.MsgYesNo(Localizer.Translate("RunSql.Confirm", "Execute SQL?"), SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseNo, Localizer.Translate("RunSql.ConfirmTitle", "Question: Asking User"), SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Me) = SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes
    End Function

    ''' <summary>Counts the rows the command will touch through the running CancellableQuery, so Cancel stops the count too, and asks with that count; True on Yes.</summary>
    Private Async Function ConfirmRowCountAsync(countSql As String, commandType As QueryCommandType) As Task(Of Boolean)
        Dim count = Await _persistedLayout.ExecuteScalarInt64Async(_connection, countSql)
        Return SharedTaskDialog.MsgYesNo(String.Format(Localizer.Translate("RunSql.ConfirmRowCount", "{0} rows will be affected. Execute SQL?"), count.ToString(StringTable.ReadString(63094))), SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseNo, Localizer.Translate("RunSql.ConfirmTitle", "Question: Asking User"), SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Me) = SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes
    End Function

#End Region 'Run SQL

#End Region 'Query execution

End Class
