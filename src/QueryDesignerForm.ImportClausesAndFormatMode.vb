Imports IxviVik

Partial Friend NotInheritable Class QueryDesignerForm
    Inherits System.Windows.Forms.Form

#Region "Change State Methods"

    ''' <summary>
    ''' Unlike filters, an unresolved HAVING reuses a grid column whose expression already matches,
    ''' so repeated aggregates share one row.
    ''' </summary>
    Private Sub ApplyHavingClauses(sqlQuery As SavedQuery, tableMap As Dictionary(Of String, QueryTable))
        For Each having In sqlQuery.Havings
            Dim conditionText = having.Condition
            Dim queryColumn = ResolveColumn(having.Qualifier, having.ColumnName, tableMap, True)
            If queryColumn Is Nothing Then
                ' When unresolved, the column reference joins the condition, e.g. "o.Total" + ">
                ' 5" gives "o.Total > 5", used both as the column expression and as its HAVING
                ' text.
                conditionText = If(String.IsNullOrWhiteSpace(having.Expression), BuildConditionText(having), having.Expression)
                queryColumn = GetOrAddColumn(conditionText, False)
            End If
            ' GetOrAddColumn returns Nothing only for blank text, and this check also skips blank
            ' text, so queryColumn is never dereferenced as Nothing here.
            If Not String.IsNullOrWhiteSpace(conditionText) Then
                If having.UseOr Then
                    queryColumn.OrHaving = CombineCondition(queryColumn.OrHaving, conditionText, "OR")
                Else
                    queryColumn.Having = CombineCondition(queryColumn.Having, conditionText, "AND")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Filters resolve only through a table (no unqualified shortcut), and each unresolved filter
    ''' gets its own new hidden column even if an identical one exists.
    ''' </summary>
    Private Sub ApplyFilterClauses(sqlQuery As SavedQuery, tableMap As Dictionary(Of String, QueryTable))
        For Each filter In sqlQuery.Filters
            Dim conditionText = filter.Condition
            Dim queryColumn = ResolveColumn(filter.Qualifier, filter.ColumnName, tableMap, False)
            If queryColumn Is Nothing Then
                conditionText = If(String.IsNullOrWhiteSpace(filter.Expression), BuildConditionText(filter), filter.Expression)
                queryColumn = AddExpressionColumn(conditionText)
            End If
            If Not String.IsNullOrWhiteSpace(conditionText) Then
                If filter.UseOr Then
                    queryColumn.OrFilter = CombineCondition(queryColumn.OrFilter, conditionText, "OR")
                Else
                    ' Several conditions on one column are chained, e.g. "> 5" then "< 10" gives
                    ' "> 5 AND < 10"; OR conditions go to a separate cell.
                    queryColumn.Filter = CombineCondition(queryColumn.Filter, conditionText, "AND")
                End If
            End If
        Next
    End Sub

    Private Sub ApplySortOrder(sqlQuery As SavedQuery, tableMap As Dictionary(Of String, QueryTable))
        ' Counts only sorts that resolve, so ranks stay contiguous (1, 2, 3...) even when a sort
        ' is skipped.
        Dim sortOrder = 1
        For Each sort In sqlQuery.Sorts
            Dim queryColumn As QueryColumn
            If Not String.IsNullOrWhiteSpace(sort.Expression) Then
                ' Expression sorts always add a new hidden column; the SortOrder set here is
                ' replaced by the rank below.
                queryColumn = New QueryColumn() With {
                    .Expression = sort.Expression,
                    .Visible = False,
                    .SortOrder = _query.Columns.Count + 1
                }
                _query.Columns.Add(queryColumn)
            Else
                queryColumn = ResolveColumn(sort.Qualifier, sort.ColumnName, tableMap, True)
            End If

            ' Sorts that resolve to no column are dropped silently.
            If queryColumn IsNot Nothing Then
                queryColumn.Sort = sort.Direction
                queryColumn.SortOrder = sortOrder
                sortOrder += 1
            End If
        Next
    End Sub

    Private Function GetOrAddColumn(expression As String, visible As Boolean) As QueryColumn
        If String.IsNullOrWhiteSpace(expression) Then
            Return Nothing
        End If

        Dim trimmedExpression = expression.Trim()
        ' Match is on the trimmed text, ignoring case, so "SUM(x)" and " sum(x) " share one
        ' column.
        Dim existingColumn = _query.Columns.FirstOrDefault(Function(column) String.Equals(column.Expression, trimmedExpression, StringComparison.OrdinalIgnoreCase))
        If existingColumn IsNot Nothing Then
            Return existingColumn
        End If

        Dim queryColumn = New QueryColumn() With {
            .Expression = trimmedExpression,
            .Visible = visible,
            .SortOrder = _query.Columns.Count + 1
        }
        _query.Columns.Add(queryColumn)
        Return queryColumn
    End Function

    Private Function ResolveColumn(qualifier As String, columnName As String, tableMap As Dictionary(Of String, QueryTable), preferUnqualified As Boolean) As QueryColumn
        If String.IsNullOrWhiteSpace(columnName) Then
            Return Nothing
        End If

        ' With no qualifier, the first grid column with that source name is taken, whatever table
        ' it belongs to.
        If preferUnqualified Then
            If String.IsNullOrWhiteSpace(qualifier) Then
                Dim unqualifiedColumn = _query.Columns.FirstOrDefault(Function(column) String.Equals(column.SourceColumn, columnName, StringComparison.OrdinalIgnoreCase))
                If unqualifiedColumn IsNot Nothing Then
                    Return unqualifiedColumn
                End If
            End If
        End If

        Dim table = ResolveTable(qualifier, columnName, tableMap)
        If table Is Nothing OrElse table.SchemaTable Is Nothing Then
            Return Nothing
        End If

        ' The column must exist in the table's schema; otherwise the caller treats the reference
        ' as a free expression.
        If Not table.SchemaTable.Columns.Any(Function(schemaColumn) String.Equals(schemaColumn.Name, columnName, StringComparison.OrdinalIgnoreCase)) Then
            Return Nothing
        End If

        ' Reuse is per table instance, so the same column name from two aliases of one table stays
        ' two rows.
        Dim existingColumn = _query.Columns.FirstOrDefault(Function(column) column.Table Is table AndAlso String.Equals(column.SourceColumn, columnName, StringComparison.OrdinalIgnoreCase))
        If existingColumn IsNot Nothing Then
            Return existingColumn
        End If

        Dim queryColumn = New QueryColumn() With {
            .Table = table,
            .SourceColumn = columnName,
            .Visible = False,
            .SortOrder = _query.Columns.Count + 1
        }
        _query.Columns.Add(queryColumn)
        Return queryColumn
    End Function

    Private Function ResolveTable(qualifier As String, columnName As String, tableMap As Dictionary(Of String, QueryTable)) As QueryTable
        Dim table = FindTableByName(qualifier, tableMap)
        If table IsNot Nothing Then
            Return table
        End If

        ' Without a qualifier the table is inferred only when exactly one table has the column; an
        ' ambiguous name yields Nothing.
        If String.IsNullOrWhiteSpace(qualifier) AndAlso Not String.IsNullOrWhiteSpace(columnName) Then
            Dim candidates = _query.Tables.Where(Function(candidate) candidate.SchemaTable IsNot Nothing AndAlso
                candidate.SchemaTable.Columns.Any(Function(schemaColumn) String.Equals(schemaColumn.Name, columnName, StringComparison.OrdinalIgnoreCase))).ToList()
            If candidates.Count = 1 Then
                Return candidates(0)
            End If
        End If

        Return Nothing
    End Function

    Private Function FindTableByName(qualifier As String, tableMap As Dictionary(Of String, QueryTable)) As QueryTable
        If String.IsNullOrWhiteSpace(qualifier) Then
            Return Nothing
        End If

        Dim table As QueryTable = Nothing
        ' Exact key first; case sensitivity follows the dictionary's comparer.
        If tableMap.TryGetValue(qualifier, table) Then
            Return table
        End If

        ' Falls back to the last dotted part without delimiters, e.g. "[dbo].[Orders]" is looked
        ' up as "Orders".
        Dim segments = qualifier.Split("."c).Select(Function(segment) StripDelimiters(segment)).Where(Function(segment) Not String.IsNullOrWhiteSpace(segment)).ToList()
        If segments.Count > 0 Then
            If tableMap.TryGetValue(segments(segments.Count - 1), table) Then
                Return table
            End If
        End If

        Return Nothing
    End Function

    Private Function AddExpressionColumn(expression As String) As QueryColumn
        Dim queryColumn = New QueryColumn() With {
            .Expression = expression.Trim(),
            .Visible = False,
            .SortOrder = _query.Columns.Count + 1
        }
        _query.Columns.Add(queryColumn)
        Return queryColumn
    End Function

    Private Shared Function BuildConditionText(item As QueryCondition) As String
        Dim reference = If(String.IsNullOrWhiteSpace(item.Qualifier), item.ColumnName, item.Qualifier & "." & item.ColumnName)
        If String.IsNullOrWhiteSpace(reference) Then
            Return item.Condition
        End If

        If String.IsNullOrWhiteSpace(item.Condition) Then
            Return reference
        End If

        Return reference & " " & item.Condition
    End Function

    Private Shared Function CombineCondition(currentExpression As String, newExpression As String, logicalOperator As String) As String
        If String.IsNullOrWhiteSpace(currentExpression) Then
            Return newExpression.Trim()
        End If

        Return currentExpression.Trim() & Strings.Space(1) & logicalOperator & Strings.Space(1) & newExpression.Trim()
    End Function

    Private Shared Function StripDelimiters(token As String) As String
        If String.IsNullOrWhiteSpace(token) Then
            Return String.Empty
        End If

        token = token.Trim()
        ' Removes one matching pair only; "[a" is returned unchanged and a bare pair of quotes
        ' becomes empty.
        If token.Length >= 2 Then
            If (token(0) = "["c AndAlso token(token.Length - 1) = "]"c) OrElse
                (token(0) = "`"c AndAlso token(token.Length - 1) = "`"c) OrElse
                (token(0) = """"c AndAlso token(token.Length - 1) = """"c) Then
                Return token.Substring(1, token.Length - 2)
            End If
        End If

        Return token
    End Function

    Private Function IsFormattingDisabled() As Boolean
        If btnFormatSql IsNot Nothing Then
            ' Unchecked means plain-script mode; with no button the form counts as design mode.
            Return Not btnFormatSql.Checked
        End If
        Return False
    End Function

    Private Function GetDisabledReason() As String
        Return Localizer.Get("MnuTooltip_FormatSqlUnavailable", "1. The 'Switch SQL Format' option is only available when all grid contents are removed.")
    End Function

    Private Function EnsureFormatAllowed(Optional showMessage As Boolean = True) As Boolean
        If Not IsFormattingDisabled() Then
            Return True
        End If

        Dim reason = GetDisabledReason()
        ' Silent callers get the reason on the status bar instead of a dialog.
        If showMessage Then
            SharedTaskDialog.MsgOk(reason, SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Localizer.Get(StringTable.ReadString(70144), StringTable.ReadString(67180)), Me)
        ElseIf statusLabel IsNot Nothing Then
            statusLabel.Text = reason
        End If
        Return False
    End Function

    Private Sub RefreshControlStates()
        If editor Is Nothing OrElse btnFormatSql Is Nothing Then
            Return
        End If

        Dim scriptMode = IsFormattingDisabled()
        Dim designMode = Not scriptMode
        Dim selectMode = _query.CommandType = QueryCommandType.SelectCommand
        Dim formatTooltipKey As String = If(btnFormatSql.Checked, "MnuTooltip_SwitchFormatDesign", "MnuTooltip_SwitchFormatScript")
        Dim formatTooltipDefault As String = If(btnFormatSql.Checked, "2. Switches the SQL format to the standard format, suitable for designing.", "2. Switches the SQL format to the simple script format.")

        ' In design mode the editor only shows SQL built from the grid, so it is read-only there.
        editor.IsReadOnly = btnFormatSql.Checked
        btnFormatSql.ToolTipText = Localizer.Get(formatTooltipKey, formatTooltipDefault)

        If grid IsNot Nothing Then
            ' Ends any open cell edit before the grid becomes read-only.
            If scriptMode AndAlso grid.IsCurrentCellInEditMode Then
                grid.EndEdit()
            End If
            grid.ReadOnly = scriptMode
            grid.AllowDrop = designMode
            grid.AllowUserToDeleteRows = designMode
        End If

        If btnAddTables IsNot Nothing Then
            btnAddTables.Enabled = designMode
            btnAddTables.ToolTipText = If(designMode, Localizer.Get("MnuTooltip_AddTables", "Open dialog to add tables to the query"), GetDisabledReason())
        End If

        If btnAutoJoin IsNot Nothing Then
            btnAutoJoin.Enabled = designMode
            btnAutoJoin.ToolTipText = If(designMode, Localizer.Get("MnuTooltip_AutoJoin", "Automatically join tables based on table relationships"), GetDisabledReason())
        End If

        If btnFunctions IsNot Nothing Then
            Dim dialect = DialectCatalog.ResolveDialect(_connection)
            btnFunctions.Enabled = designMode AndAlso dialect.HasValue
            btnFunctions.ToolTipText = If(designMode,
                If(dialect.HasValue, Localizer.Get("MnuTooltip_Functions", "Open dialog to add functions to the query"), GetMissingDialectMessage()),
                GetDisabledReason())
        End If

        If btnGenerateSQL IsNot Nothing Then
            btnGenerateSQL.Enabled = designMode
            btnGenerateSQL.ToolTipText = If(designMode,
                Localizer.Get("MnuTooltip_GenerateSql", "Generate and replace current query from design view"),
                GetDisabledReason())
        End If

        If btnQuoteOnlySpaces IsNot Nothing Then
            btnQuoteOnlySpaces.Enabled = designMode
            btnQuoteOnlySpaces.ToolTipText = If(designMode,
                Localizer.Get("MnuTooltip_QuoteOnlySpaces", "Use brackets only when required, like column names containing spaces"),
                GetDisabledReason())
        End If

        If btnIncludeSchema IsNot Nothing Then
            btnIncludeSchema.Enabled = designMode
            btnIncludeSchema.ToolTipText = If(designMode,
                Localizer.Get("MnuTooltip_IncludeSchema", "Include schema name in the generated query"),
                GetDisabledReason())
        End If

        If cboCommand IsNot Nothing Then
            cboCommand.Enabled = designMode
        End If

        If cboDistinct IsNot Nothing Then
            ' DISTINCT and TOP apply only to SELECT; the target list only to other commands.
            cboDistinct.Enabled = designMode AndAlso selectMode
        End If

        If txtTop IsNot Nothing Then
            txtTop.Enabled = designMode AndAlso selectMode
        End If

        If cboTarget IsNot Nothing Then
            cboTarget.Enabled = designMode AndAlso Not selectMode
        End If

    End Sub

    Private Sub OnFormatSqlToggled(sender As Object, e As EventArgs) Handles btnFormatSql.CheckedChanged
        editor.HighlightingEnabled = True
        ' Programmatic toggles only update the controls and never reparse the editor text.
        If _isSyncing Then
            RefreshControlStates()
            If Not btnFormatSql.Checked Then
                editor.RefreshHighlighting()
            End If
            Return
        End If

        ' Entering design mode reparses the script; leaving it keeps the script as typed.
        If btnFormatSql.Checked Then
            ReparseEditorSql()
        Else
            RefreshControlStates()
            editor.RefreshHighlighting()
        End If
    End Sub

    Private Function ReparseEditorSql() As Boolean
        If editor Is Nothing Then
            Return True
        End If

        Dim sql = editor.EditorText

        Dim catalogLoaded = _schema IsNot Nothing AndAlso _connection IsNot Nothing
        ' Without a loaded schema and connection, with empty text or with the language flag,
        ' nothing is parsed and the design view is kept.
        If Not catalogLoaded OrElse String.IsNullOrWhiteSpace(sql) OrElse MatchesLanguageFlag(sql) Then
            RefreshControlStates()
            RefreshSql(True)
            Return True
        End If

        Dim sqlToCompare = String.Empty
        Try
            sqlToCompare = GenerateSql()
        Catch
            sqlToCompare = String.Empty
        End Try

        ' Text that equals the generated SQL needs no reparse, which keeps the current grid
        ' layout.
        If AreSqlEqual(sql, sqlToCompare) Then
            RefreshControlStates()
            RefreshSql(True)
            Return True
        End If

        Try
            Dim loadedQuery = QueryParser.LoadFromSql(sql)
            ' The parsed query is bound before it is loaded into the grid.
            BindQuery(loadedQuery)
            LoadIntoDesigner(loadedQuery)
            RefreshControlStates()
            Return True
        Catch ex As Exception
            SharedTaskDialog.MsgOk(String.Format(Localizer.Get("MsgOpenQuery_Error", "Error when opening selected query: {0}"), ex.Message), SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.Get("App_MsgCritical", "Critical Message"), Me)
            ' Unchecking raises CheckedChanged again, which puts the form back in script mode.
            btnFormatSql.Checked = False
            Return False
        End Try

    End Function

    Private Shared Function AreSqlEqual(left As String, right As String) As Boolean
        ' Ordinal: case or inner whitespace changes count as edits and force a reparse.
        Return String.Equals(NormalizeLineEndings(left), NormalizeLineEndings(right), StringComparison.Ordinal)
    End Function

    Private Shared Function NormalizeLineEndings(sql As String) As String
        If sql Is Nothing Then
            Return String.Empty
        End If

        ' CRLF is replaced before lone CR so "a\r\nb" becomes "a\nb", not "a\n\nb".
        Return sql.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Trim()
    End Function

#End Region

    ''' <summary>
    ''' Why functions cannot be offered: there is no connection, or its dialect is not known.
    ''' </summary>
    Private Function GetMissingDialectMessage() As String
        Return Localizer.Get("MnuTooltip_FunctionsUnavailable", "Functions need a connection whose database type is known")
    End Function

End Class
