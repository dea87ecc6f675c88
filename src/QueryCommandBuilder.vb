Imports System.Text
Imports IxviVik

''' <summary>
''' Responsible for turning the current visual query into executable SQL.
''' </summary>
Friend NotInheritable Class QueryCommandBuilder

    ''' <summary>
    ''' Only shared members exist, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function BuildCommand(queryModel As QueryDefinition, dialect As DatabaseDialect) As AnalysisQuery
        If queryModel Is Nothing Then
            Throw New ArgumentNullException(NameOf(queryModel))
        End If

        ' These checks run before the target is resolved. Resolution falls back to Tables(0),
        ' which would fail on an empty list.
        If queryModel.CommandType = QueryCommandType.Unknown Then
            Throw New InvalidOperationException("Select a valid SQL command before generating the statement.")
        End If

        If queryModel.Tables.Count = 0 Then
            Throw New InvalidOperationException(Localizer.Translate("NoTablesIncluded", "No tables are included in the query."))
        End If

        Dim targetTable = ResolveTargetTable(queryModel)
        ValidateDefinition(queryModel, dialect, targetTable)

        Dim info = New AnalysisQuery() With {
            .TargetTable = targetTable
        }

        ' Column references are qualified except for Access and SQLite. Those two dialects
        ' never get schema prefixes and cannot pass validation with joins, so bare column
        ' names are enough.
        Dim whereClause = BuildWhereClause(queryModel, dialect, dialect <> DatabaseDialect.MicrosoftAccess AndAlso Not (dialect = DatabaseDialect.SQLite))
        Dim targetJoins = GetJoins(queryModel, targetTable)

        If queryModel.CommandType = QueryCommandType.UpdateCommand Then
            info.CommandSql = GenerateUpdateSql(queryModel, dialect, targetTable, targetJoins, whereClause)
        Else
            info.CommandSql = GenerateDeleteSql(queryModel, dialect, targetTable, targetJoins, whereClause)
        End If

        ' whereClause is passed by value. Join conditions merged into it inside the PostgreSQL
        ' branches stay local, and the count query adds its own.
        info.CountSql = GenerateCountSql(queryModel, dialect, targetTable, whereClause)
        Return info
    End Function

    Private Shared Function ResolveTargetTable(queryModel As QueryDefinition) As QueryTable
        Dim targetTable As QueryTable = Nothing
        If queryModel.TargetTableId.HasValue Then
            targetTable = queryModel.Tables.Find(Function(t) t.Id = queryModel.TargetTableId.Value)
        End If
        ' A missing TargetTableId, or one that matches no included table, falls back to the
        ' first table.
        If targetTable Is Nothing Then
            targetTable = queryModel.Tables(0)
        End If
        Return targetTable
    End Function

    Private Shared Sub ValidateDefinition(queryModel As QueryDefinition, dialect As DatabaseDialect, targetTable As QueryTable)
        If targetTable Is Nothing Then
            Throw New InvalidOperationException("Select an included table before generating the statement.")
        End If
        If targetTable.SchemaTable.IsView Then
            Throw New InvalidOperationException("View-backed tables cannot be edited. Remove the table and add an editable source.")
        End If

        ' Any DISTINCT, GROUP BY, HAVING, OR HAVING or aggregate on any column rejects the
        ' query, whatever the command type.
        If queryModel.Distinct OrElse queryModel.Columns.Any(Function(c) c.GroupBy OrElse Not String.IsNullOrWhiteSpace(c.Having) OrElse Not String.IsNullOrWhiteSpace(c.OrHaving) OrElse Not String.IsNullOrWhiteSpace(c.Aggregate)) Then
            Throw New InvalidOperationException("Remove GROUP BY, HAVING, or aggregate functions before generating a DISTINCT statement.")
        End If

        If queryModel.Tables.Count > 1 AndAlso Not AreTablesConnected(queryModel, targetTable) Then
            Throw New InvalidOperationException("All tables must be linked before generating a single SQL statement.")
        End If

        ' For PostgreSQL, only inner joins are accepted.
        If dialect = DatabaseDialect.PostgreSql AndAlso queryModel.Joins.Any(Function(j) j.JoinType <> QueryJoinType.InnerJoin) Then
            Throw New NotSupportedException("PostgreSQL update commands do not support FULL OUTER JOIN.")
        End If

        ' Joins are accepted only for the dialects listed in SupportsSingleStatementJoins.
        If queryModel.Joins.Count > 0 AndAlso Not SupportsSingleStatementJoins(dialect) Then
            Throw New NotSupportedException($"{DialectNames.GetDialectName(dialect)} requires running these joins as separate SELECT statements.")
        End If

        If queryModel.CommandType = QueryCommandType.UpdateCommand Then
            ' Only target-table columns with a non-blank UpdateValue become assignments.
            ' Update values set on other tables are ignored.
            Dim updateColumns = queryModel.Columns.Where(Function(c) c.Table Is targetTable AndAlso Not String.IsNullOrWhiteSpace(c.UpdateValue)).ToList()
            If updateColumns.Count = 0 Then
                Throw New InvalidOperationException("Set at least one update column value before generating the UPDATE statement.")
            End If
            ' A target column with an Expression or Aggregate cannot be assigned.
            If updateColumns.Any(Function(c) Not String.IsNullOrWhiteSpace(c.Expression) OrElse Not String.IsNullOrWhiteSpace(c.Aggregate)) Then
                Throw New InvalidOperationException("GROUP BY, HAVING, or aggregate functions cannot be used with UPDATE statements.")
            End If
        End If
    End Sub

    Private Shared Function GetUpdateTarget(queryModel As QueryDefinition, dialect As DatabaseDialect, targetTable As QueryTable, column As QueryColumn) As String
        ' A multi-table MySQL UPDATE needs the table-qualified column in SET. The other
        ' dialects take a bare column of the updated table.
        If dialect = DatabaseDialect.MySql Then
            Dim qualifier = FormatIdentifier(GetTableQualifier(queryModel, targetTable), dialect)
            Return $"{qualifier}.{FormatIdentifier(column.SourceColumn, dialect)}"
        End If

        Return FormatIdentifier(column.SourceColumn, dialect)
    End Function

    Private Shared Function AreTablesConnected(queryModel As QueryDefinition, targetTable As QueryTable) As Boolean
        ' Fixed-point search that treats joins as undirected links. Each pass may add tables
        ' reached from already connected ones. It stops after a pass that adds nothing, so it
        ' runs at most one pass more than the number of joins.
        Dim connected = New HashSet(Of Guid) From {targetTable.Id}
        Dim changed = True
        While changed
            changed = False
            For Each join In queryModel.Joins
                If connected.Contains(join.LeftTable.Id) AndAlso Not connected.Contains(join.RightTable.Id) Then
                    connected.Add(join.RightTable.Id)
                    changed = True
                ElseIf connected.Contains(join.RightTable.Id) AndAlso Not connected.Contains(join.LeftTable.Id) Then
                    connected.Add(join.LeftTable.Id)
                    changed = True
                End If
            Next
        End While
        Return queryModel.Tables.All(Function(t) connected.Contains(t.Id))
    End Function

    ''' <summary>
    ''' Only SQL Server, MySQL and PostgreSQL are allowed to emit joins in one statement.
    ''' </summary>
    Private Shared Function SupportsSingleStatementJoins(dialect As DatabaseDialect) As Boolean
        Return dialect = DatabaseDialect.SqlServer OrElse
               dialect = DatabaseDialect.MySql OrElse
               dialect = DatabaseDialect.PostgreSql
    End Function

    ''' <summary>
    ''' Returns False for a missing model. Returns True only when some column has a non-blank
    ''' Filter or OrFilter.
    ''' </summary>
    Public Shared Function HasFilters(queryModel As QueryDefinition) As Boolean
        If queryModel Is Nothing Then
            Return False
        End If
        Return queryModel.Columns.Any(Function(c) Not String.IsNullOrWhiteSpace(c.Filter) OrElse Not String.IsNullOrWhiteSpace(c.OrFilter))
    End Function

    Private Shared Function GenerateUpdateSql(queryModel As QueryDefinition, dialect As DatabaseDialect, targetTable As QueryTable, joinDefinitions As List(Of QueryJoin), whereClause As String) As String
        Dim updateColumns = queryModel.Columns.Where(Function(c) c.Table Is targetTable AndAlso Not String.IsNullOrWhiteSpace(c.UpdateValue)).ToList()
        ' Each assignment goes on its own indented line. UpdateValue is inserted as trimmed
        ' SQL text, not as a parameter.
        Dim assignmentSql = String.Join($",{Environment.NewLine}", updateColumns.Select(Function(c) $"    {GetUpdateTarget(queryModel, dialect, targetTable, c)} = {c.UpdateValue.Trim()}"))

        Dim sb = New StringBuilder()
        Select Case dialect
            Case DatabaseDialect.SqlServer
                sb.Append("UPDATE ").Append(FormatIdentifier(GetTableQualifier(queryModel, targetTable), dialect)).AppendLine()
                sb.AppendLine("SET")
                sb.AppendLine(assignmentSql)
                ' SQL Server updates the table by its qualifier, the alias or the bare name.
                ' That qualifier has to match how the table appears in the FROM join chain.
                sb.Append("FROM ").AppendLine(GetJoinStatement(queryModel, dialect))
            Case DatabaseDialect.MySql
                sb.Append("UPDATE ").AppendLine(GetJoinStatement(queryModel, dialect))
                sb.AppendLine("SET")
                sb.AppendLine(assignmentSql)
            Case DatabaseDialect.PostgreSql
                ' includeAlias is False here, so the alias is appended separately after the
                ' table name.
                sb.Append("UPDATE ").Append(GetFromClause(queryModel, targetTable, dialect, False))
                If HasTableAlias(queryModel, targetTable) Then
                    sb.Append(" AS ").Append(FormatIdentifier(targetTable.DisplayName, dialect))
                End If
                sb.AppendLine()
                sb.AppendLine("SET")
                sb.AppendLine(assignmentSql)
                ' PostgreSQL lists the other tables in FROM. Their join conditions are moved
                ' into WHERE because this form has no JOIN ... ON for them.
                Dim extraTables = queryModel.Tables.Where(Function(t) t IsNot targetTable).ToList()
                If extraTables.Count > 0 Then
                    sb.Append("FROM ").AppendLine(String.Join(", ", extraTables.Select(Function(t) GetFromClause(queryModel, t, dialect, True))))
                End If
                whereClause = AppendJoinsToWhere(GetJoinClauses(queryModel, dialect), whereClause)
            Case Else
                sb.Append("UPDATE ").AppendLine(GetFromClause(queryModel, targetTable, dialect, False))
                sb.AppendLine("SET")
                sb.AppendLine(assignmentSql)
        End Select

        If Not String.IsNullOrWhiteSpace(whereClause) Then
            sb.Append("WHERE ").AppendLine(whereClause)
        End If

        ' TrimEnd removes the trailing newline left by the last AppendLine.
        Return sb.ToString().TrimEnd()
    End Function

    Private Shared Function GenerateDeleteSql(queryModel As QueryDefinition, dialect As DatabaseDialect, targetTable As QueryTable, joinDefinitions As List(Of QueryJoin), whereClause As String) As String
        Dim sb = New StringBuilder()

        Select Case dialect
            Case DatabaseDialect.SqlServer, DatabaseDialect.MySql
                ' The target is named by its qualifier and FROM holds the join chain, so the
                ' qualified columns in WHERE resolve, with or without joins or an alias.
                sb.Append("DELETE ").Append(FormatIdentifier(GetTableQualifier(queryModel, targetTable), dialect)).AppendLine()
                sb.Append("FROM ").AppendLine(GetJoinStatement(queryModel, dialect))
            Case DatabaseDialect.PostgreSql
                sb.Append("DELETE FROM ").Append(GetFromClause(queryModel, targetTable, dialect, False))
                If HasTableAlias(queryModel, targetTable) Then
                    sb.Append(" AS ").Append(FormatIdentifier(targetTable.DisplayName, dialect))
                End If
                sb.AppendLine()

                Dim extraTables = queryModel.Tables.Where(Function(t) t IsNot targetTable).ToList()
                If extraTables.Count > 0 Then
                    sb.Append("USING ").AppendLine(String.Join(", ", extraTables.Select(Function(t) GetFromClause(queryModel, t, dialect, True))))
                End If

                whereClause = AppendJoinsToWhere(GetJoinClauses(queryModel, dialect), whereClause)
            Case Else
                sb.Append("DELETE FROM ").AppendLine(GetFromClause(queryModel, targetTable, dialect, False))
        End Select

        If Not String.IsNullOrWhiteSpace(whereClause) Then
            sb.Append("WHERE ").AppendLine(whereClause)
        End If

        Return sb.ToString().TrimEnd()
    End Function

    Private Shared Function BuildWhereClause(queryModel As QueryDefinition, dialect As DatabaseDialect, useQualified As Boolean) As String
        Dim andConditions = New List(Of String)()
        Dim orConditions = New List(Of String)()
        Dim whereClause As String

        For Each column In queryModel.Columns
            If Not String.IsNullOrWhiteSpace(column.Filter) Then
                andConditions.Add(SqlConditionFormatter.BuildCondition(GetColumnReference(queryModel, column, dialect, useQualified), column.Filter, GetColumnDataType(column), dialect))
            End If
            If Not String.IsNullOrWhiteSpace(column.OrFilter) Then
                orConditions.Add(SqlConditionFormatter.BuildCondition(GetColumnReference(queryModel, column, dialect, useQualified), column.OrFilter, GetColumnDataType(column), dialect))
            End If
        Next

        ' AND filters come first, then all OR filters in one parenthesised group. Filters a
        ' and b with OR filters c and d give "a AND b OR (c OR d)". Since AND binds tighter,
        ' this reads as (a AND b) OR (c OR d).
        whereClause = String.Join(" AND ", andConditions)
        If orConditions.Count > 0 Then
            If whereClause.Length > 0 Then
                whereClause &= " OR "
            End If
            whereClause = whereClause & "(" & String.Join(" OR ", orConditions) & ")"
        End If
        Return whereClause
    End Function

    Private Shared Function GenerateCountSql(queryModel As QueryDefinition, dialect As DatabaseDialect, targetTable As QueryTable, whereClause As String) As String
        Dim countExpression As String
        Dim fromClause As String
        Dim countWhereClause = whereClause

        ' With joins, PostgreSQL counts over a comma-separated table list with the join
        ' conditions in WHERE. This matches the UPDATE form above.
        If dialect = DatabaseDialect.PostgreSql AndAlso queryModel.Joins.Count > 0 Then
            fromClause = String.Join(", ", queryModel.Tables.Select(Function(t) GetFromClause(queryModel, t, dialect, True)))
            countWhereClause = AppendJoinsToWhere(GetJoinClauses(queryModel, dialect), countWhereClause)
        Else
            If queryModel.Joins.Count > 0 Then
                fromClause = GetJoinStatement(queryModel, dialect)
            Else
                fromClause = GetFromClause(queryModel, targetTable, dialect, True)
            End If
        End If

        Dim keyColumns = targetTable.SchemaTable.Columns.Where(Function(c) c.IsPrimaryKey).ToList()
        If queryModel.Joins.Count > 0 AndAlso keyColumns.Count > 0 Then
            Dim keyColumnNames = String.Join(", ", keyColumns.Select(Function(c) FormatIdentifier(GetTableQualifier(queryModel, targetTable), dialect) & "." & FormatIdentifier(c.Name, dialect)))
            Dim countSql = New StringBuilder()
            countSql.AppendLine("SELECT COUNT(*) FROM (")
            countSql.AppendLine("    SELECT DISTINCT")
            countSql.Append("        ").AppendLine(keyColumnNames)
            countSql.Append("    FROM ").AppendLine(fromClause.Replace(Environment.NewLine, Environment.NewLine & "    "))
            If Not String.IsNullOrWhiteSpace(countWhereClause) Then
                countSql.Append("    WHERE ").AppendLine(countWhereClause)
            End If
            countSql.Append(") AS JoinedRecords")
            countExpression = countSql.ToString().TrimEnd()
        Else
            Dim countSql = New StringBuilder()
            countSql.AppendLine("SELECT COUNT(*)")
            countSql.Append("FROM ").AppendLine(fromClause)
            If Not String.IsNullOrWhiteSpace(countWhereClause) Then
                countSql.Append("WHERE ").AppendLine(countWhereClause)
            End If
            countExpression = countSql.ToString().TrimEnd()
        End If

        Return countExpression
    End Function

    Private Shared Function GetColumnReference(queryModel As QueryDefinition, column As QueryColumn, dialect As DatabaseDialect, useQualified As Boolean) As String
        ' A non-blank Expression replaces the column reference verbatim, whether or not it is
        ' qualified.
        If Not String.IsNullOrWhiteSpace(column.Expression) Then
            Return column.Expression.Trim()
        End If
        If Not useQualified Then
            Return FormatIdentifier(column.SourceColumn, dialect)
        End If
        Return FormatIdentifier(GetTableQualifier(queryModel, column.Table), dialect) & "." & FormatIdentifier(column.SourceColumn, dialect)
    End Function

    Private Shared Function GetJoinStatement(queryModel As QueryDefinition, dialect As DatabaseDialect) As String
        ' The join chain always starts from the first included table, not from the target
        ' table.
        Dim builder = New StringBuilder(GetFromClause(queryModel, queryModel.Tables(0), dialect, True))
        Dim joinedTables = New HashSet(Of Guid) From {queryModel.Tables(0).Id}
        Dim remainingJoins = New List(Of QueryJoin)(queryModel.Joins)
        Dim madeProgress = True
        ' Keep making passes while any join attaches a new table. A join whose tables are both
        ' already placed, or neither yet placed, stays in the list. If no pass attaches
        ' anything, the loop ends.
        While remainingJoins.Count > 0 AndAlso madeProgress
            madeProgress = False
            ' Walk the list backwards so that RemoveAt(i) does not shift the joins still
            ' waiting to be visited in this pass.
            For i = remainingJoins.Count - 1 To 0 Step -1
                Dim join = remainingJoins(i)
                Dim nextTable As QueryTable = Nothing
                Dim joinType = join.JoinType
                If joinedTables.Contains(join.LeftTable.Id) AndAlso Not joinedTables.Contains(join.RightTable.Id) Then
                    nextTable = join.RightTable
                ElseIf joinedTables.Contains(join.RightTable.Id) AndAlso Not joinedTables.Contains(join.LeftTable.Id) Then
                    nextTable = join.LeftTable
                    If joinType = QueryJoinType.LeftJoin Then
                        joinType = QueryJoinType.RightJoin
                    ElseIf joinType = QueryJoinType.RightJoin Then
                        joinType = QueryJoinType.LeftJoin
                    End If
                End If
                If nextTable IsNot Nothing Then
                    builder.Append(Environment.NewLine).Append(GetDialectJoinText(joinType)).Append(" "c).Append(GetFromClause(queryModel, nextTable, dialect, True)).Append(" ON ").Append(BuildJoinCondition(queryModel, join, dialect))
                    builder.Append(GetOtherJoinConditions(queryModel, dialect, remainingJoins, join, nextTable, joinedTables))
                    joinedTables.Add(nextTable.Id)
                    remainingJoins.RemoveAt(i)
                    madeProgress = True
                End If
            Next
        End While

        ' Tables that no join reached are added with CROSS JOIN, so every included table still
        ' appears in the FROM text.
        For Each table In queryModel.Tables.Where(Function(t) Not joinedTables.Contains(t.Id))
            builder.Append(Environment.NewLine).Append("CROSS JOIN ").Append(GetFromClause(queryModel, table, dialect, True))
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' The other joins between a table being placed and the tables placed before it, such as the
    ''' second column of a two-column key, join the same ON clause. They stay in the list, where
    ''' both their tables are then placed, so they are written once.
    ''' </summary>
    Private Shared Function GetOtherJoinConditions(queryModel As QueryDefinition, dialect As DatabaseDialect, joins As List(Of QueryJoin), placing As QueryJoin, table As QueryTable, placed As HashSet(Of Guid)) As String
        Return String.Concat(joins.Where(Function(j) j IsNot placing AndAlso
            ((j.LeftTable.Id = table.Id AndAlso placed.Contains(j.RightTable.Id)) OrElse (j.RightTable.Id = table.Id AndAlso placed.Contains(j.LeftTable.Id)))).
            Select(Function(j) " AND " & BuildJoinCondition(queryModel, j, dialect)))
    End Function

    Private Shared Function GetJoinClauses(queryModel As QueryDefinition, dialect As DatabaseDialect) As String
        Return String.Join(" AND ", queryModel.Joins.Select(Function(j) BuildJoinCondition(queryModel, j, dialect)))
    End Function

    Private Shared Function BuildJoinCondition(queryModel As QueryDefinition, join As QueryJoin, dialect As DatabaseDialect) As String
        Dim condition = $"{FormatIdentifier(GetTableQualifier(queryModel, join.LeftTable), dialect)}.{FormatIdentifier(join.LeftColumn, dialect)} = {FormatIdentifier(GetTableQualifier(queryModel, join.RightTable), dialect)}.{FormatIdentifier(join.RightColumn, dialect)}"
        If Not String.IsNullOrWhiteSpace(join.AdditionalCondition) Then
            condition = condition & " AND " & EnsureParenthesized(join.AdditionalCondition)
        End If
        Return condition
    End Function

    Private Shared Function EnsureParenthesized(condition As String) As String
        Dim trimmed = String.Concat(condition).Trim()
        If trimmed.Length = 0 Then
            Return String.Empty
        End If
        ' Only text containing OR is wrapped. An AND-only condition keeps its meaning when
        ' joined by AND to the equality test.
        If Not HasOrOperator(trimmed) Then
            Return trimmed
        End If
        ' Text that already starts with "(" and ends with ")" is wrapped too, as "(a) OR (b)" is
        ' not one parenthesised part.
        Return String.Concat("(", trimmed, ")")
    End Function

    Private Shared Function HasOrOperator(condition As String) As Boolean
        Dim normalized = String.Concat(condition).Trim()
        ' The spaces around OR keep words such as ORDER or COLOR from matching. The test
        ' ignores case.
        Return normalized.IndexOf(" OR ", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               normalized.StartsWith("OR ", StringComparison.OrdinalIgnoreCase) OrElse
               normalized.EndsWith(" OR", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function GetJoins(queryModel As QueryDefinition, table As QueryTable) As List(Of QueryJoin)
        Return queryModel.Joins.Where(Function(j) j.LeftTable Is table OrElse j.RightTable Is table).ToList()
    End Function

    Private Shared Function AppendJoinsToWhere(joinClauses As String, whereClause As String) As String
        ' If either part is blank, the other is returned unchanged.
        If String.IsNullOrWhiteSpace(joinClauses) Then
            Return whereClause
        End If
        If String.IsNullOrWhiteSpace(whereClause) Then
            Return joinClauses
        End If
        ' Join conditions come first, and the whole result is wrapped in parentheses. The filters
        ' are wrapped too, so an OR among them cannot bypass the join conditions.
        Return "(" & joinClauses & " AND (" & whereClause & "))"
    End Function

    Private Shared Function GetDialectJoinText(joinType As QueryJoinType) As String
        If joinType = QueryJoinType.LeftJoin Then
            Return "LEFT JOIN"
        ElseIf joinType = QueryJoinType.RightJoin Then
            Return "RIGHT JOIN"
        Else
            Return "INNER JOIN"
        End If
    End Function

    Private Shared Function GetFromClause(queryModel As QueryDefinition, table As QueryTable, dialect As DatabaseDialect, includeAlias As Boolean) As String
        Dim baseName = FormatIdentifier(table.SchemaTable.Name, dialect)
        ' The schema prefix is added only when the global setting is on. It is never added for
        ' Access or SQLite, and only when a schema name exists.
        If IdentifierQuoter.IncludeSchemaNames Then
            Select Case dialect
                Case DatabaseDialect.MicrosoftAccess, DatabaseDialect.SQLite
                Case Else
                    If Not String.IsNullOrWhiteSpace(table.SchemaTable.SchemaName) Then
                        baseName = FormatIdentifier(table.SchemaTable.SchemaName, dialect) & "." & baseName
                    End If
            End Select
        End If
        ' The alias is added only when asked for and an alias name is set. Callers that place
        ' the alias themselves pass False.
        If includeAlias Then
            If HasTableAlias(queryModel, table) Then
                baseName = baseName & " AS " & FormatIdentifier(table.DisplayName, dialect)
            End If
        End If
        Return baseName
    End Function

    ''' <summary>
    ''' Any missing model, table or schema table counts as having no alias.
    ''' </summary>
    Private Shared Function HasTableAlias(queryModel As QueryDefinition, table As QueryTable) As Boolean
        Return queryModel IsNot Nothing AndAlso
               table IsNot Nothing AndAlso table.SchemaTable IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(table.AliasName)
    End Function

    ''' <summary>
    ''' The qualifier is the display name when an alias is set. Otherwise it is the bare table
    ''' name, without a schema, so it must match how GetFromClause named the table.
    ''' </summary>
    Private Shared Function GetTableQualifier(queryModel As QueryDefinition, table As QueryTable) As String
        If HasTableAlias(queryModel, table) Then
            Return table.DisplayName
        Else
            Return table.SchemaTable.Name
        End If
    End Function

    Private Shared Function FormatIdentifier(value As String, dialect As DatabaseDialect) As String
        Return IdentifierQuoter.FormatIdentifier(dialect, value)
    End Function

    Private Shared Function GetColumnDataType(column As QueryColumn) As String
        If column Is Nothing OrElse column.Table Is Nothing OrElse column.Table.SchemaTable Is Nothing Then
            Return String.Empty
        End If
        For Each schemaColumn In column.Table.SchemaTable.Columns
            ' Column names match without regard to case. DisplayDataType wins over DataType
            ' when set.
            If String.Equals(schemaColumn.Name, column.SourceColumn, StringComparison.OrdinalIgnoreCase) Then
                If Not String.IsNullOrWhiteSpace(schemaColumn.DisplayDataType) Then
                    Return schemaColumn.DisplayDataType
                Else
                    Return schemaColumn.DataType
                End If
            End If
        Next
        ' An unmatched column yields an empty type string.
        Return String.Empty
    End Function

End Class
