Imports IxviVik

Partial Friend NotInheritable Class QueryDesignerForm
    Inherits Form

#Region "Query execution"

#Region "Run SQL"
    ''' <summary>Handles the execution of SQL queries asynchronously when the run SQL button is clicked. It checks for an active connection, validates the SQL to be executed, and manages UI updates during the query execution. The method also handles query cancellation and displays results or error messages accordingly.</summary>
    Private Async Sub btnRunSql_Click(sender As Object, e As EventArgs)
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
                ' ExecuteQueryNoResultSetAsync instead of PreviewTableAsync.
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
            statusLabel.Text = String.Format(Localizer.Translate(StringTable.ReadString(78742), StringTable.ReadString(78767)), affectedRows.ToString(StringTable.ReadString(63094)))
            SharedTaskDialog.MsgOk(String.Format(Localizer.Translate(StringTable.ReadString(78742), StringTable.ReadString(78767)), affectedRows.ToString(StringTable.ReadString(63094))), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Localizer.Translate(StringTable.ReadString(78810), StringTable.ReadString(78847)), Me)
        End If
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

#End Region 'Run SQL

#End Region 'Query execution

End Class
