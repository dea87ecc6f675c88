Imports IxviVik

Partial Friend NotInheritable Class QueryDesignerForm
    Inherits Form

    ''' <summary>
    ''' With no connection there is no dialect, so the editor gets empty text instead of SQL.
    ''' </summary>
    Private Function GenerateSql() As String
        If _connection Is Nothing Then
            Return String.Empty
        End If

        ' SELECT goes through the dialect's own generator; UPDATE and DELETE go through the
        ' command builder, which also takes the dialect.
        If _query.CommandType = QueryCommandType.SelectCommand Then
            Return SelectSqlGenerators.ForDialect(_connection.Dialect).Generate(_query)
        End If
        Return QueryCommandBuilder.BuildCommand(_query, _connection.Dialect).CommandSql

    End Function

    ''' <summary>
    ''' Regenerates only when forced, when the format menu item does not exist, or when it is
    ''' checked; otherwise the editor text is left alone.
    ''' </summary>
    Private Sub RefreshSql(Optional force As Boolean = False)
        If _connection Is Nothing Then Exit Sub
        If force OrElse btnFormatSql Is Nothing OrElse btnFormatSql.Checked Then
            Try
                editor.EditorText = GenerateSql()
                statusLabel.Text = DialectNames.GetDialectName(_connection.Dialect)
            Catch ex As System.Exception
                editor.EditorText = StringTable.ReadString(31103) & ex.Message
                statusLabel.Text = ex.Message
            End Try
        End If
    End Sub

    Private Sub OnAutoJoinClick(sender As Object, e As EventArgs) Handles btnAutoJoin.Click
        If Not EnsureFormatAllowed(True) Then Exit Sub
        If _schema Is Nothing Then Exit Sub

        ' With fewer than two tables nothing can be joined, and no status message is shown.
        If _query.Tables.Count >= 2 Then
            ' Suggested joins run before schema relations, so JoinExists and AreTablesConnected in
            ' AddRelationJoins already see the joins that suggestions added.
            Dim definitions = SuggestedRelations.ReadDefinitions()
            Dim suggestedCount = AddSuggestedJoins(definitions)
            Dim relationCount = AddRelationJoins()
            Dim total = relationCount + suggestedCount

            diagram.Invalidate()
            RefreshQueryState()
            RefreshSql()

            If total = 0 Then
                statusLabel.Text = Localizer.GetText(StringTable.ReadString(74725), StringTable.ReadString(74748))
            Else
                statusLabel.Text = total.ToString() & StringTable.ReadString(74811) & relationCount.ToString() & StringTable.ReadString(74852) & suggestedCount.ToString() & StringTable.ReadString(2127)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one inner join per schema relation whose two tables and columns are on the diagram.
    ''' FindTable returns only the first matching table, so a repeated table only ever gets relation
    ''' joins on its first copy.
    ''' </summary>
    Private Function AddRelationJoins() As Integer
        Dim count = 0

        For Each relation In _schema.Relations
            Dim parentTable = FindTable(relation.ParentSchema, relation.ParentTable)
            Dim childTable = FindTable(relation.ChildSchema, relation.ChildTable)

            If parentTable Is Nothing OrElse childTable Is Nothing Then
                Continue For
            End If

            If Not HasColumn(parentTable, relation.ParentColumn) Then
                Continue For
            End If

            If Not HasColumn(childTable, relation.ChildColumn) Then
                Continue For
            End If

            ' Counts as existing in either table order and either column order.
            If JoinExists(parentTable, relation.ParentColumn, childTable,
                                                 relation.ChildColumn) Then
                Continue For
            End If

            Dim merged = False

            ' True with merged False means the condition is already on a join of the same pair, so
            ' it is skipped and not counted.
            If TryMergeJoinCondition(parentTable, relation.ParentColumn, childTable,
                                                 relation.ChildColumn, QueryJoinType.InnerJoin, merged) Then
                If merged Then
                    count += 1
                End If

                Continue For
            End If

            ' Tables that are already reachable through other joins get no extra join, so the
            ' relation cannot close a cycle.
            If AreTablesConnected(parentTable, childTable) Then
                Continue For
            End If

            _query.Joins.Add(New QueryJoin() With {
            .LeftTable = parentTable, .LeftColumn = relation.ParentColumn, .RightTable = childTable,
            .RightColumn = relation.ChildColumn, .JoinType = QueryJoinType.InnerJoin
        })
            count += 1
        Next

        Return count
    End Function

    ''' <summary>
    ''' Breadth-first search that treats each join as an undirected edge. Visited tables are tracked
    ''' by Id, so a cycle in the joins cannot loop forever.
    ''' </summary>
    Private Function AreTablesConnected(source As QueryTable,
                                         target As QueryTable) As Boolean
        If source Is Nothing OrElse target Is Nothing Then Return False
        ' A table always counts as connected to itself.
        If source Is target Then Return True

        Dim visited As New HashSet(Of Guid)()
        Dim pending As New Queue(Of QueryTable)()

        visited.Add(source.Id)
        pending.Enqueue(source)

        While pending.Count > 0
            Dim current = pending.Dequeue()

            For Each join In _query.Joins
                Dim neighbour As QueryTable = Nothing

                If join.LeftTable Is current Then
                    neighbour = join.RightTable
                ElseIf join.RightTable Is current Then
                    neighbour = join.LeftTable
                End If

                If neighbour Is Nothing Then Continue For
                If visited.Contains(neighbour.Id) Then Continue For

                If neighbour Is target Then
                    Return True
                End If

                visited.Add(neighbour.Id)
                pending.Enqueue(neighbour)
            Next
        End While

        Return False
    End Function



    Private Function AddSuggestedJoins(definitions As String) As Integer
        Dim count = 0
        Dim relations = SuggestedRelations.Parse(definitions)

        For Each relation In relations
            Dim sourceTables = _query.Tables.Where(Function(target) String.Equals(target.SchemaName, relation.SourceSchema, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(target.TableName, relation.SourceTable, StringComparison.OrdinalIgnoreCase)).ToList()

            For Each sourceTable In sourceTables
                If Not HasColumn(sourceTable, relation.SourceColumn) Then Continue For

                Dim targetTable = FindOrCreateJoinTable(sourceTable, relation)
                ' A relation from a table to the same table instance is never joined.
                If targetTable Is Nothing OrElse sourceTable Is targetTable Then Continue For
                If Not HasColumn(targetTable, relation.TargetColumn) Then Continue For
                If JoinExists(sourceTable, relation.SourceColumn, targetTable,
                                                     relation.TargetColumn) Then Continue For

                Dim merged = False

                If TryMergeJoinCondition(sourceTable, relation.SourceColumn, targetTable,
                                                     relation.TargetColumn, relation.JoinType, merged) Then
                    If merged Then
                        count += 1
                    End If

                    Continue For
                End If

                _query.Joins.Add(New QueryJoin() With {
                .LeftTable = sourceTable,
                .LeftColumn = relation.SourceColumn,
                .RightTable = targetTable,
                .RightColumn = relation.TargetColumn,
                .JoinType = relation.JoinType
            })
                count += 1
            Next
        Next

        Return count
    End Function

    ''' <summary>
    ''' Picks the target instance in this order: one that already has this join or could take it as
    ''' an extra condition, then one that is not yet the right side of any join, and otherwise a new
    ''' copy. It returns Nothing when the target table is not on the diagram at all, so suggestions
    ''' never bring in a table that is absent.
    ''' </summary>
    Private Function FindOrCreateJoinTable(sourceTable As QueryTable,
                                        relation As RelationInfo) As QueryTable
        Dim candidates = _query.Tables.Where(
            Function(target) String.Equals(target.SchemaName, relation.TargetSchema, StringComparison.OrdinalIgnoreCase) AndAlso
                             String.Equals(target.TableName, relation.TargetTable, StringComparison.OrdinalIgnoreCase)).ToList()

        If candidates.Count = 0 Then Return Nothing
        For Each candidate In candidates
            If JoinExists(sourceTable, relation.SourceColumn, candidate, relation.TargetColumn) OrElse HasPendingJoinCondition(sourceTable, relation.SourceColumn, candidate, relation.TargetColumn, relation.JoinType) Then
                Return candidate
            End If
        Next

        For Each candidate In candidates
            If Not _query.Joins.Any(Function(join) join.RightTable Is candidate) Then
                Return candidate
            End If
        Next

        Dim template = candidates(0)
        ' Each copy is shifted 28 units along both axes for each existing instance. With two
        ' instances at (100, 50), the new card goes to (156, 106).
        Dim offset = 28 * candidates.Count
        Dim newTable = New QueryTable() With {
            .SchemaTable = template.SchemaTable,
            .AliasName = String.Empty,
            .AliasIsAutomatic = True,
            .Position = New System.Drawing.Point(template.Position.X + offset, template.Position.Y + offset),
            .CardSize = template.CardSize
        }

        diagram.AddTable(newTable)
        Return newTable
    End Function

    Private Function FindTable(schemaName As String, tableName As String) As QueryTable
        Return _query.Tables.Find(
            Function(target) String.Equals(target.SchemaName, schemaName, StringComparison.OrdinalIgnoreCase) AndAlso
                             String.Equals(target.TableName, tableName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' False when the table or its schema table is missing. Column names compare without regard to
    ''' case.
    ''' </summary>
    Private Shared Function HasColumn(table As QueryTable, columnName As String) As Boolean
        If table IsNot Nothing AndAlso table.SchemaTable IsNot Nothing Then
            Return table.SchemaTable.Columns.Any(Function(c) String.Equals(c.Name, columnName, StringComparison.OrdinalIgnoreCase))
        End If
        Return False
    End Function

    Private Function JoinExists(leftTable As QueryTable, leftColumn As String, rightTable As QueryTable,
                                         rightColumn As String) As Boolean
        Return _query.Joins.Any(
            Function(join) (join.LeftTable Is leftTable AndAlso join.LeftColumn = leftColumn AndAlso
join.RightTable Is rightTable AndAlso join.RightColumn = rightColumn) OrElse (join.LeftTable Is leftTable AndAlso
join.LeftColumn = rightColumn AndAlso
join.RightTable Is rightTable AndAlso
join.RightColumn = leftColumn) OrElse (join.LeftTable Is rightTable AndAlso
join.LeftColumn = leftColumn AndAlso
join.RightTable Is leftTable AndAlso
join.RightColumn = rightColumn) OrElse (join.LeftTable Is rightTable AndAlso
join.LeftColumn = rightColumn AndAlso
join.RightTable Is leftTable AndAlso
join.RightColumn = leftColumn))
    End Function

    ''' <summary>
    ''' Returns True when some join of the same type over the same table pair can carry the column
    ''' pair. merged is True only when the text was actually appended.
    ''' </summary>
    Private Function TryMergeJoinCondition(firstTable As QueryTable, firstColumn As String, secondTable As QueryTable,
                                         secondColumn As String, joinType As QueryJoinType, ByRef merged As Boolean) As Boolean
        merged = False
        For Each join In _query.Joins
            Dim condition = BuildJoinCondition(join, firstTable, firstColumn, secondTable,
                                                     secondColumn, joinType)
            If Not String.IsNullOrWhiteSpace(condition) Then
                ' An equal condition already on that join stops the search without changing
                ' anything.
                If ConditionAlreadyPresent(join, condition) Then Return True
                If String.IsNullOrWhiteSpace(join.AdditionalCondition) Then
                    join.AdditionalCondition = condition
                Else
                    join.AdditionalCondition &= StringTable.ReadString(31335) & condition
                End If

                merged = True
                Return True
            End If
        Next
        Return False
    End Function

    Private Function HasPendingJoinCondition(firstTable As QueryTable, firstColumn As String, secondTable As QueryTable,
                                         secondColumn As String, joinType As QueryJoinType) As Boolean
        For Each join In _query.Joins
            Dim condition = BuildJoinCondition(join, firstTable, firstColumn, secondTable, secondColumn,
                                                        joinType)
            If Not String.IsNullOrWhiteSpace(condition) Then
                Return True
            End If
        Next

        Return False
    End Function


    ' Construye el texto de un JOIN para un par de tablas dado y un tipo de join concreto.
    ' Devuelve String.Empty si el join no es compatible con los parámetros pedidos.
    Private Function BuildJoinCondition(join As QueryJoin,
                                                     firstTable As QueryTable, firstColumn As String, secondTable As QueryTable,
                                                     secondColumn As String, joinType As QueryJoinType) As String
        ' The join type must match and the join must link exactly these two tables, in either
        ' order. The columns are swapped so that they line up with the join's own left and right
        ' sides.
        If join Is Nothing OrElse join.JoinType <> joinType Then Return String.Empty
        If firstTable Is Nothing OrElse secondTable Is Nothing Then Return String.Empty

        Dim leftColumn As String = String.Empty
        Dim rightColumn As String = String.Empty

        If join.LeftTable Is firstTable AndAlso join.RightTable Is secondTable Then
            leftColumn = firstColumn
            rightColumn = secondColumn
        ElseIf join.LeftTable Is secondTable AndAlso join.RightTable Is firstTable Then
            leftColumn = secondColumn
            rightColumn = firstColumn
        Else
            Return String.Empty
        End If

        ' When either column is already used by the join's main condition, no extra condition is
        ' built.
        If String.Equals(join.LeftColumn, leftColumn, StringComparison.OrdinalIgnoreCase) OrElse
        String.Equals(join.RightColumn, rightColumn, StringComparison.OrdinalIgnoreCase) Then Return String.Empty

        Return QuoteQualifiedColumn(join.LeftTable, leftColumn) &
        StringTable.ReadString(2187) &
        QuoteQualifiedColumn(join.RightTable, rightColumn)
    End Function

    Private Function ConditionAlreadyPresent(join As QueryJoin, condition As String) As Boolean
        Dim normalizedCondition = NormalizeSql(condition)

        ' An empty condition counts as present, so nothing empty is ever appended.
        If normalizedCondition.Length = 0 Then Return True

        Dim mainCondition = NormalizeSql(QuoteQualifiedColumn(join.LeftTable, join.LeftColumn) & StringTable.ReadString(2187) & QuoteQualifiedColumn(join.RightTable, join.RightColumn))
        If String.Equals(mainCondition, normalizedCondition, StringComparison.OrdinalIgnoreCase) Then Return True

        Dim additionalCondition = NormalizeSql(join.AdditionalCondition)

        ' Plain substring test on the normalized text of the extra conditions.
        Return additionalCondition.Length > 0 AndAlso additionalCondition.IndexOf(normalizedCondition, StringComparison.OrdinalIgnoreCase) >= 0
    End Function


    ' Helper para formatear un término de columna calificado en el SQL
    Private Function QuoteQualifiedColumn(table As QueryTable, columnName As String) As String
        ' Without a table the column is quoted alone, with no qualifier.
        If table Is Nothing Then Return IdentifierQuoter.QuoteIdentifier(_connection.Dialect, columnName)
        Return IdentifierQuoter.QuoteIdentifier(_connection.Dialect, table.DisplayName) &
       StringTable.ReadString(2112) & IdentifierQuoter.QuoteIdentifier(_connection.Dialect, columnName)
    End Function

    ' Normaliza una condición SQL de JOIN para poder compararla de forma más tolerante a espacios, saltos de línea y variaciones de formato.
    Private Shared Function NormalizeSql(sql As String) As String
        ' Null becomes empty. The listed tokens are removed and runs of whitespace collapse to one
        ' separator, so text that differs only in layout compares equal.
        If sql Is Nothing Then Return String.Empty

        Dim normalized = sql.Replace(StringTable.ReadString(42428), String.Empty).Replace(StringTable.ReadString(13071), String.Empty).Replace(StringTable.ReadString(42436),
                                                                                                                                                                                    String.Empty).Replace(StringTable.ReadString(42444), String.Empty)
        Return String.Join(StringTable.ReadString(31068), normalized.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    Private Sub OnCommandTypeChanged(sender As Object, e As EventArgs) Handles cboCommand.SelectedIndexChanged
        Select Case cboCommand.SelectedIndex
            ' Index 1 is UPDATE and 2 is DELETE. Any other index, including -1 when nothing is
            ' selected, means SELECT.
            Case 1
                _query.CommandType = QueryCommandType.UpdateCommand
            Case 2
                _query.CommandType = QueryCommandType.DeleteCommand
            Case Else
                _query.CommandType = QueryCommandType.SelectCommand
        End Select

        Dim isSelect = _query.CommandType = QueryCommandType.SelectCommand
        ' DISTINCT and TOP are cleared both in the model and in the controls, so switching back to
        ' SELECT starts without them.
        If Not isSelect Then
            cboDistinct.Checked = False
            _query.Distinct = False
            _query.TopCount = Nothing
            txtTop.Text = String.Empty
        End If

        ' When formatting is disabled every option stays locked. Otherwise the target list applies
        ' only to UPDATE and DELETE, and DISTINCT and TOP apply only to SELECT.
        Dim editable = Not IsFormattingDisabled()
        cboCommand.Enabled = editable
        cboTarget.Enabled = editable AndAlso Not isSelect
        cboDistinct.Enabled = If(editable, isSelect, False)
        txtTop.Enabled = If(editable, isSelect, False)
        ColUpdateValue.Visible = _query.CommandType = QueryCommandType.UpdateCommand

        ' Target options and grid rows are rebuilt before the SQL, so the SQL is generated from
        ' the updated state.
        RefreshTargetOptions()
        RebuildGridRows()
        RefreshSql()
    End Sub

    ''' <summary>
    ''' DISTINCT and TOP apply only to SELECT and the target list only to UPDATE and DELETE; every
    ''' option stays locked while formatting is disabled.
    ''' </summary>
    Private Sub UpdateCommandControls()
        Dim editable = Not IsFormattingDisabled()
        Dim isSelect = _query.CommandType = QueryCommandType.SelectCommand
        cboTarget.Enabled = editable AndAlso Not isSelect
        cboDistinct.Enabled = editable AndAlso isSelect
        txtTop.Enabled = editable AndAlso isSelect
        RefreshTargetOptions()
    End Sub

    ''' <summary>
    ''' Lists the query's tables as UPDATE and DELETE targets and selects the current target, which
    ''' is the first table when none is set or the set one is gone.
    ''' </summary>
    Private Sub RefreshTargetOptions()
        _isLoading = True
        Try
            cboTarget.Items.Clear()
            For Each table In _query.Tables
                cboTarget.Items.Add(table.DisplayName)
            Next
            Dim index = _query.Tables.FindIndex(Function(t) _query.TargetTableId.HasValue AndAlso t.Id = _query.TargetTableId.Value)
            If index < 0 AndAlso _query.Tables.Count > 0 Then index = 0
            cboTarget.SelectedIndex = index
            _query.TargetTableId = If(index < 0, CType(Nothing, Guid?), _query.Tables(index).Id)
        Finally
            _isLoading = False
        End Try
    End Sub

    Private Sub OnTargetChanged(sender As Object, e As EventArgs) Handles cboTarget.SelectedIndexChanged
        If _isLoading OrElse cboTarget.SelectedIndex < 0 Then Exit Sub
        _query.TargetTableId = _query.Tables(cboTarget.SelectedIndex).Id
        RebuildGridRows()
        RefreshSql()
    End Sub

End Class
