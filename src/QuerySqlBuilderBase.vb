Imports System.Text
Imports IxviVik

Friend MustInherit Class QuerySqlBuilderBase
    Implements ISqlBuilder

    Private _query As QueryDefinition

    Protected MustOverride ReadOnly Property Dialect As DatabaseDialect

    ''' <summary>
    ''' AND conditions come first, and the OR group is parenthesised and ORed onto them. For
    ''' example, a and b with c and d give "a AND b OR (c OR d)". With no AND conditions it gives
    ''' "(c OR d)". With both lists empty, nothing is written.
    ''' </summary>
    Private Shared Sub AppendFilterClause(builder As StringBuilder, clauseKeyword As String, conditions As List(Of String), orConditions As List(Of String))
        If conditions.Count = 0 AndAlso orConditions.Count = 0 Then
            Return
        End If

        builder.Append(clauseKeyword).Append(StringTable.ReadString(31068))

        If conditions.Count > 0 Then
            builder.Append(String.Join(" AND ", conditions))
        End If

        If orConditions.Count > 0 Then
            If conditions.Count > 0 Then
                builder.Append(" OR ")
            End If
            builder.Append("(").Append(String.Join(" OR ", orConditions)).Append(")")
        End If

        builder.AppendLine()
    End Sub

    Protected MustOverride Function QuoteIdentifier(value As String) As String

    Protected MustOverride Function FormatTable(table As QueryTable) As String

    Protected Overridable Function GetSelectModifiers(query As QueryDefinition) As String
        Return String.Empty
    End Function

    Protected Overridable Function GetSuffix(query As QueryDefinition) As String
        Return String.Empty
    End Function

    Protected Overridable Function GetFromClause(query As QueryDefinition) As String
        ' Callers must ensure Tables holds at least one entry; BuildSql returns early when it is
        ' empty.
        Dim fromClause As String = FormatTable(query.Tables(0))

        Dim seen As New HashSet(Of Guid)
        seen.Add(query.Tables(0).Id)

        Dim remainingJoins As New List(Of QueryJoin)(query.Joins)
        Dim progressMade As Boolean = True

        ' Each pass places every join that touches exactly one placed table, so joins listed in
        ' any order still chain off the first table. The loop ends once a full pass places
        ' nothing.
        While remainingJoins.Count > 0 AndAlso progressMade
            progressMade = False
            ' Walking backwards keeps the indices still to be visited valid after RemoveAt.
            For i As Integer = remainingJoins.Count - 1 To 0 Step -1
                Dim join = remainingJoins(i)
                If seen.Contains(join.LeftTable.Id) AndAlso Not seen.Contains(join.RightTable.Id) Then
                    fromClause &= Environment.NewLine & GetJoinKeyword(join.JoinType) & StringTable.ReadString(31068) & $"{FormatTable(join.RightTable)} ON {GetJoinCondition(join)}{GetOtherJoinConditions(remainingJoins, join, join.RightTable, seen)}"
                    seen.Add(join.RightTable.Id)
                    remainingJoins.RemoveAt(i)
                    progressMade = True
                    Continue For
                End If

                ' Only the right table is placed here, so the join is written from its side with
                ' the sides swapped. LEFT becomes RIGHT, and RIGHT becomes LEFT, so the same rows
                ' are kept. INNER stays unchanged.
                If seen.Contains(join.RightTable.Id) AndAlso Not seen.Contains(join.LeftTable.Id) Then
                    fromClause &= Environment.NewLine & GetJoinKeyword(InvertJoinType(join.JoinType)) & StringTable.ReadString(31068) & $"{FormatTable(join.LeftTable)} ON {GetJoinCondition(join)}{GetOtherJoinConditions(remainingJoins, join, join.LeftTable, seen)}"
                    seen.Add(join.LeftTable.Id)
                    remainingJoins.RemoveAt(i)
                    progressMade = True
                End If
            Next
        End While

        ' Tables that no placed join reaches are still listed, one per line, after the joined
        ' ones.
        For Each table As QueryTable In query.Tables.Where(Function(t) Not seen.Contains(t.Id))
            fromClause &= Environment.NewLine & StringTable.ReadString(31080) & FormatTable(table)
        Next

        Return fromClause
    End Function

    ''' <summary>
    ''' The other joins between a table being placed and the tables placed before it, such as the
    ''' second column of a two-column key, join the same ON clause. They stay in the list, where
    ''' both their tables are then placed, so they are written once.
    ''' </summary>
    Private Function GetOtherJoinConditions(joins As List(Of QueryJoin), placing As QueryJoin, table As QueryTable, placed As HashSet(Of Guid)) As String
        Return String.Concat(joins.Where(Function(j) j IsNot placing AndAlso
            ((j.LeftTable.Id = table.Id AndAlso placed.Contains(j.RightTable.Id)) OrElse (j.RightTable.Id = table.Id AndAlso placed.Contains(j.LeftTable.Id)))).
            Select(Function(j) " AND " & GetJoinCondition(j)))
    End Function

    Public Function Generate(query As QueryDefinition) As String Implements ISqlBuilder.BuildSql
        _query = query

        If query.Tables.Count = 0 Then
            Return StringTable.ReadString(31103) & Localizer.GetString(StringTable.ReadString(31110), StringTable.ReadString(31147))
        End If

        Dim sql As New StringBuilder()

        sql.Append("SELECT")
        If query.Distinct Then sql.Append(" DISTINCT")
        sql.Append(GetSelectModifiers(query))

        Dim selectedColumns = query.Columns.Where(Function(c) c.Visible).ToList()
        If selectedColumns.Count = 0 Then
            sql.AppendLine(StringTable.ReadString(31242))
        Else
            sql.AppendLine()
            For i As Integer = 0 To selectedColumns.Count - 1
                sql.Append(StringTable.ReadString(31245)).Append(BuildColumnReference(selectedColumns(i)))
                ' The separator goes after every column except the last.
                If i < selectedColumns.Count - 1 Then sql.Append(StringTable.ReadString(31254))
                sql.AppendLine()
            Next
        End If

        ' The clauses are appended in the order SQL requires: WHERE, GROUP BY, HAVING, ORDER BY,
        ' then any dialect suffix.
        sql.Append(StringTable.ReadString(31257)).AppendLine(GetFromClause(query))
        AppendFilterConditions(sql, query)
        AppendGroupByClause(sql, query)
        AppendHavingClause(sql, query)
        AppendOrderByClause(sql, query)
        sql.Append(GetSuffix(query))

        ' Each clause ends with a line break, so the trailing one is trimmed.
        Return sql.ToString().TrimEnd()
    End Function

    Private Sub AppendFilterConditions(sqlBuilder As StringBuilder, query As QueryDefinition)
        Dim whereConditions As New List(Of String)()
        Dim orConditions As New List(Of String)()

        For Each column As QueryColumn In query.Columns
            If Not String.IsNullOrWhiteSpace(column.Filter) Then
                whereConditions.Add(SqlConditionFormatter.BuildCondition(GetColumnExpression(column), column.Filter, GetColumnType(column), Me.Dialect))
            End If
            If Not String.IsNullOrWhiteSpace(column.OrFilter) Then
                orConditions.Add(SqlConditionFormatter.BuildCondition(GetColumnExpression(column), column.OrFilter, GetColumnType(column), Me.Dialect))
            End If
        Next

        AppendFilterClause(sqlBuilder, "WHERE", whereConditions, orConditions)
    End Sub

    Private Sub AppendOrderByClause(sqlBuilder As StringBuilder, query As QueryDefinition)
        ' OrderBy is a stable sort, so columns with equal SortOrder keep their column-list order.
        Dim orderColumns As List(Of QueryColumn) = query.Columns.Where(Function(c) c.Sort <> SortDirection.None).OrderBy(Function(c) c.SortOrder).ToList()

        If orderColumns.Count <> 0 Then
            sqlBuilder.Append($"ORDER BY{vbTab}")
            sqlBuilder.AppendLine(String.Join(", ", orderColumns.Select(Function(c) BuildOrderByReference(c) & If(c.Sort = SortDirection.Descending, " DESC", " ASC"))))
        End If
    End Sub

    Private Sub AppendGroupByClause(sqlBuilder As StringBuilder, query As QueryDefinition)
        ' Aggregated columns are left out of GROUP BY. Distinct drops repeated expressions, so two
        ' columns on the same source are grouped once.
        Dim groupByColumns = query.Columns.Where(Function(c) c.GroupBy AndAlso String.IsNullOrWhiteSpace(c.Aggregate)).Select(Function(c) GetColumnExpression(c)).Distinct().ToList()
        If groupByColumns.Count > 0 Then sqlBuilder.Append($"GROUP BY{vbTab}").AppendLine(String.Join(", ", groupByColumns))
    End Sub

    Private Sub AppendHavingClause(sqlBuilder As StringBuilder, query As QueryDefinition)
        Dim havingConditions As New List(Of String)()
        Dim orHavingConditions As New List(Of String)()

        For Each column In query.Columns
            If Not String.IsNullOrWhiteSpace(column.Having) Then
                ' HAVING compares the aggregated expression, e.g. SUM(x), rather than the raw
                ' column.
                havingConditions.Add(SqlConditionFormatter.BuildCondition(BuildAggregatedColumnExpression(column), column.Having, GetColumnType(column), Me.Dialect))
            End If
            If Not String.IsNullOrWhiteSpace(column.OrHaving) Then
                orHavingConditions.Add(SqlConditionFormatter.BuildCondition(BuildAggregatedColumnExpression(column), column.OrHaving, GetColumnType(column), Me.Dialect))
            End If
        Next

        AppendFilterClause(sqlBuilder, "HAVING", havingConditions, orHavingConditions)
    End Sub

    Protected Function GetColumnExpression(column As QueryColumn) As String
        ' A custom expression is used as typed, trimmed and not quoted. It replaces the table and
        ' column reference.
        If Not String.IsNullOrWhiteSpace(column.Expression) Then
            Return column.Expression.Trim()
        End If

        If column.Table Is Nothing Then
            Return QuoteIdentifier(column.SourceColumn)
        End If

        Return $"{QuoteIdentifier(GetTableName(column.Table))}.{QuoteIdentifier(column.SourceColumn)}"
    End Function

    Private Function BuildColumnReference(column As QueryColumn) As String
        Dim expression = BuildAggregatedColumnExpression(column)
        If Not String.IsNullOrWhiteSpace(column.AliasName) Then
            expression &= $" AS {QuoteIdentifier(column.AliasName)}"
        End If

        Return expression
    End Function

    Private Function BuildAggregatedColumnExpression(column As QueryColumn) As String
        Dim expression = GetColumnExpression(column)
        If Not String.IsNullOrWhiteSpace(column.Aggregate) Then
            expression = $"{column.Aggregate.Trim().ToUpperInvariant()}({expression})"
        End If

        Return expression
    End Function

    ''' <summary>
    ''' An alias takes precedence, so ORDER BY refers to the output name instead of repeating the
    ''' expression.
    ''' </summary>
    Private Function BuildOrderByReference(column As QueryColumn) As String
        If Not String.IsNullOrWhiteSpace(column.AliasName) Then
            Return QuoteIdentifier(column.AliasName)
        End If

        Return BuildAggregatedColumnExpression(column)
    End Function

    Protected Function GetJoinCondition(join As QueryJoin) As String
        Dim condition = $"{QuoteIdentifier(GetTableName(join.LeftTable))}.{QuoteIdentifier(join.LeftColumn)}" & StringTable.ReadString(2187) & $"{QuoteIdentifier(GetTableName(join.RightTable))}.{QuoteIdentifier(join.RightColumn)}"
        If Not String.IsNullOrWhiteSpace(join.AdditionalCondition) Then
            condition &= $" AND {NormalizeOnCondition(join.AdditionalCondition)}"
        End If

        Return condition
    End Function

    ''' <summary>
    ''' Wrapping the condition keeps its OR from splitting the whole ON clause. Without it, "a = b
    ''' AND x OR y" would match any row where y holds. A condition such as "(x) OR (y)" starts and
    ''' ends with a parenthesis and is still wrapped.
    ''' </summary>
    Private Shared Function NormalizeOnCondition(value As String) As String
        Dim normalized = (If(value, String.Empty)).Trim()
        If normalized.Length = 0 Then
            Return String.Empty
        End If

        If ContainsOrKeyword(normalized) Then
            Return $"({normalized})"
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' This is a case-insensitive text match for OR as a space-bounded word or at either end. It
    ''' does not check parenthesis nesting.
    ''' </summary>
    Private Shared Function ContainsOrKeyword(value As String) As Boolean
        Dim trimmed = If(value, String.Empty).Trim()
        Return trimmed.IndexOf(" OR ", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               trimmed.StartsWith("OR ", StringComparison.OrdinalIgnoreCase) OrElse
               trimmed.EndsWith(" OR", StringComparison.OrdinalIgnoreCase)
    End Function

    Protected Function IsAliasedTable(table As QueryTable) As Boolean
        ' An alias counts only when the table also has schema metadata.
        Return table IsNot Nothing AndAlso table.SchemaTable IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(table.AliasName)
    End Function

    Protected Function GetTableName(table As QueryTable) As String
        If table Is Nothing Then
            Return String.Empty
        End If

        If IsAliasedTable(table) Then
            Return table.DisplayName
        End If

        Return table.SchemaTable.Name
    End Function

    Protected Function GetQualifiedTableName(item As QueryTable) As String
        Dim schemaName As String = item.SchemaTable.SchemaName
        ' The schema prefix is added only when the option is on and the table has a schema name.
        If Not IdentifierQuoter.IncludeSchemaNames OrElse String.IsNullOrWhiteSpace(schemaName) Then
            Return QuoteIdentifier(item.SchemaTable.Name)
        End If

        Return $"{QuoteIdentifier(schemaName)}.{QuoteIdentifier(item.SchemaTable.Name)}"
    End Function

    Protected Shared Function GetJoinKeyword(joinType As QueryJoinType) As String
        Select Case joinType
            Case QueryJoinType.LeftJoin
                Return "LEFT JOIN"
            Case QueryJoinType.RightJoin
                Return "RIGHT JOIN"
            ' Any join type not matched above, unknown values included, is written as INNER JOIN.
            Case Else
                Return "INNER JOIN"
        End Select
    End Function

    Protected Shared Function InvertJoinType(joinType As QueryJoinType) As QueryJoinType
        Select Case joinType
            Case QueryJoinType.LeftJoin
                Return QueryJoinType.RightJoin
            Case QueryJoinType.RightJoin
                Return QueryJoinType.LeftJoin
            Case Else
                Return joinType
        End Select
    End Function

    Protected Shared Function GetColumnType(column As QueryColumn) As String
        If column Is Nothing OrElse column.Table Is Nothing OrElse column.Table.SchemaTable Is Nothing Then
            Return String.Empty
        End If

        ' The first column whose name matches, ignoring case, wins. Its display type is preferred
        ' over the raw data type. An empty result means the type is unknown.
        For Each tableColumn As ColumnInfo In column.Table.SchemaTable.Columns
            If String.Equals(tableColumn.Name, column.SourceColumn, StringComparison.OrdinalIgnoreCase) Then
                If Not String.IsNullOrWhiteSpace(tableColumn.DisplayDataType) Then Return tableColumn.DisplayDataType
                Return If(tableColumn.DataType, String.Empty)
            End If
        Next

        Return String.Empty
    End Function
End Class
